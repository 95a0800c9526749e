' Stand-in for the MAPI library's session and contact objects (namespace Redemption: RDOSession,
' RDOFolder, SafeItems, RDOContactItem, SafeContactItem, MAPIUtils), with only the members the
' desktop program calls. The session works on the Outlook profile of Profile.vb: Logon reads its
' Contacts folder (Contacts.txt), and every Save and Delete rewrites that file.
Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection
Imports OutlookStandIn

Namespace Redemption

    Public Enum rdoDefaultFolders
        olFolderContacts = 10
    End Enum

    ''' <summary>The Contacts folder of a logged-on session, one Block per contact, in folder order.</summary>
    Friend Class ContactStore
        Private ReadOnly myPath As String
        Public ReadOnly Contacts As List(Of Block)

        Public Sub New(ByVal stFolder As String)
            myPath = Path.Combine(stFolder, "Contacts.txt")
            Contacts = Profile.Read(myPath).FindAll(Function(b) b.Kind = "Contact")
        End Sub

        Public Function IndexOf(ByVal stEntryID As String) As Integer
            Return Contacts.FindIndex(Function(b) b.Values.ContainsKey("EntryID") AndAlso b.Values("EntryID") = stEntryID)
        End Function

        ''' <summary>Stores a contact in place of the one with its entry id, or as a new one.</summary>
        Public Sub Save(ByVal contact As Block)
            Dim i As Integer = IndexOf(contact.Values("EntryID"))
            If i >= 0 Then Contacts(i) = contact Else Contacts.Add(contact)
            Write()
        End Sub

        Public Sub Delete(ByVal stEntryID As String)
            Dim i As Integer = IndexOf(stEntryID)
            If i < 0 Then Throw New KeyNotFoundException("MAPI_E_NOT_FOUND: no contact " & stEntryID)
            Contacts.RemoveAt(i)
            Write()
        End Sub

        Private Sub Write()
            Profile.Write(myPath, "Contacts folder of the Outlook profile (rewritten by the Outlook stand-in on every Save and Delete)", Contacts)
        End Sub
    End Class

    Public Class RDOSession
        Private myStore As ContactStore

        ''' <summary>Logs on to the profile; throws where its folder doesn't exist.</summary>
        Public Sub Logon()
            myStore = New ContactStore(Profile.Folder())
        End Sub

        Public Sub Logoff()
            myStore = Nothing
        End Sub

        Private ReadOnly Property Store() As ContactStore
            Get
                If myStore Is Nothing Then Throw New InvalidOperationException("MAPI_E_NOT_INITIALIZED: not logged on")
                Return myStore
            End Get
        End Property

        ''' <summary>The session's MAPI object, handed to MAPIUtils.</summary>
        Public ReadOnly Property MAPIOBJECT() As Object
            Get
                Return Store
            End Get
        End Property

        Public Function GetDefaultFolder(ByVal folderType As rdoDefaultFolders) As RDOFolder
            If folderType <> rdoDefaultFolders.olFolderContacts Then Throw New NotSupportedException("Only the Contacts folder is kept")
            Return New RDOFolder(Store)
        End Function

        ''' <summary>The contact with the entry id given as MAPIUtils.HrArrayToString writes it.</summary>
        Public Function GetMessageFromID(ByVal EntryID As String) As RDOContactItem
            Dim i As Integer = Store.IndexOf(EntryID)
            If i < 0 Then Throw New KeyNotFoundException("MAPI_E_NOT_FOUND: no contact " & EntryID)
            Return New RDOContactItem(Store, Store.Contacts(i))
        End Function
    End Class

    Public Class RDOFolder
        Private ReadOnly myStore As ContactStore

        Friend Sub New(ByVal store As ContactStore)
            myStore = store
        End Sub

        Public ReadOnly Property Items() As SafeItems
            Get
                Return New SafeItems(myStore)
            End Get
        End Property
    End Class

    Public Class SafeItems
        Friend ReadOnly Store As ContactStore

        Friend Sub New(ByVal contacts As ContactStore)
            Store = contacts
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return Store.Contacts.Count
            End Get
        End Property

        Public Function GetFirst() As Object
            If Store.Contacts.Count = 0 Then Return Nothing
            Return New RDOContactItem(Store, Store.Contacts(0))
        End Function

        ''' <summary>A new contact with a new entry id; it is in the folder once saved.</summary>
        Public Function Add(ByVal Type As String) As RDOContactItem
            Dim b As New Block With {.Kind = "Contact"}
            b.Values("EntryID") = Profile.ToHex(Guid.NewGuid().ToByteArray())
            Return New RDOContactItem(Store, b)
        End Function

        ''' <summary>A table over the folder's contacts (MAPITable.vb gives their columns).</summary>
        Public ReadOnly Property MAPITable() As MAPITable
            Get
                Dim table As New MAPITable
                table.Item = Me
                Return table
            End Get
        End Property
    End Class

    ''' <summary>A contact; its properties are kept by name in Contacts.txt.</summary>
    Public Class RDOContactItem
        Private ReadOnly myStore As ContactStore
        Private ReadOnly myEntryID As String

        Public Property FullName As String
        Public Property FirstName As String
        Public Property LastName As String
        Public Property FileAs As String
        Public Property Subject As String
        Public Property Categories As String
        Public Property Sensitivity As Integer
        Public Property Email1Address As String
        Public Property Email1AddressType As String
        Public Property Email1DisplayName As String
        Public Property BusinessTelephoneNumber As String
        Public Property Business2TelephoneNumber As String
        Public Property MobileTelephoneNumber As String
        Public Property BusinessFaxNumber As String
        Public Property AssistantTelephoneNumber As String
        Public Property HomeTelephoneNumber As String
        Public Property Home2TelephoneNumber As String
        Public Property PagerNumber As String
        Public Property CompanyName As String
        Public Property Department As String
        Public Property JobTitle As String
        Public Property OfficeLocation As String
        Public Property ManagerName As String
        Public Property AssistantName As String
        Public Property BusinessAddress As String
        Public Property BusinessAddressStreet As String
        Public Property BusinessAddressCity As String
        Public Property BusinessAddressState As String
        Public Property BusinessAddressPostalCode As String
        Public Property BusinessAddressCountry As String
        Public Property Body As String

        Friend Sub New(ByVal store As ContactStore, ByVal contact As Block)
            myStore = store
            myEntryID = contact.Values("EntryID")
            For Each kv As KeyValuePair(Of String, String) In contact.Values
                Dim p As PropertyInfo = GetType(RDOContactItem).GetProperty(kv.Key)
                If p IsNot Nothing Then p.SetValue(Me, Convert.ChangeType(kv.Value, p.PropertyType), Nothing)
            Next
        End Sub

        ''' <summary>Writes the contact to the folder, in place of its saved self or as a new one.</summary>
        Public Sub Save()
            Dim b As New Block With {.Kind = "Contact"}
            b.Values("EntryID") = myEntryID
            For Each p As PropertyInfo In GetType(RDOContactItem).GetProperties()
                Dim stValue As String = Convert.ToString(p.GetValue(Me, Nothing))
                If stValue <> "" Then b.Values(p.Name) = stValue
            Next
            myStore.Save(b)
        End Sub

        Public Sub Delete()
            myStore.Delete(myEntryID)
        End Sub
    End Class

    ''' <summary>Reaches an item's named properties.</summary>
    Public Class SafeContactItem
        ' Named properties get ids from &H8000 up, in the order they are first asked for; Keywords
        ' (the categories) is known from the start.
        Friend Const KeywordsName As String = "{00020329-0000-0000-C000-000000000046}Keywords"
        Private Shared ReadOnly myNames As New List(Of String) From {KeywordsName}

        Public Property Item As Object

        ''' <summary>The property id (high word, type bits clear) of a named property.</summary>
        Public Function GetIDsFromNames(ByVal GUID As String, ByVal ID As String) As Integer
            SyncLock myNames
                Dim stName As String = GUID.ToUpperInvariant() & ID
                If Not myNames.Contains(stName) Then myNames.Add(stName)
                Return (&H8000 + myNames.IndexOf(stName)) << 16
            End SyncLock
        End Function

        Friend Shared ReadOnly Property KeywordsId() As Integer
            Get
                Return &H8000 << 16
            End Get
        End Property
    End Class

    Public Class MAPIUtils
        Public Property MAPIOBJECT As Object

        ''' <summary>An entry id (bytes) as the string GetMessageFromID takes: hex digits.</summary>
        Public Function HrArrayToString(ByVal Value As Object) As String
            Return Profile.ToHex(DirectCast(Value, Byte()))
        End Function

        Public Sub Cleanup()
            MAPIOBJECT = Nothing
        End Sub
    End Class

End Namespace
