' Synchronises the Outlook default Contacts folder with one Exchange address list, all inside the
' single method mySyncPC. It first reads its settings from the registry key stAppKey, logs on
' through a Redemption session and picks the address list. When tab-separated filters are
' configured, it then counts only the entries that pass them. Two passes follow: a removal pass
' over contacts tagged "GAL", which deletes those that fail the filters or whose name matches no
' list entry, and a new/update pass over the list entries, which creates missing contacts or
' copies changed fields onto matched ones. Every early exit calls myStoppingThread, greys the tray
' icon, sets lblSynced and closes the log, and the exits after logon also try to log off. Only a
' full run stores LastSyncSuccess and shows the synchronized state; the filter collection, the
' contacts MAPITable and the rdoFilter variable are shared across the stages, so their order
' matters.
Imports Microsoft.Win32

Namespace mGALSyncDesktop
Partial Public Class mGALSync
    Inherits System.Windows.Forms.Form


#Region "Sync PC"
    ''' <summary>
    ''' Runs the whole sync from top to bottom in one call. Every failure before the contact passes
    ''' returns early through the same teardown, so a new abort path needs the same calls: log off
    ''' where a session exists, myStoppingThread, the grey tray icon, lblSynced and myLogClose.
    ''' BringToFront and Focus are called through Me.Invoke so they run on the thread that owns the
    ''' form.
    ''' </summary>
    Private Sub mySyncPC()

        'Sync the Contacts with the Address List
        'This is the main routine for the contact maintenance
        Dim myStringColl As New Collection

        'First, clear the listbox
        If Me.ListBox1.Items.Count > 0 Then
            ' This call is made only when ListBox1 already holds items, so the first run of the
            ' form starts without it.
            myStatus("")
        End If

        'Write out the very first line
        myLogOpen()

        'Open the registry key
        myLog("[Opening Registry key...]")
        Dim myRegKey As RegistryKey
        ' The key is opened read-only (False) and is reopened with write access only at the very
        ' end, to store LastSyncSuccess. If the key does not exist, OpenSubKey returns Nothing and
        ' every GetValue below throws into its Catch, so each setting takes its fallback.
        myRegKey = Registry.LocalMachine.OpenSubKey(stAppKey, False)
        myLog("[Registry key opened, reading values...]")

        'Set some default vars
        Dim myDefaultDetails As Integer
        ' Settings read below: myDefaultDetails selects full (1) or basic copying, mySensitivity
        ' is copied into each contact's Sensitivity, myWarningLimit is the entry count above which
        ' the user must confirm, and myFilters is how many FilterN values to read.
        Dim mySensitivity As Integer
        Dim myWarningLimit As Integer
        Dim myFilters As Integer

        'Read the reg values
        Try
            ' Each value is read in its own Try, so one unreadable value does not stop the others.
            ' The late-bound Object from GetValue is converted to Integer on assignment, and a
            ' failed conversion also lands in the Catch. Only the value 1 selects full details;
            ' any other number behaves as basic mode.
            myDefaultDetails = myRegKey.GetValue("DefaultInformationIsFull")
            myLog("[DefaultInformationIsFull: " & myDefaultDetails.ToString & "]")
        Catch
            myDefaultDetails = 0
        End Try
        Try
            mySensitivity = myRegKey.GetValue("Sensitivity")
            myLog("[Sensitivity: " & mySensitivity.ToString & "]")
        Catch
            mySensitivity = 0
        End Try
        Try
            ' The fallback of 100 applies only when this read throws. The limit is compared, at
            ' the large-list prompt, with the total entry count or, when filters are set, with the
            ' filtered count.
            myWarningLimit = myRegKey.GetValue("WarnWhenGALSizeExceeds")
            myLog("[WarnWhenGALSizeExceeds: " & myWarningLimit.ToString & "]")
        Catch
            myWarningLimit = 100
        End Try
        Try
            myFilters = myRegKey.GetValue("Filters") 'Get the list of filters to apply
            myLog("[Filters: " & myFilters.ToString & "]")
        Catch
            myFilters = 0
        End Try
        ' Filters are stored as values Filter0 to Filter(n-1), so myFilters = 3 reads Filter0,
        ' Filter1 and Filter2. Each value is a tab-separated triple of field, condition and value,
        ' which all three passes later split on vbTab.
        If myFilters > 0 Then
            For i As Integer = 1 To myFilters
                Dim myFilterString As String = myRegKey.GetValue("Filter" & (i - 1).ToString) 'Get the list of filters to apply
                ' The raw string goes into the collection before the tab replacement. Replace
                ' returns a new string, so the collection keeps the tabs that the later Split
                ' relies on, and only the logged copy has spaces. For example, Company, tab,
                ' contains, tab, Acme is stored intact but logged as "Company contains Acme".
                myStringColl.Add(myFilterString)
                myFilterString = myFilterString.Replace(vbTab, " ") 'Replace real tabs with spaces
                myLog("[Filter: " & myFilterString & "]")
            Next
        End If
        Dim stAddressList As String
        Try
            ' A blank or unreadable name here makes the list search below fall back to a list
            ' named "Global Address List" or "Recipients".
            stAddressList = myRegKey.GetValue("AddressList") 'GAL default address list name from Registry (first try)
            myLog("[AddressList: " & stAddressList & "]")
        Catch
            stAddressList = ""
        End Try
        Dim myCategory As Integer
        Try
            ' The Catch sets no fallback, so myCategory keeps its default of 0. With 0, new
            ' contacts get only the "GAL" category and updates never rewrite categories.
            myCategory = myRegKey.GetValue("AdditionalCategory")
            myLog("[AdditionalCategory: " & myCategory.ToString & "]")
        Catch

        End Try
        Dim myAdditionalField As String
        Try
            ' Names the contact field (Company, Department, State, Office, Country, Manager or
            ' City) that supplies the second category when myCategory is non-zero. If the read
            ' fails, it stays Nothing, which matches no Case when contacts are created, so they
            ' get plain "GAL".
            myAdditionalField = myRegKey.GetValue("AdditionalCategoryField")
            myLog("[AdditionalCategoryField: " & myAdditionalField & "]")
        Catch

        End Try

        'Close the reg
        myRegKey.Close()
        myLog("[Registry key closed]")

        myStatus("Logging on to Outlook...")

        'Now start talking to Outlook
        Dim rdoSession As Redemption.RDOSession
        Dim MAPIUtils As Redemption.MAPIUtils
        Try
            'Get the default folders
            myLog("[Creating Session object...]")
            ' CreateObject builds the Redemption objects late-bound by ProgID. A failure at any
            ' step from here to the MAPIUtils setup lands in the one Catch below, which aborts
            ' before any contact is touched.
            rdoSession = CreateObject("Redemption.RDOSession")
            myLog("[Session oject created, logging on...]")
            rdoSession.Logon()
            myLog("[Logged on to Outlook]")

            MAPIUtils = CreateObject("Redemption.MAPIUtils")
            myLog("[MAPI Utils object created]")
            ' MAPIUtils is pointed at the session's MAPI object, so that HrArrayToString, used
            ' later to turn entry-ID column values into the argument GetMessageFromID takes, works
            ' against this same logon.
            MAPIUtils.MAPIOBJECT = rdoSession.MAPIOBJECT
            myLog("[MAPI Utils setup]")
        Catch
            ' Unlike the later abort paths, this one makes no Logoff or Cleanup call.
            ' Err.Description and Err.Number report the exception caught by this Catch.
            myStatus("Outlook logon failed")

            ' BringToFront runs through Invoke on the form's own thread before the message box is
            ' shown.
            Me.Invoke(New MethodInvoker(AddressOf BringToFront))
            myMessageBox("Error: " & Err.Description & " No: " & Err.Number.ToString)

            myStatus("Outlook Sync aborted")
            myStoppingThread()
            mySetTray("mGALSync16grey.ico", "Not Synchronized")
            mySetLabel(lblSynced, "Not Synchronized")
            myLogClose()
            Return

        End Try

        'Spin through the Address Lists to find the right one to use
        myStatus("Searching for Address Lists...")
        ' myListCount only feeds the status message. The chosen list is identified by
        ' myAddressListNo, a 1-based index into rdoAddressLists that stays 0 when no name matches.
        Dim myListCount As Int32 = 0
        Dim myAddressListNo As Int32
        Dim rdoAddressLists As Redemption.AddressLists
        Dim rdoAddressList As Redemption.AddressList

        Try

            rdoAddressLists = CreateObject("Redemption.AddressLists")
            myLog("[Address Lists object created]")
            If rdoAddressLists.Count > 0 Then
                ' Lists are indexed from 1 to Count. Every list is visited even after a match, and
                ' each later match overwrites myAddressListNo, so when names repeat, the last
                ' matching position is the one used.
                For i As Integer = 1 To rdoAddressLists.Count
                    'Some Exchange stores have a null Address List - that would count as a valid offline address list
                    'So, only increment the count if the address list is neither blank nor NULL
                    rdoAddressList = rdoAddressLists.Item(i)
                    ' In VB a String compared with Nothing is compared with the empty string, so
                    ' both tests give the same result. Blank names are left out of the count only;
                    ' they still pass through the matching below.
                    If rdoAddressList.Name <> "" And rdoAddressList.Name <> Nothing Then
                        myListCount = myListCount + 1
                        ' A status line is written for each named list, so the log records every
                        ' list the session offers along with its position.
                        myStatus("Address List " & i.ToString & ": '" & rdoAddressList.Name & "'")
                        mySetLabel(StatusBar, "Counting Address Lists...")
                    End If

                    'stAddressList either has a value or is blank
                    If stAddressList = "" Or stAddressList = Nothing Then


                        'stAddressList is blank, so use the default "Global Address List"
                        If rdoAddressList.Name = "Global Address List" Or rdoAddressList.Name = "Recipients" Then
                            'Remember the address LIst because it is a valid one
                            myAddressListNo = i
                            ' Storing the matched name makes stAddressList non-blank, so later
                            ' lists take the Else branch and must equal this exact name. For
                            ' example, lists "Offline", "Global Address List", "Sales" set index 2
                            ' here, and "Sales" is then compared with "Global Address List". This
                            ' stored name is also what the Name check after the open step expects.
                            stAddressList = rdoAddressList.Name
                            myLog("[Looking for null Address List, so matched at position '" & i.ToString & "']")
                        End If

                    Else 'stAddressList has a value
                        'If the current RDO Address List is the default one then remember it
                        If rdoAddressList.Name = stAddressList Then
                            myAddressListNo = i
                            myLog("[Address List matched at position '" & i.ToString & "']")
                        End If
                    End If

                Next
                rdoAddressList = Nothing
                myLog("[Address List object cleared]")
            End If
            ' The count reported here includes only lists with a name, so it can be smaller than
            ' rdoAddressLists.Count.
            myStatus("Found " & Convert.ToString(myListCount) & " Address Lists")
        Catch
            myStatus("Failed to find Address Lists")
            myStatus("Logging off Outlook...")
            Try
                ' Logoff and Cleanup share one Try, so a throw from Logoff skips Cleanup. Errors
                ' here are ignored so the abort can still update the tray, the label and the log.
                rdoSession.Logoff()
                MAPIUtils.Cleanup()
                myLog("[Outlook logged off]")
            Catch

            End Try

            myStatus("Outlook Sync aborted")
            myStoppingThread()
            mySetTray("mGALSync16grey.ico", "Not Synchronized")
            mySetLabel(lblSynced, "Not Synchronized")
            myLogClose()
            Return
        End Try

        ' Only the value 1 counts as full details. Any other value, including the 0 fallback, is
        ' reported here as, and later treated as, no details.
        If myDefaultDetails = 1 Then
            myStatus("Opening '" & stAddressList & "' (Full Details)...")
        Else
            myStatus("Opening '" & stAddressList & "' (No Details)...")
        End If

        'Get the GAL objects
        Dim rdoAddressList2 As Redemption.AddressList
        Dim rdoAddressEntries As Redemption.AddressEntries
        Try
            ' If no list matched, myAddressListNo is still 0 and is passed as it is. A throw here,
            ' or a returned list whose name differs from stAddressList, leads to the same warning
            ' and abort.
            rdoAddressList2 = rdoAddressLists.Item(myAddressListNo)
            myLog("[Address List object set]")
        Catch
            myStatus("Failed to open Address List...")
            Me.Invoke(New MethodInvoker(AddressOf BringToFront))
            Dim myTitle, myMessage As String
            Dim myButtonStyle As MessageBoxButtons
            Dim myResult As DialogResult

            myTitle = "Warning: Address List not available"
            myMessage = "The Address List '" & stAddressList & "' is currently not available." & vbCrLf & vbCrLf & "Perhaps this Address List can only accessed when Outlook is working online? Try connecting Outlook or select a different Address List."
            myButtonStyle = MessageBoxButtons.OK

            Me.Invoke(New MethodInvoker(AddressOf BringToFront))
            ' myResult is not examined. With only an OK button, the sync aborts whichever way the
            ' box is closed.
            myResult = myMessageBox(myMessage, myTitle, myButtonStyle, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)

            myStatus("Logging off Outlook...")
            Try
                rdoSession.Logoff()
                MAPIUtils.Cleanup()
                myLog("[Outlook logged off]")
            Catch

            End Try
            myStatus("Outlook Sync aborted")
            myStoppingThread()
            mySetTray("mGALSync16grey.ico", "Not Synchronized")
            mySetLabel(lblSynced, "Not Synchronized")
            myLogClose()
            Return
        End Try

        ' Comparing names confirms that the list at myAddressListNo is the one chosen. A mismatch
        ' takes the same warning and abort as a failed open.
        If rdoAddressList2.Name = stAddressList Then
            'ok, carry on...
            myStatus("'" & rdoAddressList2.Name & "' opened")
        Else
            'Bad errorhandler (less likely, most probably offline address list is not available)

            myStatus("Failed to open Address List...")
            Dim myTitle, myMessage As String
            Dim myButtonStyle As MessageBoxButtons
            Dim myResult As DialogResult

            myTitle = "Warning: Address List not available"
            myMessage = "The Address List '" & stAddressList & "' is currently not available." & vbCrLf & vbCrLf & "Perhaps this Address List can only accessed when Outlook is working online? Try connecting Outlook or select a different Address List."
            myButtonStyle = MessageBoxButtons.OK

            Me.Invoke(New MethodInvoker(AddressOf BringToFront))
            ' As in the Catch above, the dialog offers only OK and its result is ignored, so the
            ' teardown below always follows.
            myResult = myMessageBox(myMessage, myTitle, myButtonStyle, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)

            myStatus("Logging off Outlook...")
            Try
                rdoSession.Logoff()
                MAPIUtils.Cleanup()
                myLog("[Outlook logged off]")
            Catch

            End Try
            myStatus("Outlook Sync aborted")
            myStoppingThread()
            mySetTray("mGALSync16grey.ico", "Not Synchronized")
            mySetLabel(lblSynced, "Not Synchronized")
            myLogClose()
            Return
        End If

        ' myGALEntryCounter starts as the total entry count. When filters are set, it is reset and
        ' recounted as the number of entries that pass them, and that value drives both the
        ' no-entries abort and the large-list prompt.
        Dim myGALEntryCounter As Integer = 0
        myStatus("Counting Address List entries...")
        Try
            rdoAddressEntries = rdoAddressList2.AddressEntries
            myLog("[Address List entry objects set]")
            ' A failed count leaves 0 and the sync carries on. With no filters, 0 exceeds no limit
            ' of 0 or more, so no prompt is shown.
            myGALEntryCounter = rdoAddressEntries.Count

            myStatus("Found " & myGALEntryCounter.ToString & " total Address List entries")
        Catch
            myGALEntryCounter = 0
            myStatus("Warning: Failed to count Address List entries")
        End Try
        ' myMatch is shared by the counting pass, the removal pass and the new/update pass. Each
        ' pass resets it before each entry or contact it checks.
        Dim myMatch As Boolean

        ' Without filters this counting pass is skipped, and every entry is treated as passing in
        ' both later passes.
        If myFilters > 0 Then

            'Apply a filter to the GAL (MAPITable route from the collection)
            Dim myFilterColumns(7), myFilterRow As Object
            myLog("[Filtering: Address List MAPITable columns DIM'ed]")
            myLog("[Filtering: Address List MAPITable row DIM'ed]")
            myLog("[Filtering: Address List MAPITable table DIM'ed]")
            myLog("[Filtering: Address List MAPITable filter DIM'ed]")
            myLog("[Filtering: Address List MAPITable restriction DIM'ed]")

            'Create a new GAL MAPITable object
            Dim rdoGALMAPITable As Redemption.MAPITable
            ' A separate MAPITable is created for counting. It is bound to the entries of the
            ' chosen list by index rather than reusing rdoAddressEntries.
            rdoGALMAPITable = CreateObject("Redemption.MAPITable")
            myLog("[Filtering: Address List MAPITable created]")

            'Link the MAPITable to the GAL entries
            rdoGALMAPITable.Item = rdoAddressLists.Item(myAddressListNo).AddressEntries
            myLog("[Filtering: Address List MAPITable set]")

            'Add columns to the MAPITable for filtering
            ' Name
            ' Company
            ' Department
            ' State
            ' Office
            ' Country
            ' Manager
            ' Locality
            myFilterColumns(0) = PR_DISPLAY_NAME
            myFilterColumns(1) = PR_COMPANY_NAME
            myFilterColumns(2) = PR_DEPARTMENT_NAME
            myFilterColumns(3) = PR_STATE_OR_PROVINCE
            myFilterColumns(4) = PR_OFFICE_LOCATION
            myFilterColumns(5) = PR_BUSINESS_ADDRESS_COUNTRY
            myFilterColumns(6) = PR_MANAGER_NAME
            myFilterColumns(7) = PR_LOCALITY
            ' Dim myFilterColumns(7) gives indexes 0 to 7, so row position n holds column n: 0
            ' Name, 1 Company, 2 Department, 3 State, 4 Office, 5 Country, 6 Manager, 7 the
            ' PR_LOCALITY value, which the filter field "City" reads.
            rdoGALMAPITable.Columns = myFilterColumns
            myLog("[Filtering: Address List Columns set]")

            'Now, walk the rows and count the entries which match the filters

            myStatus("Counting filtered Address List entries...")

            Dim myGALEntryCounter2 As Integer = 0
            ' The total is discarded here. From now on myGALEntryCounter counts matching rows, and
            ' myGALEntryCounter2 counts rows visited, for the progress line.
            myGALEntryCounter = 0

            ' GoToFirst places the cursor, and each GetRow returns the current row and advances.
            ' The loop stops once GetRow returns Nothing past the last row. Because the test is at
            ' the bottom, an empty table still gives one pass over a Nothing row, whose reads all
            ' fall into their Catch blocks.
            rdoGALMAPITable.GoToFirst()
            myLog("[Filtering: Cursor at first row in Address List MAPITable]")
            myFilterRow = rdoGALMAPITable.GetRow()
            myLog("[Filtering: First row read in Address List MAPITable]")

            Do
                myMatch = False
                myGALEntryCounter2 = myGALEntryCounter2 + 1 '# of current entry (for status)

                'Loop through the collection
                Dim myFilterString As String = Nothing
                Dim myFilterField As String = Nothing
                Dim myFilterCondition As String = Nothing
                Dim myFilterValue As String = Nothing
                Dim myCaseField As String = Nothing

                ' Filters are combined as alternatives. The loop leaves at the first filter that
                ' matches, or at the first "doesn't contain" that finds its text; otherwise
                ' myMatch holds whatever the last evaluated filter set. For example, Company
                ' contains "acme" and Office is (exactly) "paris", on an entry with company "Beta"
                ' and office "Paris": the first filter sets False, the second sets True and exits,
                ' so the entry counts.
                For Each myFilterString In myStringColl 'spline each filter
                    myLog("[Checking: " & myFilterString & "]")
                    ' Split on vbTab gives field, condition and value at positions 0, 1 and 2. A
                    ' filter with fewer parts makes the missing indexes throw, and each missing
                    ' part falls back to an empty string.
                    Dim myStringArray() As String = myFilterString.Split(vbTab) 'split the filterstring into an array of substrings
                    Try
                        myFilterField = myStringArray(0) 'Define the Filter Field name
                    Catch
                        myFilterField = ""
                    End Try
                    myLog("[FilterField: " & myFilterField & "]")
                    Try
                        myFilterCondition = myStringArray(1) 'Define the Filter Condition
                    Catch
                        myFilterCondition = ""
                    End Try
                    myLog("[FilterCondition: " & myFilterCondition & "]")
                    Try
                        myFilterValue = myStringArray(2) 'Define the Filter Value (string to compare with)
                    Catch
                        myFilterValue = ""
                    End Try
                    myLog("[FilterValue: " & myFilterValue & "]")

                    ' myCaseField is reset for each filter, so a field name that matches no Case
                    ' leaves it Nothing instead of carrying the previous filter's value.
                    myCaseField = Nothing
                    Select Case myFilterField
                        Case "Name"
                            Try
                                ' A cell holding an Int32 is treated as having no value: the empty
                                ' Then branch leaves myCaseField Nothing. Only a non-Int32 cell is
                                ' taken as the field text, and every Case below follows the same
                                ' rule.
                                If myFilterRow(0).GetType Is Type.GetType("System.Int32") Then
                                Else
                                    myCaseField = myFilterRow(0)
                                End If
                            Catch
                                myCaseField = Nothing
                            End Try
                        Case "Company"
                            Try
                                If myFilterRow(1).GetType Is Type.GetType("System.Int32") Then
                                Else
                                    myCaseField = myFilterRow(1)
                                End If
                            Catch
                                myCaseField = Nothing
                            End Try
                        Case "Department"
                            Try
                                If myFilterRow(2).GetType Is Type.GetType("System.Int32") Then
                                Else
                                    myCaseField = myFilterRow(2)
                                End If
                            Catch
                                myCaseField = Nothing
                            End Try
                        Case "State"
                            Try
                                If myFilterRow(3).GetType Is Type.GetType("System.Int32") Then
                                Else
                                    myCaseField = myFilterRow(3)
                                End If
                            Catch
                                myCaseField = Nothing
                            End Try
                        Case "Office"
                            Try
                                If myFilterRow(4).GetType Is Type.GetType("System.Int32") Then
                                Else
                                    myCaseField = myFilterRow(4)
                                End If
                            Catch
                                myCaseField = Nothing
                            End Try
                        Case "Country"
                            Try
                                If myFilterRow(5).GetType Is Type.GetType("System.Int32") Then
                                Else
                                    myCaseField = myFilterRow(5)
                                End If
                            Catch
                                myCaseField = Nothing
                            End Try
                        Case "Manager"
                            Try
                                If myFilterRow(6).GetType Is Type.GetType("System.Int32") Then
                                Else
                                    myCaseField = myFilterRow(6)
                                End If
                            Catch
                                myCaseField = Nothing
                            End Try
                        ' The filter field name "City" reads position 7, the PR_LOCALITY column.
                        Case "City"
                            Try
                                If myFilterRow(7).GetType Is Type.GetType("System.Int32") Then
                                Else
                                    myCaseField = myFilterRow(7)
                                End If
                            Catch
                                myCaseField = Nothing
                            End Try
                    End Select
                    Try
                        ' Trim throws on Nothing, so the empty Catch lets a missing field stay
                        ' Nothing for the condition checks.
                        myCaseField = myCaseField.Trim()
                    Catch

                    End Try
                    myLog("[CaseField:" & myCaseField & "]")

                    ' Comparisons ignore case by applying ToLower to both sides. A Nothing field
                    ' makes ToLower throw in "contains", "is (exactly)" and "doesn't contain", and
                    ' the empty Catch then leaves myMatch as it was. An unknown condition matches
                    ' no Case and also leaves myMatch unchanged.
                    Select Case myFilterCondition
                        Case "contains"
                            Try
                                myLog("[Check: " & myCaseField & " " & myFilterCondition & " " & myFilterValue & "]")
                                ' InStr returns the 1-based position of the value, or 0, so > 0
                                ' means found; "acme ltd" contains "acme" at position 1. When the
                                ' filter value is empty, InStr returns its start position, 1, so
                                ' an empty "contains" matches any field that has text.
                                If InStr(myCaseField.ToLower, myFilterValue.ToLower) > 0 Then
                                    myMatch = True
                                    myLog("[Match!]")
                                    Exit For
                                Else
                                    myMatch = False
                                    myLog("[No match]")
                                End If
                            Catch

                            End Try
                        Case "is (exactly)"
                            Try
                                myLog("[Check: " & myCaseField & " " & myFilterCondition & " " & myFilterValue & "]")
                                If myCaseField.ToLower = myFilterValue.ToLower Then
                                    myMatch = True
                                    myLog("[Match!]")
                                    Exit For
                                Else
                                    myMatch = False
                                    myLog("[No match]")
                                End If
                            Catch

                            End Try
                        ' A hit ends the filter loop with myMatch False, overriding any filters
                        ' still to come. A miss sets True but keeps looping, so a later filter can
                        ' still set it back to False.
                        Case "doesn't contain"
                            Try
                                myLog("[Check: " & myCaseField & " " & myFilterCondition & " " & myFilterValue & "]")
                                If InStr(myCaseField.ToLower, myFilterValue.ToLower) > 0 Then
                                    myMatch = False
                                    myLog("[No match!]")
                                    Exit For
                                Else
                                    myMatch = True
                                    myLog("[Match]")
                                End If
                            Catch

                            End Try
                        Case "is empty"
                            Try
                                myLog("[Check: " & myCaseField & " " & myFilterCondition)
                                ' In = VB treats Nothing as "", so a missing field and a field of
                                ' only spaces (trimmed to "") both match, and this test cannot
                                ' throw on Nothing.
                                If myCaseField = "" Or myCaseField = Nothing Then
                                    myMatch = True
                                    myLog("[Match!]")
                                    Exit For
                                Else
                                    myMatch = False
                                    myLog("[No match]")
                                End If
                            Catch

                            End Try
                        Case "is not empty"
                            Try
                                myLog("[Check: " & myCaseField & " " & myFilterCondition)
                                ' The opposite of "is empty": only a field that still has text
                                ' after trimming matches, and Nothing compares as "" here without
                                ' throwing.
                                If myCaseField <> "" And myCaseField <> Nothing Then
                                    myMatch = True
                                    myLog("[Match]")
                                    Exit For
                                Else
                                    myMatch = False
                                    myLog("[No match!]")
                                End If
                            Catch

                            End Try
                    End Select
                Next

                If myMatch = True Then
                    ' Only rows whose final myMatch is True add to the filtered count that
                    ' replaces the total.
                    myGALEntryCounter = myGALEntryCounter + 1
                End If

                'update the status every iteration
                mySetLabel(StatusBar, "Found " & myGALEntryCounter.ToString & " filtered Address List entries out of " & myGALEntryCounter2.ToString)

                myFilterRow = rdoGALMAPITable.GetRow()

            Loop Until myFilterRow Is Nothing
            myLog("[Filtering: Finished looping through Address List MAPITable]")
            ' A filter set that no entry passes aborts the sync here, before any contact is
            ' removed or created.
            If myGALEntryCounter > 0 Then
                myStatus(myGALEntryCounter.ToString & " filtered Address List entries found")
            Else
                myStatus("No filtered Address List entries found")
                myStatus("Logging off Outlook...")
                Try
                    rdoSession.Logoff()
                    MAPIUtils.Cleanup()
                    myLog("[Outlook logged off]")
                Catch

                End Try
                myStatus("Outlook Sync aborted")
                myStoppingThread()
                mySetTray("mGALSync16grey.ico", "Not Synchronized")
                mySetLabel(lblSynced, "Not Synchronized")
                myLogClose()
                Return
            End If


        End If

        ' For example, 250 entries against a limit of 100 show the Yes/No prompt, where No aborts
        ' and Yes continues. A count equal to the limit does not prompt.
        If myGALEntryCounter > myWarningLimit Then
            '   ALERT if GAL is greater than the warning limit (default 100) - ask whether to sync
            Dim myTitle, myMessage As String
            Dim myButtonStyle As MessageBoxButtons
            Dim myResult As DialogResult

            myTitle = "Warning: Large Address List"
            myMessage = "This Address List contains " & myGALEntryCounter.ToString & " entries and may take several minutes to process. Proceed?"
            myButtonStyle = MessageBoxButtons.YesNo

            Me.Invoke(New MethodInvoker(AddressOf BringToFront))
            myResult = myMessageBox(myMessage, myTitle, myButtonStyle, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)

            If myResult = DialogResult.No Then
                myStatus("Logging off Outlook...")
                Try
                    rdoSession.Logoff()
                    MAPIUtils.Cleanup()
                    myLog("[Outlook logged off]")
                Catch

                End Try
                myStatus("Outlook Sync aborted")
                myStoppingThread()
                mySetTray("mGALSync16grey.ico", "Not Synchronized")
                mySetLabel(lblSynced, "Not Synchronized")
                myLogClose()
                Return
            End If
        End If

        'Set some variables
        Dim myGALIterator As Integer
        Dim myCounter As Integer
        ' These three counters feed the progress line in both contact passes and the final
        ' summary. myRemovedCounter only rises after a Delete call returns.
        Dim myRemovedCounter As Integer = 0
        Dim myNewCounter As Integer = 0
        Dim myUpdatedCounter As Integer = 0

        myLog("[Opening Outlook Contacts...]")
        Dim rdoFolder As Redemption.RDOFolder = Nothing
        Dim rdoItems As Redemption.SafeItems = Nothing

        ' Open Outlook Contacts folder
        Try
            ' The default Contacts folder is the only folder this method searches, adds to and
            ' deletes from. Reading Items.Count inside the same Try means an unreadable folder
            ' also aborts here.
            rdoFolder = rdoSession.GetDefaultFolder(Redemption.rdoDefaultFolders.olFolderContacts)
            myLog("[Contacts folder set]")
            myLog("[" & rdoFolder.Items.Count.ToString & " Contacts found]")
        Catch
            myStatus("Failed to open Contacts folder")
            Me.Invoke(New MethodInvoker(AddressOf BringToFront))
            myMessageBox("Error: " & Err.Description & " No: " & Err.Number.ToString)
            myStatus("Logging off Outlook...")
            Try
                rdoSession.Logoff()
                MAPIUtils.Cleanup()
                myLog("[Outlook logged off]")
            Catch

            End Try
            myStatus("Outlook Sync aborted")
            myStoppingThread()
            mySetTray("mGALSync16grey.ico", "Not Synchronized")
            mySetLabel(lblSynced, "Not Synchronized")
            myLogClose()
            Return
        End Try

        myLog("")
        myLog("##### REMOVE #####")
        myLog("")

        Dim rdoPRContact As Redemption.MAPITable
        ' myCategoryID holds the property tag used for the categories column; myTablePR holds one
        ' row's categories array while it is scanned.
        Dim myCategoryID, myTablePR As Object
        Dim myCategoryIterator As Integer
        myStatus("Check for existing Contacts to be removed...")

        'Start the GAL removal check
        Dim myColumnsPR(9) As Object
        myLog("[Contacts MAPITable columns DIM'ed]")
        ' Dim myRowPR(9) gives ten elements, but each GetRow call replaces the array with the row
        ' that the table returns.
        Dim myRowPR(9) As Object
        myLog("[Contacts MAPITable row DIM'ed]")
        myLog("[Contacts MAPITable table DIM'ed]")

        Dim rdoContact As Redemption.RDOContactItem

        ' This MAPITable is replaced below by the folder's own Items.MAPITable before any columns
        ' are set, so only that second table is read.
        rdoPRContact = CreateObject("Redemption.MAPITable")
        myLog("[Contacts MAPITable object created]")

        Dim myColumnsAL(2), myRowAL As Object
        Dim rdoAddresses As Redemption.MAPITable

        myLog("[Address List MAPITable columns DIM'ed]")
        myLog("[Address List MAPITable row DIM'ed]")
        myLog("[Address List MAPITable filter DIM'ed]")
        myLog("[Address List MAPITable restriction DIM'ed]")
        myLog("[Address List MAPITable object DIM'ed]")

        ' rdoAddresses serves both GAL passes. It carries three name columns for the removal
        ' match, and later 24 columns for the new/update pass.
        rdoAddresses = CreateObject("Redemption.MAPITable")
        myLog("[Address List MAPITable object created]")
        rdoAddresses.Item = rdoAddressList2.AddressEntries
        myLog("[Address List MAPITable set]")

        'Add Column
        myColumnsAL(0) = PR_DISPLAY_NAME
        myColumnsAL(1) = PR_GIVEN_NAME
        myColumnsAL(2) = PR_SURNAME
        ' Column order fixes the row layout that the removal name match reads: 0 display name, 1
        ' given name, 2 surname.
        rdoAddresses.Columns = myColumnsAL
        myLog("[Address List MAPITable column added]")

        Dim rdoFilter As Redemption.TableFilter
        Dim rdoRestriction As Redemption.RestrictionProperty

        'Get the filter
        rdoFilter = rdoAddresses.Filter
        myLog("[Address List MAPITable filter set]")


        rdoPRContact = rdoFolder.Items.MAPITable
        myLog("[Contacts MAPITable object set]")

        Dim CategoriesId As Object = &H101E 'PT_MV_STRING8
        ' An empty folder skips the whole removal pass. At least one item is needed, because the
        ' categories tag is resolved through an item's GetIDsFromNames.
        If rdoFolder.Items.Count > 0 Then
            Dim rdoCont As Redemption.SafeContactItem
            rdoCont = CreateObject("Redemption.SafeContactItem")
            ' The first item is wrapped only to resolve the categories property id; the id it
            ' returns is then used as a column for every row of the table.
            rdoCont.Item = rdoFolder.Items.GetFirst
            ' GetIDsFromNames returns the id of the named property "Keywords". Combining it by Or
            ' with CategoriesId gives the full tag, so column 8 comes back as an array that the
            ' loop below reads with Length and indexes.
            myCategoryID = rdoCont.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}", "Keywords") Or CategoriesId
            myLog("[Contacts MAPITable Categories ID set]")


            ' Set the property columns you want to see
            myColumnsPR(0) = PR_DISPLAY_NAME
            myColumnsPR(1) = PR_COMPANY_NAME
            myColumnsPR(2) = PR_DEPARTMENT_NAME
            myColumnsPR(3) = PR_STATE_OR_PROVINCE
            myColumnsPR(4) = PR_OFFICE_LOCATION
            myColumnsPR(5) = PR_BUSINESS_ADDRESS_COUNTRY
            myColumnsPR(6) = PR_MANAGER_NAME
            myColumnsPR(7) = PR_LOCALITY
            myColumnsPR(8) = myCategoryID
            ' Column 9, the entry ID, is passed through HrArrayToString to GetMessageFromID, to
            ' open a contact for deletion here or for update in the next pass.
            myColumnsPR(9) = PR_ENTRYID

            ' Positions 0 to 7 follow the same field order as the counting table, so the removal
            ' filter check can use the same indexes.
            rdoPRContact.Columns = myColumnsPR
            myLog("[Contacts MAPITable columns set]")


            Dim myMatchWithAddressList As Boolean
            ' myMaxCount is only used as the denominator of the progress line.
            Dim myMaxCount As Integer = rdoPRContact.RowCount
            If rdoPRContact.RowCount > 0 Then
                rdoPRContact.GoToFirst()
                myLog("[Cursor at first row]")
                myRowPR = rdoPRContact.GetRow
                myLog("[First row read]")

                Dim myiterator As Integer = 0

                'Loop...
                Do
                    myCategoryIterator = 0
                    myMatchWithAddressList = False 'Clear previous result before start looping
                    Try
                        myLog("[Check type for: " + myRowPR(0) + "]")
                    Catch
                    End Try
                    Try
                        myLog("[Type is: " & myRowPR(8).GetType.ToString & "]")
                    Catch
                    End Try
                    ' A contact becomes a removal candidate only if its name and categories cells
                    ' are both real values and one category equals "GAL". Contacts without that
                    ' category are never removed. Because And evaluates both sides, both GetType
                    ' calls always run.
                    If myRowPR(8).GetType IsNot Type.GetType("System.Int32") And myRowPR(0).GetType IsNot Type.GetType("System.Int32") Then
                        myTablePR = myRowPR(8)
                        Try
                            ' Length and the indexing are late-bound on the categories value.
                            ' Anything other than an array throws into the empty Catch and leaves
                            ' the contact unmarked.
                            If myTablePR.Length > 0 Then
                                myLog(("[" & myTablePR.Length.ToString & " categories found for ") + myRowPR(0) + "]")
                                For myCategoryIterator = 0 To myTablePR.Length - 1
                                    myLog(("[Category " & myCategoryIterator.ToString & ": ") + myTablePR(myCategoryIterator) + "]")
                                    If myTablePR(myCategoryIterator) = "GAL" Then
                                        myLog("[" + myRowPR(0) + " is in GAL category]")
                                        myMatchWithAddressList = True
                                        Exit For
                                    End If
                                Next
                            End If
                        Catch

                        End Try

                    End If

                    ' A GAL-tagged contact faces two checks: first the filters against its own
                    ' fields, then a search for its name through the whole address list. Either
                    ' check can delete it.
                    If myMatchWithAddressList = True Then

                        'Rather than check every Address List entry again, check if it meets the filter criteria
                        'From above, we know at this point the Contact has the "GAL" in its category array
                        'We now need to check it against only the filtered Address List

                        myMatch = False

                        'Only do the filter check if there was an initial filter in place
                        If myFilters > 0 Then
                            myMatch = False
                            Dim myFilterString As String = Nothing
                            Dim myFilterField As String = Nothing
                            Dim myFilterCondition As String = Nothing
                            Dim myFilterValue As String = Nothing
                            Dim myCaseField As String = Nothing

                            ' The evaluation rules match the counting pass, but here the field
                            ' text comes from the contact's own row rather than from the list
                            ' entry.
                            For Each myFilterString In myStringColl 'spline each filter
                                myLog("[Checking: " & myFilterString & "]")
                                Dim myStringArray() As String = myFilterString.Split(vbTab) 'split the filterstring into an array of substrings
                                Try
                                    myFilterField = myStringArray(0) 'Define the Filter Field name
                                Catch
                                    myFilterField = ""
                                End Try
                                myLog("[FilterField: " & myFilterField & "]")
                                Try
                                    myFilterCondition = myStringArray(1) 'Define the Filter Condition
                                Catch
                                    myFilterCondition = ""
                                End Try
                                myLog("[FilterCondition: " & myFilterCondition & "]")
                                Try
                                    myFilterValue = myStringArray(2) 'Define the Filter Value (string to compare with)
                                Catch
                                    myFilterValue = ""
                                End Try
                                myLog("[FilterValue: " & myFilterValue & "]")

                                myCaseField = Nothing
                                Select Case myFilterField
                                    Case "Name"
                                        Try
                                            ' Written as IsNot with an empty Else, this is the
                                            ' same rule as before: an Int32 cell counts as no
                                            ' value.
                                            If myRowPR(0).GetType IsNot Type.GetType("System.Int32") Then
                                                myCaseField = myRowPR(0)
                                            Else
                                            End If
                                        Catch
                                            myCaseField = Nothing
                                        End Try
                                    Case "Company"
                                        Try
                                            If myRowPR(1).GetType IsNot Type.GetType("System.Int32") Then
                                                myCaseField = myRowPR(1)
                                            Else
                                            End If
                                        Catch
                                            myCaseField = Nothing
                                        End Try
                                    Case "Department"
                                        Try
                                            If myRowPR(2).GetType IsNot Type.GetType("System.Int32") Then
                                                myCaseField = myRowPR(2)
                                            Else
                                            End If
                                        Catch
                                            myCaseField = Nothing
                                        End Try
                                    Case "State"
                                        Try
                                            If myRowPR(3).GetType IsNot Type.GetType("System.Int32") Then
                                                myCaseField = myRowPR(3)
                                            Else
                                            End If
                                        Catch
                                            myCaseField = Nothing
                                        End Try
                                    Case "Office"
                                        Try
                                            If myRowPR(4).GetType IsNot Type.GetType("System.Int32") Then
                                                myCaseField = myRowPR(4)
                                            Else
                                            End If
                                        Catch
                                            myCaseField = Nothing
                                        End Try
                                    Case "Country"
                                        Try
                                            If myRowPR(5).GetType IsNot Type.GetType("System.Int32") Then
                                                myCaseField = myRowPR(5)
                                            Else
                                            End If
                                        Catch
                                            myCaseField = Nothing
                                        End Try
                                    Case "Manager"
                                        Try
                                            If myRowPR(6).GetType IsNot Type.GetType("System.Int32") Then
                                                myCaseField = myRowPR(6)
                                            Else
                                            End If
                                        Catch
                                            myCaseField = Nothing
                                        End Try
                                    Case "City"
                                        Try
                                            If myRowPR(7).GetType IsNot Type.GetType("System.Int32") Then
                                                myCaseField = myRowPR(7)
                                            Else
                                            End If
                                        Catch
                                            myCaseField = Nothing
                                        End Try
                                End Select
                                Try
                                    myCaseField = myCaseField.Trim()
                                Catch

                                End Try
                                myLog("[CaseField:" & myCaseField & "]")

                                Select Case myFilterCondition
                                    Case "contains"
                                        Try
                                            myLog("[Check: " & myCaseField & " " & myFilterCondition & " " & myFilterValue & "]")
                                            If InStr(myCaseField.ToLower, myFilterValue.ToLower) > 0 Then
                                                myMatch = True
                                                myLog("[Match!]")
                                                Exit For
                                            Else
                                                myMatch = False
                                                myLog("[No match]")
                                            End If
                                        Catch

                                        End Try
                                    Case "is (exactly)"
                                        Try
                                            myLog("[Check: " & myCaseField & " " & myFilterCondition & " " & myFilterValue & "]")
                                            If myCaseField.ToLower = myFilterValue.ToLower Then
                                                myMatch = True
                                                myLog("[Match!]")
                                                Exit For
                                            Else
                                                myMatch = False
                                                myLog("[No match]")
                                            End If
                                        Catch

                                        End Try
                                    Case "doesn't contain"
                                        Try
                                            myLog("[Check: " & myCaseField & " " & myFilterCondition & " " & myFilterValue & "]")
                                            If InStr(myCaseField.ToLower, myFilterValue.ToLower) > 0 Then
                                                myMatch = False
                                                myLog("[No match!]")
                                                Exit For
                                            Else
                                                myMatch = True
                                                myLog("[Match]")
                                            End If
                                        Catch

                                        End Try
                                    Case "is empty"
                                        Try
                                            myLog("[Check: " & myCaseField & " " & myFilterCondition)
                                            If myCaseField = "" Or myCaseField = Nothing Then
                                                myMatch = True
                                                myLog("[Match!]")
                                                Exit For
                                            Else
                                                myMatch = False
                                                myLog("[No match]")
                                            End If
                                        Catch

                                        End Try
                                    Case "is not empty"
                                        Try
                                            myLog("[Check: " & myCaseField & " " & myFilterCondition)
                                            If myCaseField <> "" And myCaseField <> Nothing Then
                                                myMatch = True
                                                myLog("[Match]")
                                                Exit For
                                            Else
                                                myMatch = False
                                                myLog("[No match!]")
                                            End If
                                        Catch

                                        End Try
                                End Select
                            Next


                            'Exit of loop
                            myLog("Done looping through Filters")

                            'Remove the entry if it didn't match any filters
                            If myMatch = False Then
                                'Removal of contact here!
                                'Then, loop to the next row
                                Try
                                    ' The contact is opened by its entry ID and deleted. Any
                                    ' failure is swallowed, and the removal counter is then not
                                    ' increased.
                                    myLog("[About to remove: " + myRowPR(0) + "]")
                                    rdoContact = rdoSession.GetMessageFromID(MAPIUtils.HrArrayToString(myRowPR(9)))
                                    rdoContact.Delete() 'if contact is not to be in the GAL, remove it from Outlook
                                    myLog("[" + myRowPR(0) + " removed]")
                                    myRemovedCounter = myRemovedCounter + 1
                                Catch

                                End Try
                            End If
                        End If
                        myMatch = False 'Reset the match to false
                        Try
                            myLog("[Don't remove yet " + myRowPR(0) + "]")
                            ' The contact's name is trimmed before the comparisons. The list
                            ' values it is compared with are not trimmed.
                            Dim myPRDisplay As String = myRowPR(0)
                            Try
                                myPRDisplay = myPRDisplay.Trim()
                            Catch

                            End Try
                            'Loop through the GAL and check if the Outlook contact is in the GAL
                            rdoAddresses.GoToFirst()
                            myLog("[Cursor at first row in Address List]")
                            ' Each contact rescans the address-list table from its first row, so
                            ' this pass costs about contacts × entries row reads.
                            myRowAL = rdoAddresses.GetRow()
                            myLog("[First row read]")


                            Dim myALDisplay As String, myALFirst As String, myALLast As String

                            Do
                                Try
                                    ' Missing list values become Nothing, which VB treats as ""
                                    ' when joining strings and when comparing with =.
                                    If myRowAL(0).GetType IsNot Type.GetType("System.Int32") Then
                                        myALDisplay = myRowAL(0)
                                    Else
                                        myALDisplay = Nothing
                                    End If
                                Catch
                                    myALDisplay = Nothing
                                End Try
                                myLog("[Display: " & myALDisplay & "]")
                                Try
                                    If myRowAL(1).GetType IsNot Type.GetType("System.Int32") Then
                                        myALFirst = myRowAL(1)
                                    Else
                                        myALFirst = Nothing
                                    End If
                                Catch
                                    myALFirst = Nothing
                                End Try
                                myLog("[First: " & myALFirst & "]")
                                Try
                                    If myRowAL(2).GetType IsNot Type.GetType("System.Int32") Then
                                        myALLast = myRowAL(2)
                                    Else
                                        myALLast = Nothing
                                    End If
                                Catch
                                    myALLast = Nothing
                                End Try
                                myLog("[Last: " & myALLast & "]")

                                ' The contact matches if its trimmed display name equals the list
                                ' entry's display name, first name or last name, or one of six
                                ' joins of first and last name. For first "Ann" and last "Lee",
                                ' that accepts "Ann, Lee", "Lee, Ann", "Ann Lee", "Lee Ann",
                                ' "AnnLee" and "LeeAnn". Or evaluates every term, and the scan
                                ' stops at the first matching row.
                                If (myPRDisplay = myALDisplay Or myPRDisplay = myALFirst Or myPRDisplay = myALLast) Or (myPRDisplay = myALFirst & ", " & myALLast) Or (myPRDisplay = myALLast & ", " & myALFirst) Or (myPRDisplay = myALFirst & " " & myALLast) Or (myPRDisplay = myALLast & " " & myALFirst) Or (myPRDisplay = myALFirst & myALLast) Or (myPRDisplay = myALLast & myALFirst) Then
                                    'MATCH!!! No action required
                                    myMatch = True
                                    Exit Do
                                End If
                                myRowAL = rdoAddresses.GetRow()
                            Loop Until myRowAL Is Nothing

                            ' No list entry carries the contact's name, so the contact is treated
                            ' as gone from the address list and is deleted.
                            If myMatch = False Then 'If no match, remove the Contact


                                'Removal of contact here!
                                'Then, loop to the next row
                                Try
                                    myLog("[About to remove: " + myRowPR(0) + "]")
                                    rdoContact = rdoSession.GetMessageFromID(MAPIUtils.HrArrayToString(myRowPR(9)))
                                    rdoContact.Delete() 'if contact is not to be in the GAL, remove it from Outlook
                                    myLog("[" + myRowPR(0) + " removed]")
                                    myRemovedCounter = myRemovedCounter + 1

                                Catch

                                End Try
                            Else
                                Try
                                    myLog("[Don't remove " + myRowPR(0) + "]")
                                Catch

                                End Try
                            End If
                        Catch

                        End Try
                    End If
                    myiterator = myiterator + 1
                    ' The progress line counts contacts visited. The new and updated counts are
                    ' still 0 during this pass.
                    mySetLabel(StatusBar, myNewCounter.ToString & " new, " & myUpdatedCounter.ToString & " updated, " & myRemovedCounter.ToString & " removed of " & myiterator.ToString & " out of " & myMaxCount.ToString)
                    myLog(StatusBar.Text)
                    myRowPR = rdoPRContact.GetRow

                    myLog("Loop...")
                Loop Until myRowPR Is Nothing
            End If
        End If

        myLog("[End of Remove loop]")
        myLog("")
        myLog("##### NEW/UPDATE #####")
        myLog("")

        'All contacts checked, now loop through the GAL and check for new contacts and update detail changes
        myStatus("Check for new/updated Contacts...")

        myCounter = 0 'not needed to be 0 I think
        myGALIterator = 1 'first row


        ' Dim myColumns(23) gives 24 columns, positions 0 to 23, in the order assigned below. Each
        ' read in the loop uses the same position.
        Dim myColumns(23), myRow As Object
        myLog("[Address MAPITable Columns DIM'ed]")

        'Reset the filter before restricting
        rdoFilter.Clear()
        myLog("[Address MAPITable filter cleared]")
        ' rdoFilter still refers to the address-list table here, so Clear followed by Restrict
        ' makes the new/update pass walk every entry of the list.
        rdoFilter.Restrict()
        myLog("[Address MAPITable restriction re-applied]")

        ' Details:
        '   Name
        '   FirstName
        '   LastName
        '   BusinessPhone
        '   MobilePhone
        '   Email
        '   Company
        '   Locality
        '   Department
        '   State
        '   Office
        '   Country
        '   Manager
        myColumns(0) = PR_DISPLAY_NAME
        myColumns(1) = PR_GIVEN_NAME
        myColumns(2) = PR_SURNAME
        myColumns(3) = PR_BUSINESS_TELEPHONE_NUMBER
        myColumns(4) = PR_MOBILE_TELEPHONE_NUMBER
        myColumns(5) = PR_SMTP_ADDRESS
        myColumns(6) = PR_COMPANY_NAME
        myColumns(7) = PR_LOCALITY
        myColumns(8) = PR_DEPARTMENT_NAME
        myColumns(9) = PR_STATE_OR_PROVINCE
        myColumns(10) = PR_OFFICE_LOCATION
        myColumns(11) = PR_BUSINESS_ADDRESS_COUNTRY
        myColumns(12) = PR_MANAGER_NAME
        myColumns(13) = PR_STREET_ADDRESS
        myColumns(14) = PR_TITLE
        myColumns(15) = PR_POSTAL_CODE
        myColumns(16) = PR_ASSISTANT
        myColumns(17) = PR_BUSINESS2_TELEPHONE_NUMBER
        myColumns(18) = PR_BUSINESS_FAX_NUMBER
        myColumns(19) = PR_ASSISTANT_TELEPHONE_NUMBER
        myColumns(20) = PR_HOME_TELEPHONE_NUMBER
        myColumns(21) = PR_HOME2_TELEPHONE_NUMBER
        myColumns(22) = PR_PAGER_TELEPHONE_NUMBER
        myColumns(23) = PR_NOTES
        ' Replacing the columns on rdoAddresses redefines what every later GetRow returns.
        ' Positions 13 to 23 are read only in full-details mode.
        rdoAddresses.Columns = myColumns
        myLog("[Address List MAPITable columns added]")

        ' This loop follows the same pattern as before: each GetRow advances, and the loop ends
        ' once GetRow returns Nothing.
        rdoAddresses.GoToFirst()
        myLog("[Cursor at first row in Address List]")
        myRow = rdoAddresses.GetRow()
        myLog("[First row read]")

        myLog("[Update Contact object created]")

        Do
            'Get the GAL details
            Dim myDisplay, myFirstName, myLastName, myBusinessPhone, myMobilePhone, myEmail, myCompany, myCity, myDepartment, myState, myOffice, myCountry, myManager, myAssistant As String

            'Get the GAL details
            Try
                If myRow(0).GetType IsNot Type.GetType("System.Int32") Then
                    myDisplay = myRow(0)
                Else
                    myDisplay = Nothing
                End If
            Catch
                myDisplay = Nothing
            End Try
            myLog("[Display: " & myDisplay & "]")
            ' Entries without a display name (Len of Nothing is 0) are skipped entirely. They are
            ' still counted in myCounter below, since they never reach the filter jump.
            If Len(myDisplay) > 0 Then
                Try
                    If myRow(1).GetType IsNot Type.GetType("System.Int32") Then
                        myFirstName = myRow(1)
                    Else
                        myFirstName = Nothing
                    End If
                Catch
                    myFirstName = Nothing
                End Try
                myLog("[First: " & myFirstName & "]")

                Try
                    If myRow(2).GetType IsNot Type.GetType("System.Int32") Then
                        myLastName = myRow(2)
                    Else
                        myLastName = Nothing
                    End If
                Catch
                    myLastName = Nothing
                End Try
                myLog("[Last: " & myLastName & "]")

                Try
                    If myRow(3).GetType IsNot Type.GetType("System.Int32") Then
                        myBusinessPhone = myRow(3)
                    Else
                        myBusinessPhone = Nothing
                    End If
                Catch
                    myBusinessPhone = Nothing
                End Try
                myLog("[Business: " & myBusinessPhone & "]")

                Try
                    If myRow(4).GetType IsNot Type.GetType("System.Int32") Then
                        myMobilePhone = myRow(4)
                        myLog("[Mobile: " & myMobilePhone & "]")
                    Else
                        myMobilePhone = Nothing
                    End If
                Catch
                    myMobilePhone = Nothing
                End Try

                Try
                    If myRow(5).GetType IsNot Type.GetType("System.Int32") Then
                        myEmail = myRow(5)
                    Else
                        myEmail = Nothing
                    End If
                Catch
                    myEmail = Nothing
                End Try

                myLog("[Email: " & myEmail & "]")

                Try
                    If myRow(6).GetType IsNot Type.GetType("System.Int32") Then
                        myCompany = myRow(6)
                    Else
                        myCompany = Nothing
                    End If
                Catch
                    myCompany = Nothing
                End Try
                myLog("[Company: " & myCompany & "]")

                Try
                    If myRow(7).GetType IsNot Type.GetType("System.Int32") Then
                        myCity = myRow(7)
                    Else
                        myCity = Nothing
                    End If
                Catch
                    myCity = Nothing
                End Try
                myLog("[City: " & myCity & "]")

                Try
                    If myRow(8).GetType IsNot Type.GetType("System.Int32") Then
                        myDepartment = myRow(8)
                    Else
                        myDepartment = Nothing
                    End If
                Catch
                    myDepartment = Nothing
                End Try
                myLog("[Department: " & myDepartment & "]")

                Try
                    If myRow(9).GetType IsNot Type.GetType("System.Int32") Then
                        myState = myRow(9)
                    Else
                        myState = Nothing
                    End If
                Catch
                    myState = Nothing
                End Try
                myLog("[State: " & myState & "]")

                Try
                    If myRow(10).GetType IsNot Type.GetType("System.Int32") Then
                        myOffice = myRow(10)
                    Else
                        myOffice = Nothing
                    End If
                Catch
                    myOffice = Nothing
                End Try
                myLog("[Office: " & myOffice & "]")

                Try
                    If myRow(11).GetType IsNot Type.GetType("System.Int32") Then
                        myCountry = myRow(11)
                    Else
                        myCountry = Nothing
                    End If
                Catch
                    myCountry = Nothing
                End Try
                myLog("[Country: " & myCountry & "]")

                Try
                    If myRow(12).GetType IsNot Type.GetType("System.Int32") Then
                        myManager = myRow(12)
                    Else
                        myManager = Nothing
                    End If
                Catch
                    myManager = Nothing
                End Try
                myLog("[Manager: " & myManager & "]")

                'Only process Contacts if they match one of the filters
                myMatch = True
                ' Without filters, every named entry is processed. With filters, the alternative
                ' rules of the counting pass apply, now to the list values read above.
                If myFilters > 0 Then
                    myMatch = False
                    Dim myFilterString As String = Nothing
                    Dim myFilterField As String = Nothing
                    Dim myFilterCondition As String = Nothing
                    Dim myFilterValue As String = Nothing
                    Dim myCaseField As String = Nothing

                    For Each myFilterString In myStringColl 'spline each filter
                        myLog("[Checking: " & myFilterString & "]")
                        Dim myStringArray() As String = myFilterString.Split(vbTab) 'split the filterstring into an array of substrings
                        Try
                            myFilterField = myStringArray(0) 'Define the Filter Field name
                        Catch
                            myFilterField = ""
                        End Try
                        myLog("[FilterField: " & myFilterField & "]")
                        Try
                            myFilterCondition = myStringArray(1) 'Define the Filter Condition
                        Catch
                            myFilterCondition = ""
                        End Try
                        myLog("[FilterCondition: " & myFilterCondition & "]")
                        Try
                            myFilterValue = myStringArray(2) 'Define the Filter Value (string to compare with)
                        Catch
                            myFilterValue = ""
                        End Try
                        myLog("[FilterValue: " & myFilterValue & "]")

                        myCaseField = Nothing
                        ' Values come from variables already read for this entry, so these Try
                        ' blocks have nothing that can throw. Name maps to the display name and
                        ' City to the locality value.
                        Select Case myFilterField
                            Case "Company"
                                Try
                                    myCaseField = myCompany
                                Catch
                                    myCaseField = Nothing
                                End Try
                            Case "Department"
                                Try
                                    myCaseField = myDepartment
                                Catch
                                    myCaseField = Nothing
                                End Try
                            Case "State"
                                Try
                                    myCaseField = myState
                                Catch
                                    myCaseField = Nothing
                                End Try
                            Case "Office"
                                Try
                                    myCaseField = myOffice
                                Catch
                                    myCaseField = Nothing
                                End Try
                            Case "Country"
                                Try
                                    myCaseField = myCountry
                                Catch
                                    myCaseField = Nothing
                                End Try
                            Case "Manager"
                                Try
                                    myCaseField = myManager
                                Catch
                                    myCaseField = Nothing
                                End Try
                            Case "Name"
                                Try
                                    myCaseField = myDisplay
                                Catch
                                    myCaseField = Nothing
                                End Try
                            Case "City"
                                Try
                                    myCaseField = myCity
                                Catch
                                    myCaseField = Nothing
                                End Try
                        End Select
                        Try
                            myCaseField = myCaseField.Trim()
                        Catch

                        End Try

                        Select Case myFilterCondition
                            Case "contains"
                                Try
                                    myLog("[Check: " & myCaseField & " " & myFilterCondition & " " & myFilterValue & "]")
                                    If InStr(myCaseField.ToLower, myFilterValue.ToLower) > 0 Then
                                        myMatch = True
                                        myLog("[Match!]")
                                        Exit For
                                    Else
                                        myMatch = False
                                        myLog("[No match]")
                                    End If
                                Catch

                                End Try
                            Case "is (exactly)"
                                Try
                                    myLog("[Check: " & myCaseField & " " & myFilterCondition & " " & myFilterValue & "]")
                                    If myCaseField.ToLower = myFilterValue.ToLower Then
                                        myMatch = True
                                        myLog("[Match!]")
                                        Exit For
                                    Else
                                        myMatch = False
                                        myLog("[No match]")
                                    End If
                                Catch

                                End Try
                            Case "doesn't contain"
                                Try
                                    myLog("[Check: " & myCaseField & " " & myFilterCondition & " " & myFilterValue & "]")
                                    If InStr(myCaseField.ToLower, myFilterValue.ToLower) > 0 Then
                                        myMatch = False
                                        myLog("[No match!]")
                                        Exit For
                                    Else
                                        myMatch = True
                                        myLog("[Match]")
                                    End If
                                Catch

                                End Try
                            Case "is empty"
                                Try
                                    myLog("[Check: " & myCaseField & " " & myFilterCondition)
                                    If myCaseField = "" Or myCaseField = Nothing Then
                                        myMatch = True
                                        myLog("[Match!]")
                                        Exit For
                                    Else
                                        myMatch = False
                                        myLog("[No match]")
                                    End If
                                Catch

                                End Try
                            Case "is not empty"
                                Try
                                    myLog("[Check: " & myCaseField & " " & myFilterCondition)
                                    If myCaseField <> "" And myCaseField <> Nothing Then
                                        myMatch = True
                                        myLog("[Match]")
                                        Exit For
                                    Else
                                        myMatch = False
                                        myLog("[No match!]")
                                    End If
                                Catch

                                End Try
                        End Select
                    Next
                    myLog("[Match flag: " & myMatch.ToString & "]")

                    'Only update contacts which match filters
                    If myMatch = False Then
                        ' Jumping to NextEntry also skips the counter increment, so filtered-out
                        ' entries are left out of myCounter.
                        GoTo NextEntry
                    End If
                End If

                Dim myAddressString As String
                Dim myTitleString As String
                Dim myZipString As String
                Dim myBusiness2Phone As String
                Dim myFaxNumber As String
                Dim myAssistantNumber As String
                Dim myHomeNumber As String
                Dim myHome2Number As String
                Dim myPagerNumber As String
                Dim myNotesString As String

                ' In basic mode every detail string is set to Nothing, and none of them is
                ' compared or copied.
                If myDefaultDetails = 1 Then
                    Try
                        If myRow(13).GetType IsNot Type.GetType("System.Int32") Then
                            myAddressString = myRow(13)
                            ' Line breaks in the street address become commas: "1 Main St", CRLF,
                            ' "Suite 2" becomes "1 Main St,Suite 2".
                            myAddressString = myAddressString.Replace(vbCrLf, ",")
                        Else
                            myAddressString = Nothing
                        End If
                    Catch
                        myAddressString = Nothing
                    End Try
                    myLog("[Address: " & myAddressString & "]")

                    Try
                        If myRow(14).GetType IsNot Type.GetType("System.Int32") Then
                            myTitleString = myRow(14)
                        Else
                            myTitleString = Nothing
                        End If
                    Catch
                        myTitleString = Nothing
                    End Try
                    myLog("[Title: " & myTitleString & "]")

                    Try
                        If myRow(15).GetType IsNot Type.GetType("System.Int32") Then
                            myZipString = myRow(15)
                        Else
                            myZipString = Nothing
                        End If
                    Catch
                        myZipString = Nothing
                    End Try
                    myLog("[Zip: " & myZipString & "]")

                    Try
                        If myRow(16).GetType IsNot Type.GetType("System.Int32") Then
                            myAssistant = myRow(16)
                        Else
                            myAssistant = Nothing
                        End If
                    Catch
                        myAssistant = Nothing
                    End Try
                    myLog("[Assistant: " & myAssistant & "]")

                    Try
                        myLog("Business2 Type: " & myRow(17).GetType.ToString)
                        ' This column can come back as an Object array, in which case only its
                        ' first element is kept. Any other non-Int32 value is used as it is.
                        If myRow(17).GetType Is Type.GetType("System.Int32") Then
                            myBusiness2Phone = Nothing
                        ElseIf myRow(17).GetType Is Type.GetType("System.Object[]") Then
                            myLog("Business2 type is System.Object[]")
                            Dim str() As Object
                            str = myRow(17)
                            myBusiness2Phone = str(0)
                        Else
                            myBusiness2Phone = myRow(17)
                        End If
                    Catch
                        myBusiness2Phone = Nothing
                    End Try
                    myLog("[Business2: " & myBusiness2Phone & "]")

                    Try
                        If myRow(18).GetType IsNot Type.GetType("System.Int32") Then
                            myFaxNumber = myRow(18)
                        Else
                            myFaxNumber = Nothing
                        End If
                    Catch
                        myFaxNumber = Nothing
                    End Try
                    myLog("[Fax: " & myFaxNumber & "]")

                    Try
                        If myRow(19).GetType IsNot Type.GetType("System.Int32") Then
                            myAssistantNumber = myRow(19)
                        Else
                            myAssistantNumber = Nothing
                        End If
                    Catch
                        myAssistantNumber = Nothing
                    End Try
                    myLog("[AssistantPhone: " & myAssistantNumber & "]")
                    Try
                        If myRow(20).GetType IsNot Type.GetType("System.Int32") Then
                            myHomeNumber = myRow(20)
                        Else
                            myHomeNumber = Nothing
                        End If
                    Catch
                        myHomeNumber = Nothing
                    End Try
                    myLog("[Home: " & myHomeNumber & "]")

                    Try
                        If myRow(21).GetType IsNot Type.GetType("System.Int32") Then
                            myHome2Number = myRow(21)
                        Else
                            myHome2Number = Nothing
                        End If
                    Catch
                        myHome2Number = Nothing
                    End Try
                    myLog("[Home2: " & myHome2Number & "]")

                    Try
                        If myRow(22).GetType IsNot Type.GetType("System.Int32") Then
                            myPagerNumber = myRow(22)
                        Else
                            myPagerNumber = Nothing
                        End If
                    Catch
                        myPagerNumber = Nothing
                    End Try
                    myLog("[Pager: " & myPagerNumber & "]")

                    Try
                        If myRow(23).GetType IsNot Type.GetType("System.Int32") Then
                            myNotesString = myRow(23)
                        Else
                            myNotesString = Nothing
                        End If
                    Catch
                        myNotesString = Nothing
                    End Try

                    myLog("[Notes: " & myNotesString & "]")


                Else
                    myAddressString = Nothing
                    myTitleString = Nothing
                    myZipString = Nothing
                    myAssistant = Nothing
                    myBusiness2Phone = Nothing
                    myFaxNumber = Nothing
                    myAssistantNumber = Nothing
                    myHomeNumber = Nothing
                    myHome2Number = Nothing
                    myPagerNumber = Nothing
                    myNotesString = Nothing
                End If

                ' j decides the outcome for this entry: 0 creates a new contact, above 0 updates
                ' the matched one, and -1 leaves everything alone. It stays 0 if the lookup throws
                ' before setting it, so a new contact is then created.
                Dim j As Integer = 0
                Try
                    'check if Address Book Contact already exists
                    myLog("[Contacts MAPITable filter DIM'ed]")
                    myLog("[Contacts List MAPITable restriction DIM'ed]")

                    ' From here on, rdoFilter refers to the contacts table, so each Restrict
                    ' narrows rdoPRContact and RowCount reports how many contacts match. Clearing
                    ' first removes the restriction left over from the previous entry.
                    rdoFilter = rdoPRContact.Filter
                    myLog("About to clear Remove filter...")
                    rdoFilter.Clear()
                    myLog("Filter cleared. Start setting new filter...")

                    'Filter the Contacts on the display name
                    rdoRestriction = rdoFilter.SetKind(Redemption.RestrictionKind.RES_PROPERTY)
                    myLog("Set filter ulPropTag...")
                    rdoRestriction.ulPropTag = PR_DISPLAY_NAME
                    myLog("Set filter relop...")
                    rdoRestriction.relop = Redemption.PropsRelop.RELOP_EQ
                    myLog("Set filter lpProp...")
                    Try
                        ' The trimmed display name is kept in myDisplay, so it is also the name a
                        ' new contact is saved with.
                        myDisplay = myDisplay.Trim()
                    Catch

                    End Try
                    rdoRestriction.lpProp = myDisplay

                    myLog("Apply filter restrict...")
                    rdoFilter.Restrict()
                    myLog("Filter restrict applied...")

                    ' Lookups are tried in order until one returns rows: display name, then given
                    ' name, then surname equal to the list's display name; then the contact's
                    ' display name equal to "First, Last", "Last, First", "First Last", "Last
                    ' First", "FirstLast" and "LastFirst". For a list entry Ann / Lee with display
                    ' "Ann Lee", a contact displayed as "Lee, Ann" is found at the fifth try.
                    If rdoPRContact.RowCount = 0 Then
                        'First check with First Name
                        rdoFilter.Clear()
                        rdoRestriction = rdoFilter.SetKind(Redemption.RestrictionKind.RES_PROPERTY)
                        rdoRestriction.ulPropTag = PR_GIVEN_NAME
                        rdoRestriction.relop = Redemption.PropsRelop.RELOP_EQ
                        rdoRestriction.lpProp = myDisplay
                        rdoFilter.Restrict()
                        If rdoPRContact.RowCount = 0 Then
                            'Second check with Last Name
                            rdoFilter.Clear()
                            rdoRestriction = rdoFilter.SetKind(Redemption.RestrictionKind.RES_PROPERTY)
                            rdoRestriction.ulPropTag = PR_SURNAME
                            rdoRestriction.relop = Redemption.PropsRelop.RELOP_EQ
                            rdoRestriction.lpProp = myDisplay
                            rdoFilter.Restrict()
                            If rdoPRContact.RowCount = 0 Then
                                'Check display name combined from first and last name
                                rdoFilter.Clear()
                                rdoRestriction = rdoFilter.SetKind(Redemption.RestrictionKind.RES_PROPERTY)
                                rdoRestriction.ulPropTag = PR_DISPLAY_NAME
                                rdoRestriction.relop = Redemption.PropsRelop.RELOP_EQ
                                ' Nothing name parts join as empty strings, so an entry with no
                                ' first name tries ", Lee" here.
                                rdoRestriction.lpProp = myFirstName & ", " & myLastName
                                rdoFilter.Restrict()
                                If rdoPRContact.RowCount = 0 Then
                                    'Check display name combined from first and last name
                                    rdoFilter.Clear()
                                    rdoRestriction = rdoFilter.SetKind(Redemption.RestrictionKind.RES_PROPERTY)
                                    rdoRestriction.ulPropTag = PR_DISPLAY_NAME
                                    rdoRestriction.relop = Redemption.PropsRelop.RELOP_EQ
                                    rdoRestriction.lpProp = myLastName & ", " & myFirstName
                                    rdoFilter.Restrict()
                                    If rdoPRContact.RowCount = 0 Then
                                        'Check display name combined from first and last name
                                        rdoFilter.Clear()
                                        rdoRestriction = rdoFilter.SetKind(Redemption.RestrictionKind.RES_PROPERTY)
                                        rdoRestriction.ulPropTag = PR_DISPLAY_NAME
                                        rdoRestriction.relop = Redemption.PropsRelop.RELOP_EQ
                                        rdoRestriction.lpProp = myFirstName & " " & myLastName
                                        rdoFilter.Restrict()
                                        If rdoPRContact.RowCount = 0 Then
                                            'Check display name combined from first and last name
                                            rdoFilter.Clear()
                                            rdoRestriction = rdoFilter.SetKind(Redemption.RestrictionKind.RES_PROPERTY)
                                            rdoRestriction.ulPropTag = PR_DISPLAY_NAME
                                            rdoRestriction.relop = Redemption.PropsRelop.RELOP_EQ
                                            rdoRestriction.lpProp = myLastName & " " & myFirstName
                                            rdoFilter.Restrict()
                                            If rdoPRContact.RowCount = 0 Then
                                                'Check display name combined from first and last name
                                                rdoFilter.Clear()
                                                rdoRestriction = rdoFilter.SetKind(Redemption.RestrictionKind.RES_PROPERTY)
                                                rdoRestriction.ulPropTag = PR_DISPLAY_NAME
                                                rdoRestriction.relop = Redemption.PropsRelop.RELOP_EQ
                                                rdoRestriction.lpProp = myFirstName & myLastName
                                                rdoFilter.Restrict()
                                                If rdoPRContact.RowCount = 0 Then
                                                    'Check display name combined from first and last name
                                                    rdoFilter.Clear()
                                                    rdoRestriction = rdoFilter.SetKind(Redemption.RestrictionKind.RES_PROPERTY)
                                                    rdoRestriction.ulPropTag = PR_DISPLAY_NAME
                                                    rdoRestriction.relop = Redemption.PropsRelop.RELOP_EQ
                                                    rdoRestriction.lpProp = myLastName & myFirstName
                                                    rdoFilter.Restrict()
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    If rdoPRContact.RowCount > 0 Then 'we have a possible match
                        myLog("[Possible match for " & myDisplay & "]")
                        ' Only the first matching contact is read, so when several contacts share
                        ' the name, the others are not looked at. myRowPR is reused, and its
                        ' entry-ID column is what the update opens.
                        rdoPRContact.GoToFirst()
                        myLog("[Cursor at first row]")
                        myRowPR = rdoPRContact.GetRow
                        myLog("[First row read]")
                        Try
                            myTablePR = myRowPR(8)
                            ' If the categories cell is not an array, such as an Int32 for a
                            ' contact with no categories, Length fails and the Catch sets j to -1,
                            ' so the entry is neither updated nor created. A matched contact whose
                            ' categories lack "GAL" leaves j at 0, so a new GAL contact is created
                            ' beside it.
                            myLog("[Categories: " & Convert.ToInt32(myTablePR.Length).ToString)
                            If myTablePR.Length > 0 Then
                                For myCategoryIterator = 0 To myTablePR.Length - 1
                                    myLog(("[Category " & myCategoryIterator.ToString & ": ") + myTablePR(myCategoryIterator) + "]")
                                    If myTablePR(myCategoryIterator) = "GAL" Then
                                        myLog("[" + myRowPR(0) + " is in GAL category]")
                                        j = j + 1
                                        Exit For
                                    End If
                                Next
                            End If
                        Catch
                            j = -1
                            myLog("[Warning: Duplicate already exists (" & j.ToString & ")")
                        End Try
                    Else
                        myLog("[No match for " & myDisplay & "]")
                        'Proceed to add new contact
                    End If

                Catch
                    myLog("Ooops!")
                    'Continue to create the Contact
                End Try

                If j >= 0 Then
                    'Create the new Contact if no match
                    If j > 0 Then
                        myLog("[UPDATE: " & myDisplay & "]")
                        Try
                            ' Each field is compared and written in its own Try, so one failing
                            ' property does not stop the rest. myUpdateFlag records whether
                            ' anything changed.
                            rdoContact = rdoSession.GetMessageFromID(MAPIUtils.HrArrayToString(myRowPR(9)))
                            Dim myUpdateFlag As Boolean = False
                            With rdoContact
                                Try
                                    myLog("[Compare Business: '" & .BusinessTelephoneNumber & "' with '" & myBusinessPhone & "']")
                                    ' Convert.ToString turns a missing Outlook value into "", and
                                    ' VB = treats Nothing as "", so an empty phone on both sides
                                    ' counts as unchanged and causes no save.
                                    If Convert.ToString(.BusinessTelephoneNumber) <> myBusinessPhone Then 'Compare the current value with the incoming value, changing if necessary
                                        .BusinessTelephoneNumber = myBusinessPhone
                                        myLog("[Business changed to " & myBusinessPhone & "]")
                                        myUpdateFlag = True
                                    Else
                                        myLog("[Business not changed]")
                                    End If
                                Catch

                                End Try
                                Try
                                    myLog("[Compare Mobile: '" & .MobileTelephoneNumber & "' with '" & myMobilePhone & "']")
                                    If .MobileTelephoneNumber <> myMobilePhone Then 'Compare the current value with the incoming value, changing if necessary
                                        .MobileTelephoneNumber = myMobilePhone
                                        myLog("[Mobile changed to " & myMobilePhone & "]")
                                        myUpdateFlag = True
                                    End If
                                Catch

                                End Try
                                Try
                                    ' The email counts as changed only when the current
                                    ' Email1DisplayName does not contain the list address,
                                    ' ignoring case. New contacts get a display name that holds
                                    ' the address in parentheses, so they pass this test on later
                                    ' runs.
                                    If InStr(LCase(.Email1DisplayName), LCase(myEmail)) = 0 Then 'Compare the current value with the incoming value, changing if necessary
                                        .Email1DisplayName = myEmail
                                        .Email1Address = myEmail
                                        .Email1AddressType = "SMTP"
                                        myLog("[Email changed to " & myEmail & "]")
                                        myUpdateFlag = True
                                    End If
                                Catch

                                End Try
                                Try
                                    myLog("[Compare Sensivitity: " & .Sensitivity.ToString & " vs " & mySensitivity.ToString & "]")
                                    ' Sensitivity comes from the registry rather than from the
                                    ' list, so changing the setting updates every matched contact
                                    ' on the next run.
                                    If .Sensitivity <> mySensitivity Then 'Compare the current value with the incoming value, changing if necessary
                                        .Sensitivity = mySensitivity
                                        myLog("[Sensitivity changed to " & mySensitivity.ToString & "]")
                                        myUpdateFlag = True
                                    End If
                                Catch

                                End Try
                                ' Only full-details mode compares and rewrites the fields below.
                                ' That includes the company, city, department, state, office,
                                ' country and manager that new contacts receive in both modes.
                                If myDefaultDetails = 1 Then
                                    Try
                                        If .BusinessAddressStreet <> myAddressString Then 'Compare the current value with the incoming value, changing if necessary
                                            .BusinessAddressStreet = myAddressString
                                            myLog("[Address changed to " & myAddressString & "]")
                                            myUpdateFlag = True
                                        End If
                                    Catch

                                    End Try
                                    Try
                                        If .CompanyName <> myCompany Then 'Compare the current value with the incoming value, changing if necessary
                                            .CompanyName = myCompany
                                            myLog("[Company changed to " & myCompany & "]")
                                            ' Categories are rewritten only when this field
                                            ' changes and it is the configured category field. The
                                            ' new string starts with "GAL", which keeps the
                                            ' category the removal pass looks for; a company
                                            ' change to "Acme" with field "Company" gives "GAL,
                                            ' Acme".
                                            If myCategory <> 0 And myAdditionalField = "Company" Then .Categories = "GAL, " & myCompany
                                            myUpdateFlag = True
                                        End If
                                    Catch

                                    End Try

                                    Try
                                        If .JobTitle <> myTitleString Then 'Compare the current value with the incoming value, changing if necessary
                                            .JobTitle = myTitleString
                                            myLog("[Title changed to " & myTitleString & "]")
                                            myUpdateFlag = True
                                        End If
                                    Catch

                                    End Try
                                    Try
                                        If .BusinessAddressCity <> myCity Then 'Compare the current value with the incoming value, changing if necessary
                                            .BusinessAddressCity = myCity
                                            myLog("[City changed to " & myCity & "]")
                                            If myCategory <> 0 And myAdditionalField = "City" Then .Categories = "GAL, " & myCity
                                            myUpdateFlag = True
                                        End If
                                    Catch

                                    End Try
                                    Try
                                        If .Department <> myDepartment Then 'Compare the current value with the incoming value, changing if necessary
                                            .Department = myDepartment
                                            myLog("[Department changed to " & myDepartment & "]")
                                            If myCategory <> 0 And myAdditionalField = "Department" Then .Categories = "GAL, " & myDepartment
                                            myUpdateFlag = True
                                        End If
                                    Catch

                                    End Try
                                    Try
                                        If .BusinessAddressState <> myState Then 'Compare the current value with the incoming value, changing if necessary
                                            .BusinessAddressState = myState
                                            myLog("[State changed to " & myState & "]")
                                            If myCategory <> 0 And myAdditionalField = "State" Then .Categories = "GAL, " & myState
                                            myUpdateFlag = True
                                        End If
                                    Catch

                                    End Try
                                    Try
                                        If .OfficeLocation <> myOffice Then 'Compare the current value with the incoming value, changing if necessary
                                            .OfficeLocation = myOffice
                                            myLog("[Office changed to " & myOffice & "]")
                                            If myCategory <> 0 And myAdditionalField = "Office" Then .Categories = "GAL, " & myOffice
                                            myUpdateFlag = True
                                        End If
                                    Catch

                                    End Try
                                    Try
                                        If .BusinessAddressPostalCode <> myZipString Then 'Compare the current value with the incoming value, changing if necessary
                                            .BusinessAddressPostalCode = myZipString
                                            myLog("[Zip changed to " & myZipString & "]")
                                            myUpdateFlag = True
                                        End If
                                    Catch

                                    End Try
                                    Try
                                        If .AssistantName <> myAssistant Then 'Compare the current value with the incoming value, changing if necessary
                                            .AssistantName = myAssistant
                                            myLog("[Assistant changed to " & myAssistant & "]")
                                            myUpdateFlag = True
                                        End If
                                    Catch

                                    End Try
                                    Try
                                        If .BusinessAddressCountry <> myCountry Then 'Compare the current value with the incoming value, changing if necessary
                                            .BusinessAddressCountry = myCountry
                                            myLog("[Country changed to " & myCountry & "]")
                                            If myCategory <> 0 And myAdditionalField = "Country" Then .Categories = "GAL, " & myCountry
                                            myUpdateFlag = True
                                        End If
                                    Catch

                                    End Try
                                    Try
                                        If .ManagerName <> myManager Then 'Compare the current value with the incoming value, changing if necessary
                                            .ManagerName = myManager
                                            myLog("[Manager changed to " & myManager & "]")
                                            If myCategory <> 0 And myAdditionalField = "Manager" Then .Categories = "GAL, " & myManager
                                            myUpdateFlag = True
                                        End If
                                    Catch

                                    End Try
                                    Try
                                        If Convert.ToString(.Business2TelephoneNumber) <> myBusiness2Phone Then 'Compare the current value with the incoming value, changing if necessary
                                            .Business2TelephoneNumber = myBusiness2Phone
                                            myLog("[Business2 changed to " & myBusiness2Phone & "]")
                                            myUpdateFlag = True
                                        End If
                                    Catch

                                    End Try
                                    Try
                                        If .BusinessFaxNumber <> myFaxNumber Then 'Compare the current value with the incoming value, changing if necessary
                                            .BusinessFaxNumber = myFaxNumber
                                            myLog("[Fax changed to " & myFaxNumber & "]")
                                            myUpdateFlag = True
                                        End If
                                    Catch

                                    End Try
                                    Try
                                        If .AssistantTelephoneNumber <> myAssistantNumber Then 'Compare the current value with the incoming value, changing if necessary
                                            .AssistantTelephoneNumber = myAssistantNumber
                                            myLog("[AssistantPhone changed to " & myAssistantNumber & "]")
                                            myUpdateFlag = True
                                        End If
                                    Catch

                                    End Try
                                    Try
                                        If .HomeTelephoneNumber <> myHomeNumber Then 'Compare the current value with the incoming value, changing if necessary
                                            .HomeTelephoneNumber = myHomeNumber
                                            myLog("[Home changed to " & myHomeNumber & "]")
                                            myUpdateFlag = True
                                        End If
                                    Catch

                                    End Try
                                    Try
                                        If .Home2TelephoneNumber <> myHome2Number Then 'Compare the current value with the incoming value, changing if necessary
                                            .Home2TelephoneNumber = myHome2Number
                                            myLog("[Home2 changed to " & myHome2Number & "]")
                                            myUpdateFlag = True
                                        End If
                                    Catch

                                    End Try
                                    Try
                                        If .PagerNumber <> myPagerNumber Then 'Compare the current value with the incoming value, changing if necessary
                                            .PagerNumber = myPagerNumber
                                            myLog("[Pager changed to " & myPagerNumber & "]")
                                            myUpdateFlag = True
                                        End If
                                    Catch

                                    End Try
                                    Try
                                        ' A body holding only a CRLF counts as equal to empty
                                        ' notes, so such a contact is not rewritten on every run.
                                        If .Body <> myNotesString AndAlso Not (.Body = vbCrLf And myNotesString = "") Then 'Compare the current value with the incoming value, changing if necessary
                                            .Body = myNotesString
                                            myLog("[Notes changed to " & myNotesString & "]")
                                            myUpdateFlag = True
                                        End If
                                    Catch
                                    End Try
                                End If

                                ' Save is called at most once per contact, and only when some
                                ' field changed. myUpdatedCounter rises only after Save returns.
                                If myUpdateFlag = True Then
                                    'Changes made, write back to Outlook
                                    Try
                                        .Save()
                                        myUpdatedCounter = myUpdatedCounter + 1
                                    Catch

                                    End Try
                                End If

                            End With
                        Catch

                        End Try
                    Else
                        'Create the new Contact
                        myLog("[NEW: " & myDisplay & "]")
                        Dim rdoNewContact As Redemption.RDOContactItem
                        ' Items.Add with the "IPM.Contact" class creates the item in the default
                        ' Contacts folder. Nothing is stored until the Save at the end of this
                        ' block.
                        rdoNewContact = rdoFolder.Items.Add("IPM.Contact")
                        With rdoNewContact
                            .FullName = myDisplay
                            .Subject = myDisplay
                            .FileAs = myDisplay
                            .Sensitivity = mySensitivity
                            ' With a category choice, the second category is the contact's value
                            ' for the configured field. It falls back to plain "GAL" when that
                            ' value is empty or the field name is unknown; field "Department" with
                            ' department "Sales" gives "GAL, Sales".
                            If myCategory = 0 Then 'If No category
                                .Categories = "GAL"
                            Else 'Category based on choice
                                Select Case myAdditionalField 'Company  Department  Office  State  Manager  City  Country
                                    Case "Company"
                                        If myCompany <> Nothing And myCompany <> "" Then
                                            .Categories = "GAL, " & myCompany
                                        Else
                                            .Categories = "GAL"
                                        End If
                                    Case "Department"
                                        If myDepartment <> Nothing And myDepartment <> "" Then
                                            .Categories = "GAL, " & myDepartment
                                        Else
                                            .Categories = "GAL"
                                        End If
                                    Case "State"
                                        If myState <> Nothing And myState <> "" Then
                                            .Categories = "GAL, " & myState
                                        Else
                                            .Categories = "GAL"
                                        End If
                                    Case "Office"
                                        If myOffice <> Nothing And myOffice <> "" Then
                                            .Categories = "GAL, " & myOffice
                                        Else
                                            .Categories = "GAL"
                                        End If
                                    Case "Country"
                                        If myCountry <> Nothing And myCountry <> "" Then
                                            .Categories = "GAL, " & myCountry
                                        Else
                                            .Categories = "GAL"
                                        End If
                                    Case "Manager"
                                        If myManager <> Nothing And myManager <> "" Then
                                            .Categories = "GAL, " & myManager
                                        Else
                                            .Categories = "GAL"
                                        End If
                                    Case "City"
                                        If myCity <> Nothing And myCity <> "" Then
                                            .Categories = "GAL, " & myCity
                                        Else
                                            .Categories = "GAL"
                                        End If
                                    Case Else
                                        .Categories = "GAL"

                                End Select
                            End If
                            .LastName = myLastName
                            .FirstName = myFirstName
                            .FullName = myDisplay
                            .FileAs = myDisplay

                            Try
                                ' The trimmed names are used only in the check below, because the
                                ' untrimmed values have already been assigned to the contact.
                                myLastName = myLastName.Trim()
                            Catch

                            End Try

                            Try
                                myFirstName = myFirstName.Trim()
                            Catch

                            End Try

                            ' When both name parts are empty or only spaces, the display name is
                            ' stored as the first name instead.
                            If (myLastName = "" Or myLastName = Nothing) And (myFirstName = "" Or myFirstName = Nothing) Then
                                .FirstName = myDisplay
                            End If
                            .BusinessTelephoneNumber = myBusinessPhone
                            .MobileTelephoneNumber = myMobilePhone
                            ' The display name is followed by the address in parentheses, with no
                            ' space between them. The email test in the update branch relies on
                            ' this display name containing the address.
                            .Email1DisplayName = myDisplay & "(" & myEmail & ")"
                            .Email1Address = myEmail
                            .Email1AddressType = "SMTP"

                            ' The fields the filters name are stored in both modes, because the
                            ' remove pass checks a contact's own fields against the filters.
                            .CompanyName = myCompany
                            ' These fields are set from the list values in basic mode too; in
                            ' basic mode the detail fields below stay unset.
                            .BusinessAddressCity = myCity
                            .Department = myDepartment
                            .BusinessAddressState = myState
                            .OfficeLocation = myOffice
                            .BusinessAddressCountry = myCountry
                            .ManagerName = myManager

                            If myDefaultDetails = 1 Then
                                .BusinessAddressStreet = myAddressString
                                .JobTitle = myTitleString
                                .BusinessAddressPostalCode = myZipString
                                .AssistantName = myAssistant

                                Dim myAddress As String
                                ' The business address joins street, city, state, postal code and
                                ' country with vbCr. Empty parts still leave their separators: a
                                ' street and a city with the rest missing end in three more CRs.
                                myAddress = myAddressString & vbCr & myCity _
                                    & vbCr & myState & vbCr & myZipString & vbCr & myCountry

                                'mGALSync formerly used the wrong OL Address property (HomeAddress instead of BusinessAddress)
                                .BusinessAddress = myAddress

                                .Business2TelephoneNumber = myBusiness2Phone
                                .BusinessFaxNumber = myFaxNumber
                                .AssistantTelephoneNumber = myAssistantNumber
                                .HomeTelephoneNumber = myHomeNumber
                                .Home2TelephoneNumber = myHome2Number
                                .PagerNumber = myPagerNumber
                                .Body = myNotesString

                            End If

                            .Save()
                            myLog("[Saved: " & myDisplay & "]")
                        End With
                        myNewCounter = myNewCounter + 1
                    End If
                End If
            End If

            myCounter = myCounter + 1
            ' The progress total is myGALEntryCounter, which is the filtered count when filters
            ' are set and the total count otherwise.
            mySetLabel(StatusBar, myNewCounter.ToString & " new, " & myUpdatedCounter.ToString & " updated, " & myRemovedCounter.ToString & " removed of " & myCounter.ToString & " out of " & myGALEntryCounter.ToString)
' NextEntry sits after the counter update and before the row read, so a filtered-out entry only
' advances the cursor.
NextEntry:
            myRow = rdoAddresses.GetRow()
        Loop Until myRow Is Nothing
        myLog("[End of New/Update loop]")
        myStatus(myCounter.ToString & " Address List entries checked")

        ' The summary uses myCounter, which counts entries handled, including those without a
        ' display name.
        myStatus(myNewCounter.ToString & " new, " & myUpdatedCounter.ToString & " updated, " & myRemovedCounter.ToString & " removed of " & myCounter.ToString)

        myStatus("Logging off Outlook...")
        Try
            rdoSession.Logoff()
            MAPIUtils.Cleanup()
            myLog("[Outlook logged off]")
        Catch

        End Try

        ' Focus runs through Invoke, like BringToFront, so it executes on the thread that owns
        ' ListBox1.
        Me.Invoke(New MethodInvoker(AddressOf ListBox1.Focus))

        myLog("[Opening Registry key...]")
        ' The sync time is stored only when this point is reached. A key that can't be opened for
        ' writing, or a failed write, is ignored, and the sync is still reported as complete.
        Try
            ' Writing needs the key reopened with write access (True). LastSyncSuccess is stored
            ' as Date.Now.ToString, so its format follows the current culture.
            myRegKey = Registry.LocalMachine.OpenSubKey(stAppKey, True)
            myLog("[Registry key opened...]")
            Dim stLastSync As String
            Dim myDate As Date
            myDate = Date.Now
            stLastSync = myDate.ToString
            myRegKey.SetValue("LastSyncSuccess", stLastSync)
            myLog("[LastSync: " & stLastSync & "]")
            ' lblLastSync changes only when the registry write succeeded, because a throw above
            ' skips this line.
            mySetLabel(lblLastSync, "Last Sync: " & stLastSync)
            myRegKey.Close()
            myLog("[Registry key closed]")
        Catch

        End Try

        ' This point is reached after both passes, whether or not the registry write succeeded. It
        ' is the only path that sets the synchronized tray icon and label.
        myStatus("Outlook Sync complete!")
        myStoppingThread()
        mySetTray("mGALSync16.ico", "Synchronized")
        mySetLabel(lblSynced, "Synchronized")
        myLogClose()

    End Sub
#End Region

End Class
End Namespace
