Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Writes an Outlook profile folder in the Outlook stand-in's file formats (address lists and
''' contacts), points OUTLOOK_STANDIN_DIR at it, and reads its files back.
''' </summary>
Public Module OutlookProfile

    ''' <summary>Creates an empty profile (no address lists, empty Contacts) in folder and uses it.</summary>
    Public Function Create(ByVal folder As String) As String
        Dim profile As String = Path.Combine(folder, "Profile")
        Directory.CreateDirectory(profile)
        Environment.SetEnvironmentVariable("OUTLOOK_STANDIN_DIR", profile)
        Return profile
    End Function

    ''' <summary>Adds an address list; each entry is its property tag / value pairs, e.g. {PR_DISPLAY_NAME, "Ann Lee"}.</summary>
    Public Sub AddAddressList(ByVal profile As String, ByVal name As String, ByVal ParamArray entries()() As Object)
        Dim sb As New StringBuilder("[Address List] " & name & vbLf)
        For Each entry As Object() In entries
            sb.Append("[Entry]" & vbLf)
            For i As Integer = 0 To entry.Length - 1 Step 2
                sb.Append(CInt(entry(i)).ToString("X8") & ": " & Escape(CStr(entry(i + 1))) & vbLf)
            Next
        Next
        File.AppendAllText(Path.Combine(profile, "AddressLists.txt"), sb.ToString())
    End Sub

    ''' <summary>Adds a contact given as property name / value pairs, e.g. "FullName", "Ann Lee", "Categories", "GAL".</summary>
    Public Sub AddContact(ByVal profile As String, ByVal ParamArray nameValues() As String)
        Dim sb As New StringBuilder("[Contact]" & vbLf & "EntryID: " & Guid.NewGuid().ToString("N").ToUpper() & vbLf)
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            sb.Append(nameValues(i) & ": " & Escape(nameValues(i + 1)) & vbLf)
        Next
        File.AppendAllText(Path.Combine(profile, "Contacts.txt"), sb.ToString())
    End Sub

    ''' <summary>The contacts of the profile's Contacts folder, each by property name.</summary>
    Public Function ReadContacts(ByVal profile As String) As List(Of Dictionary(Of String, String))
        Return ReadBlocks(Path.Combine(profile, "Contacts.txt"))
    End Function

    ''' <summary>The contact with this full name, or Nothing.</summary>
    Public Function FindContact(ByVal profile As String, ByVal fullName As String) As Dictionary(Of String, String)
        Return ReadContacts(profile).Find(Function(c) c.ContainsKey("FullName") AndAlso c("FullName") = fullName)
    End Function

    ''' <summary>The "[Kind]" blocks of a profile file (contacts, a draft mail), each by key.</summary>
    Public Function ReadBlocks(ByVal file As String) As List(Of Dictionary(Of String, String))
        Dim blocks As New List(Of Dictionary(Of String, String))
        If Not IO.File.Exists(file) Then Return blocks
        For Each line As String In IO.File.ReadAllLines(file)
            If line.StartsWith("[") Then
                blocks.Add(New Dictionary(Of String, String))
            ElseIf blocks.Count > 0 AndAlso line.Contains(": ") Then
                Dim i As Integer = line.IndexOf(": ")
                blocks(blocks.Count - 1)(line.Substring(0, i)) = Unescape(line.Substring(i + 2))
            End If
        Next
        Return blocks
    End Function

    Private Function Unescape(ByVal value As String) As String
        Return Regex.Replace(value, "\\(.)", Function(m) If(m.Groups(1).Value = "r", vbCr, If(m.Groups(1).Value = "n", vbLf, m.Groups(1).Value)))
    End Function

    Private Function Escape(ByVal value As String) As String
        Return value.Replace("\", "\\").Replace(vbCr, "\r").Replace(vbLf, "\n")
    End Function
End Module
