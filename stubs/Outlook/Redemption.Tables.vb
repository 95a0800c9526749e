' Stand-in for the MAPI library's address lists and tables (namespace Redemption: AddressLists,
' AddressList, AddressEntries, MAPITable, TableFilter, RestrictionProperty), with only the members
' the desktop program calls. The address lists are read from the profile's AddressLists.txt
' (Profile.vb); an address list gives its entries in display-name order. A table reads the entries
' of an address list or the contacts of a folder: its rows are taken when it is restricted or
' positioned (GoToFirst), and a property a row lacks reads as an Int32 error value.
Imports System.Collections.Generic
Imports System.IO
Imports OutlookStandIn

Namespace Redemption

    Public Enum RestrictionKind
        RES_PROPERTY = 4
    End Enum

    Public Enum PropsRelop
        RELOP_EQ = 4
    End Enum

    Public Class AddressLists
        Private ReadOnly myLists As New List(Of AddressList)

        ''' <summary>Reads the profile's address lists; throws where the profile folder doesn't exist.</summary>
        Public Sub New()
            For Each b As Block In Profile.Read(Path.Combine(Profile.Folder(), "AddressLists.txt"))
                If b.Kind = "Address List" Then
                    myLists.Add(New AddressList(b.Name))
                ElseIf b.Kind = "Entry" AndAlso myLists.Count > 0 Then
                    myLists(myLists.Count - 1).AddressEntries.Entries.Add(b.Values)
                End If
            Next
            For Each list As AddressList In myLists
                list.AddressEntries.Entries.Sort(Function(x, y) String.Compare(DisplayName(x), DisplayName(y), StringComparison.OrdinalIgnoreCase))
            Next
        End Sub

        Private Shared Function DisplayName(ByVal entry As Dictionary(Of String, String)) As String
            Dim stName As String = Nothing
            entry.TryGetValue("3001001E", stName)
            Return stName
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return myLists.Count
            End Get
        End Property

        ''' <summary>The list at index (counted from 1).</summary>
        Public Function Item(ByVal Index As Integer) As AddressList
            Return myLists(Index - 1)
        End Function
    End Class

    Public Class AddressList
        Public ReadOnly Property Name As String
        Public ReadOnly Property AddressEntries As New AddressEntries

        Friend Sub New(ByVal stName As String)
            Name = stName
        End Sub
    End Class

    Public Class AddressEntries
        ' Each entry: its properties by tag in eight hex digits.
        Friend ReadOnly Entries As New List(Of Dictionary(Of String, String))

        Public ReadOnly Property Count() As Integer
            Get
                Return Entries.Count
            End Get
        End Property
    End Class

    Public Class MAPITable
        ''' <summary>MAPI_E_NOT_FOUND, what a column reads where the row lacks the property.</summary>
        Friend Const MAPI_E_NOT_FOUND As Integer = &H8004010F
        Friend Const PR_ENTRYID As Integer = &HFFF0102

        ' In a contacts table a column reads the contact property of this name.
        Private Shared ReadOnly ContactColumns As New Dictionary(Of Integer, String) From {
            {&H3001001E, "FullName"}, {&H3A06001E, "FirstName"}, {&H3A11001E, "LastName"},
            {&H3A16001E, "CompanyName"}, {&H3A18001E, "Department"}, {&H3A28001E, "BusinessAddressState"},
            {&H3A19001E, "OfficeLocation"}, {&H3A26001E, "BusinessAddressCountry"}, {&H3A4E001E, "ManagerName"},
            {&H3A27001E, "BusinessAddressCity"}}

        Private myItem As Object
        Private myRows As List(Of Func(Of Integer, Object))
        Private myPosition As Integer
        Friend Applied As RestrictionProperty

        Public Sub New()
            Filter = New TableFilter(Me)
        End Sub

        ''' <summary>What the table reads: an AddressEntries, or a folder's SafeItems.</summary>
        Public Property Item As Object
            Get
                Return myItem
            End Get
            Set(ByVal value As Object)
                myItem = value
                myRows = Nothing
            End Set
        End Property

        ''' <summary>The property tags GetRow reads, in order.</summary>
        Public Property Columns As Object

        Public ReadOnly Property Filter As TableFilter

        ''' <summary>Takes the rows that pass the applied restriction, and goes to the first.</summary>
        Friend Sub TakeRows()
            myRows = New List(Of Func(Of Integer, Object))
            If TypeOf myItem Is AddressEntries Then
                For Each entry As Dictionary(Of String, String) In DirectCast(myItem, AddressEntries).Entries
                    myRows.Add(Function(tag) EntryColumn(entry, tag))
                Next
            ElseIf TypeOf myItem Is SafeItems Then
                For Each contact As Block In DirectCast(myItem, SafeItems).Store.Contacts
                    myRows.Add(Function(tag) ContactColumn(contact.Values, tag))
                Next
            Else
                Throw New InvalidOperationException("MAPI_E_INVALID_PARAMETER: the table has no Item")
            End If
            If Applied IsNot Nothing Then myRows = myRows.FindAll(AddressOf Applied.Passes)
            myPosition = 0
        End Sub

        Private Shared Function EntryColumn(ByVal entry As Dictionary(Of String, String), ByVal tag As Integer) As Object
            Dim stValue As String = Nothing
            If entry.TryGetValue(tag.ToString("X8"), stValue) AndAlso stValue <> "" Then Return stValue
            Return MAPI_E_NOT_FOUND
        End Function

        Private Shared Function ContactColumn(ByVal contact As Dictionary(Of String, String), ByVal tag As Integer) As Object
            Dim stValue As String = Nothing
            If tag = PR_ENTRYID Then
                Return Profile.FromHex(contact("EntryID"))
            ElseIf tag = (SafeContactItem.KeywordsId Or &H101E) Then
                ' The categories, written as "GAL, Sales", read as their parts.
                If contact.TryGetValue("Categories", stValue) Then
                    Dim parts As New List(Of String)
                    For Each stPart As String In stValue.Split(","c)
                        If stPart.Trim() <> "" Then parts.Add(stPart.Trim())
                    Next
                    If parts.Count > 0 Then Return parts.ToArray()
                End If
            ElseIf ContactColumns.ContainsKey(tag) AndAlso contact.TryGetValue(ContactColumns(tag), stValue) AndAlso stValue <> "" Then
                Return stValue
            End If
            Return MAPI_E_NOT_FOUND
        End Function

        Public Sub GoToFirst()
            TakeRows()
        End Sub

        Public ReadOnly Property RowCount() As Integer
            Get
                If myRows Is Nothing Then TakeRows()
                Return myRows.Count
            End Get
        End Property

        ''' <summary>The next row, its values in column order; Nothing past the last row.</summary>
        Public Function GetRow() As Object
            If myRows Is Nothing Then TakeRows()
            If myPosition >= myRows.Count Then Return Nothing
            Dim row As Func(Of Integer, Object) = myRows(myPosition)
            myPosition += 1
            Dim values As New List(Of Object)
            If Columns IsNot Nothing Then
                For Each tag As Object In DirectCast(Columns, IEnumerable)
                    values.Add(row(Convert.ToInt32(tag)))
                Next
            End If
            Return values.ToArray()
        End Function
    End Class

    Public Class TableFilter
        Private ReadOnly myTable As MAPITable
        Private myRestriction As RestrictionProperty

        Friend Sub New(ByVal table As MAPITable)
            myTable = table
        End Sub

        Public Sub Clear()
            myRestriction = Nothing
        End Sub

        Public Function SetKind(ByVal Kind As RestrictionKind) As RestrictionProperty
            If Kind <> RestrictionKind.RES_PROPERTY Then Throw New NotSupportedException("Only property restrictions are kept")
            myRestriction = New RestrictionProperty
            Return myRestriction
        End Function

        ''' <summary>Applies the filter to the table and takes its rows; a cleared filter gives every row.</summary>
        Public Sub Restrict()
            myTable.Applied = myRestriction
            myTable.TakeRows()
        End Sub
    End Class

    Public Class RestrictionProperty
        Public Property ulPropTag As Integer
        Public Property relop As PropsRelop
        Public Property lpProp As Object

        Friend Function Passes(ByVal row As Func(Of Integer, Object)) As Boolean
            Dim value As Object = row(ulPropTag)
            Return relop = PropsRelop.RELOP_EQ AndAlso TypeOf value Is String AndAlso CStr(value) = Convert.ToString(lpProp)
        End Function
    End Class

End Namespace
