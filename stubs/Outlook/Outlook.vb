' Stand-in for Outlook's object model (namespace Microsoft.Office.Interop.Outlook: Application,
' NameSpace, MailItem, Attachments), with only the members the desktop program calls. It works on
' the same Outlook profile as the MAPI library's stand-in (Profile.vb), with the same logon rule;
' a displayed mail is kept in the profile's Drafts folder.
Imports System.Collections.Generic
Imports System.IO
Imports OutlookStandIn

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlItemType
        olMailItem = 0
    End Enum

    Public Class Application
        Public Function GetNamespace(ByVal Type As String) As [NameSpace]
            If Type <> "MAPI" Then Throw New ArgumentException("Only the MAPI namespace is kept")
            Return New [NameSpace]
        End Function

        Public Function CreateItem(ByVal ItemType As OlItemType) As Object
            If ItemType <> OlItemType.olMailItem Then Throw New NotSupportedException("Only mail items are kept")
            Return New MailItem
        End Function
    End Class

    Public Class [NameSpace]
        ''' <summary>Logs on to the profile; throws where its folder doesn't exist.</summary>
        Public Sub Logon()
            Profile.Folder()
        End Sub

        Public Sub Logoff()
        End Sub

        Public ReadOnly Property Session() As [NameSpace]
            Get
                Return Me
            End Get
        End Property
    End Class

    Public Class MailItem
        Public Property [To] As String
        Public Property Subject As String
        Public ReadOnly Property Attachments As New Attachments

        ''' <summary>Keeps the mail as Drafts\MailN.txt of the profile, each attachment copied beside it.</summary>
        Public Sub Display()
            Dim stDrafts As String = Path.Combine(Profile.Folder(), "Drafts")
            Directory.CreateDirectory(stDrafts)
            Dim n As Integer = 1
            While File.Exists(Path.Combine(stDrafts, "Mail" & n & ".txt"))
                n += 1
            End While
            Dim mail As New Block With {.Kind = "Mail"}
            mail.Values("To") = [To]
            mail.Values("Subject") = Subject
            Dim copies As New List(Of String)
            For Each stFile As String In Attachments.Files
                copies.Add("Mail" & n & " " & Path.GetFileName(stFile))
                File.Copy(stFile, Path.Combine(stDrafts, copies(copies.Count - 1)), True)
            Next
            If copies.Count > 0 Then mail.Values("Attachment") = String.Join("; ", copies)
            Profile.Write(Path.Combine(stDrafts, "Mail" & n & ".txt"), "Mail kept in the Drafts folder of the Outlook profile", {mail})
        End Sub
    End Class

    Public Class Attachments
        Friend ReadOnly Files As New List(Of String)

        Public Sub Add(ByVal Source As Object)
            If Not File.Exists(CStr(Source)) Then Throw New FileNotFoundException("Cannot attach " & CStr(Source))
            Files.Add(CStr(Source))
        End Sub
    End Class

End Namespace
