' Stand-in for the Outlook profile that Outlook and its MAPI library (namespaces Redemption and
' Microsoft.Office.Interop.Outlook) work on. The profile is the folder named by
' OUTLOOK_STANDIN_DIR; logging on fails where that folder doesn't exist. It holds plain text files:
'   AddressLists.txt  the address lists (read): a line "[Address List] name" opens a list (the name
'                     may be empty), each "[Entry]" block under it is one entry, one
'                     "TAG: value" line per MAPI property, TAG being the property tag in eight
'                     hex digits (3001001E display name, 39FE001E SMTP address, ...).
'   Contacts.txt      the default Contacts folder (read at logon, rewritten on every Save and
'                     Delete): one "[Contact]" block per contact, one "Property: value" line per
'                     contact item property that has a value, EntryID first.
'   Drafts\           mails kept by Display: MailN.txt, a "[Mail]" block (To, Subject, and an
'                     Attachment line naming the copies, joined by "; ", of the attached files,
'                     kept beside it as "MailN name").
' A missing file is an empty one. Lines starting with # and blank lines are ignored. A backslash,
' carriage return or line feed in a value is written as \\, \r or \n.
Imports System.Collections.Generic
Imports System.IO
Imports System.Text

Namespace OutlookStandIn

    ''' <summary>One "[Kind] name" block of a profile file and its "Key: value" lines.</summary>
    Friend Class Block
        Public Kind As String
        Public Name As String
        Public Values As New Dictionary(Of String, String)
    End Class

    Friend Module Profile

        ''' <summary>The profile folder; throws where OUTLOOK_STANDIN_DIR names no folder.</summary>
        Public Function Folder() As String
            Dim stFolder As String = Environment.GetEnvironmentVariable("OUTLOOK_STANDIN_DIR")
            If String.IsNullOrEmpty(stFolder) OrElse Not Directory.Exists(stFolder) Then
                Throw New DirectoryNotFoundException("No Outlook profile: OUTLOOK_STANDIN_DIR ('" & stFolder & "') names no folder")
            End If
            Return stFolder
        End Function

        Public Function Read(ByVal stPath As String) As List(Of Block)
            Dim blocks As New List(Of Block)
            If Not File.Exists(stPath) Then Return blocks
            For Each stLine As String In File.ReadAllLines(stPath, Encoding.UTF8)
                If stLine.Trim() = "" OrElse stLine.StartsWith("#") Then
                    Continue For
                ElseIf stLine.StartsWith("[") AndAlso stLine.Contains("]") Then
                    Dim i As Integer = stLine.IndexOf("]")
                    blocks.Add(New Block With {.Kind = stLine.Substring(1, i - 1).Trim(), .Name = stLine.Substring(i + 1).Trim()})
                ElseIf blocks.Count > 0 AndAlso stLine.Contains(":") Then
                    Dim i As Integer = stLine.IndexOf(":")
                    Dim stValue As String = stLine.Substring(i + 1)
                    If stValue.StartsWith(" ") Then stValue = stValue.Substring(1)
                    blocks(blocks.Count - 1).Values(stLine.Substring(0, i).Trim()) = Unescape(stValue)
                End If
            Next
            Return blocks
        End Function

        Public Sub Write(ByVal stPath As String, ByVal stHeading As String, ByVal blocks As IEnumerable(Of Block))
            Dim sb As New StringBuilder
            sb.Append("# ").Append(stHeading).Append(vbLf)
            For Each b As Block In blocks
                sb.Append(vbLf).Append("[").Append(b.Kind).Append("]")
                If b.Name <> "" Then sb.Append(" ").Append(b.Name)
                sb.Append(vbLf)
                For Each kv As KeyValuePair(Of String, String) In b.Values
                    sb.Append(kv.Key).Append(": ").Append(Escape(kv.Value)).Append(vbLf)
                Next
            Next
            File.WriteAllText(stPath, sb.ToString(), New UTF8Encoding(False))
        End Sub

        Private Function Escape(ByVal stValue As String) As String
            Return stValue.Replace("\", "\\").Replace(vbCr, "\r").Replace(vbLf, "\n")
        End Function

        Private Function Unescape(ByVal stValue As String) As String
            Dim sb As New StringBuilder
            Dim i As Integer = 0
            While i < stValue.Length
                If stValue(i) = "\"c AndAlso i + 1 < stValue.Length Then
                    i += 1
                    Select Case stValue(i)
                        Case "r"c : sb.Append(vbCr)
                        Case "n"c : sb.Append(vbLf)
                        Case Else : sb.Append(stValue(i))
                    End Select
                Else
                    sb.Append(stValue(i))
                End If
                i += 1
            End While
            Return sb.ToString()
        End Function

        Public Function ToHex(ByVal bytes As Byte()) As String
            Return BitConverter.ToString(bytes).Replace("-", "")
        End Function

        Public Function FromHex(ByVal stHex As String) As Byte()
            Dim bytes(stHex.Length \ 2 - 1) As Byte
            For i As Integer = 0 To bytes.Length - 1
                bytes(i) = Convert.ToByte(stHex.Substring(i * 2, 2), 16)
            Next
            Return bytes
        End Function
    End Module

End Namespace
