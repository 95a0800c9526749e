' Runs one full address-list-to-device synchronization: it connects over RAPI, makes sure the
' device program exists and matches the desktop build, reads settings from the registry, and opens
' the chosen Outlook address list through Redemption. It then optionally counts the entries that
' pass the filters and compares each entry with the previous snapshot fetched back from the
' device, writing only new or changed records to a DAT file and the names to remove to a delete
' file. Those files are copied to the device, the device program is started, and the sync time is
' stored. Each Exit Sub, and the normal end, first calls myStoppingThread, sets the tray icon and
' lblSynced, and calls myLogClose, so the log opened at the start is always closed on those paths.
Imports Outlook = Microsoft.Office.Interop.Outlook
Imports System.IO
Imports Microsoft.Win32
Imports Redemption

Namespace mGALSyncDesktop
Partial Public Class mGALSync

    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs the whole device sync from top to bottom as one long method. Each stage can abort, and
    ''' an abort sets the "Not Synchronized" state. The order of stages matters: the filter list and
    ''' the chosen address list index are set up early and used again by both the counting pass and
    ''' the export pass, and the snapshot file fetched from the device decides whether a reset is
    ''' sent and how the new and delete files are filled.
    ''' </summary>
    Private Sub mySyncDevice()

        ' intX is reused in turn as the filter index, the counting-pass row number and the reset
        ' wait counter, so each use sets it again before it starts.
        Dim intX As Integer
        ' Holds the raw filter strings from the registry, in "field<TAB>operator<TAB>value" form,
        ' in the order Filter0, Filter1 and so on.
        Dim colFilters As New Collection
        Dim response As DialogResult
        Dim cmdButtons As MessageBoxButtons
        Dim stCaption, stPrompt As String
        ' An empty status call is made only when the status list already holds entries from an
        ' earlier run.
        If ListBox1.Items.Count > 0 Then
            myStatus("")
        End If


        ' Opened before any status or log call below. Every abort path calls myLogClose, so it
        ' must stay paired with this call.
        myLogOpen()

        myStatus("Starting Device Sync...")

        ' Repeats until a connection exists and the device reports itself present, or until the
        ' user cancels the retry prompt.
        Do
            'Create a new RAPI instance if required
            If m_rapi.Connected = False Then
                myStatus("Connecting to device...")
                Try
                    ' A connection failure ends the sync at once, with no prompt, because nothing
                    ' below can run without RAPI.
                    m_rapi.Connect()
                    myLog("[RAPI connected]")
                Catch
                    myStatus("Failed to connect")
                    myStatus("Device Sync aborted")
                    ' This abort sequence recurs throughout the method: stop the worker state,
                    ' grey the tray icon, reset the label, then close the log last so the earlier
                    ' calls can still log.
                    myStoppingThread()
                    mySetTray("mGALSync16grey.ico", "Not Synchronized")
                    mySetLabel(lblSynced, "Not Synchronized")
                    myLogClose()
                    Exit Sub
                End Try
            End If

            'Make sure the device is connected before starting the sync
            If m_rapi.DevicePresent = True Then Exit Do
            ' Reached only when RAPI is connected but no device is present. Retry goes round the
            ' loop again, which reconnects first if the link has dropped.
            stCaption = "Warning: Device Not Connected"
            stPrompt = "Device must be connected to perform a Device Sync reset." & vbCr & vbCr & "Connect your device and try again?"
            cmdButtons = MessageBoxButtons.RetryCancel
            ' BringToFront is sent through Invoke so that it runs on the thread that owns the
            ' form, which lets this method be called from another thread.
            Me.Invoke(New MethodInvoker(AddressOf BringToFront))
            response = myMessageBox(stPrompt, stCaption, cmdButtons, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            ' Any answer other than Retry, including closing the box, counts as cancel.
            If Not response = DialogResult.Retry Then
                myStatus("Device Sync reset aborted")
                ' On this path the RAPI link is closed before the stop sequence, because a
                ' connection was made above.
                m_rapi.Disconnect()
                myStoppingThread()
                mySetTray("mGALSync16grey.ico", "Not Synchronized")
                mySetLabel(lblSynced, "Not Synchronized")
                myLogClose()
                Exit Sub
            End If
        Loop

        'Make sure the device software is installed before starting the sync
        Do Until m_rapi.DeviceFileExists("\mGALSync\mGALSync.exe") = True
            ' Asks about installing for as long as the device program file is missing. After an
            ' install and a Retry, the loop condition checks the device again.
            stCaption = "Confirm device software installation"
            stPrompt = "mGALSync device software was not found on your mobile device." & vbCr & vbCr & "Install device software?"
            cmdButtons = MessageBoxButtons.YesNo
            Me.Invoke(New MethodInvoker(AddressOf BringToFront))
            response = myMessageBox(stPrompt, stCaption, cmdButtons, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
            If response = DialogResult.Yes Then
                ' The install menu handler is called directly with no sender or event arguments,
                ' so it runs the same install that the menu item does.
                mnuToolsInstallDevice_Click(Nothing, Nothing)
                stCaption = "Confirm successful device software installation"
                stPrompt = "Check your device and try again?"
                cmdButtons = MessageBoxButtons.RetryCancel
                Me.Invoke(New MethodInvoker(AddressOf BringToFront))
                response = myMessageBox(stPrompt, stCaption, cmdButtons, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                If Not response = DialogResult.Retry Then
                    myStatus("Device Sync reset aborted")
                    m_rapi.Disconnect()
                    myStoppingThread()
                    mySetTray("mGALSync16grey.ico", "Not Synchronized")
                    mySetLabel(lblSynced, "Not Synchronized")
                    myLogClose()
                    Exit Sub
                End If
            Else
                myStatus("Device Sync reset aborted")
                m_rapi.Disconnect()
                myStoppingThread()
                mySetTray("mGALSync16grey.ico", "Not Synchronized")
                mySetLabel(lblSynced, "Not Synchronized")
                myLogClose()
                Exit Sub
            End If
        Loop

        'Confirm that program is up to date
        Dim stDeviceEXEPath As String = Application.StartupPath & "\mGALSyncDevice.exe"
        ' Any stale local copy from an earlier run is removed first, so a failed fetch below
        ' cannot leave an old file to be compared by mistake.
        If File.Exists(stDeviceEXEPath) = True Then
            Try
                File.Delete(stDeviceEXEPath)
                myLog("[Delete device EXE if copied previously from device]")
            Catch
            End Try
        End If
        Try
            ' Failure is ignored here. If no copy arrives, the version read below throws and the
            ' check is passed over.
            m_rapi.CopyFileFromDevice(stDeviceEXEPath, "\mGALSync\mGALSync.exe")
            myLog("[Device EXE copied from device]")
        Catch
        End Try
        ' Loops only after an upgrade. Continue Do re-reads the freshly fetched device program,
        ' and every other way through ends at Exit Do.
        Do
            Try
                ' FileVersion strings of the fetched device program and of the desktop program are
                ' compared as plain text.
                Dim stDeviceEXEVersion As String = FileVersionInfo.GetVersionInfo(Application.StartupPath & "\mGALSyncDevice.exe").FileVersion
                myLog("[Device EXE version checked]")
                Dim stDesktopEXEVersion As String = FileVersionInfo.GetVersionInfo(Application.StartupPath & "\mGALSync.exe").FileVersion
                myLog("[Desktop EXE version checked]")
                ' Any difference counts as out of date, whether the device copy is older or newer,
                ' because only inequality is tested.
                If Not stDeviceEXEVersion = stDesktopEXEVersion Then
                    stCaption = "Confirm device software upgrade"
                    stPrompt = "An older version of mGALSync device software was found on your mobile device." & vbCr & vbCr & "Upgrade device software?"
                    cmdButtons = MessageBoxButtons.YesNo
                    Me.Invoke(New MethodInvoker(AddressOf BringToFront))
                    response = myMessageBox(stPrompt, stCaption, cmdButtons, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                    If response = DialogResult.Yes Then
                        mnuToolsInstallDevice_Click(Nothing, Nothing)
                        stCaption = "Confirm successful device software installation"
                        stPrompt = "Check your device and try again?"
                        cmdButtons = MessageBoxButtons.RetryCancel
                        Me.Invoke(New MethodInvoker(AddressOf BringToFront))
                        response = myMessageBox(stPrompt, stCaption, cmdButtons, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
                        If Not response = DialogResult.Retry Then
                            myStatus("Device Sync reset aborted")
                            m_rapi.Disconnect()
                            myStoppingThread()
                            mySetTray("mGALSync16grey.ico", "Not Synchronized")
                            mySetLabel(lblSynced, "Not Synchronized")
                            myLogClose()
                            Exit Sub
                        End If
                        ' The installed program is fetched again, so the check reads the new copy.
                        m_rapi.CopyFileFromDevice(stDeviceEXEPath, "\mGALSync\mGALSync.exe", True)
                        ' Goes back to compare the versions again. If they still differ, the user
                        ' is asked again.
                        Continue Do
                    Else
                        myStatus("Device Sync reset aborted")
                        m_rapi.Disconnect()
                        myStoppingThread()
                        mySetTray("mGALSync16grey.ico", "Not Synchronized")
                        mySetLabel(lblSynced, "Not Synchronized")
                        myLogClose()
                        Exit Sub
                    End If
                End If
            Catch
            End Try
            ' Reached when the versions match, or when any exception in the block was swallowed,
            ' so the sync goes on in both cases.
            Exit Do
        Loop
        ' The fetched copy is only needed for the version comparison and is removed again here.
        If File.Exists(stDeviceEXEPath) = True Then
            Try
                File.Delete(stDeviceEXEPath)
                myLog("[Delete device EXE copied from device]")
            Catch
            End Try
        End If

        'Logon to Outlook and set objects
        myStatus("Logging on to Outlook...")
        Dim objOutlook As Outlook.Application
        Dim objNameSpace As Outlook.NameSpace
        Dim objSession As Object
        Dim objAddressLists As Redemption.AddressLists
        Dim objAddressList As Redemption.AddressList
        Dim objAddressEntries As Redemption.AddressEntries
        Dim objUtils As Redemption.MAPIUtils
        Try
            ' A new Outlook Application object is created through COM interop, and the MAPI
            ' namespace below is taken from it.
            objOutlook = New Outlook.Application
            myLog("[Outlook Application object set]")
            objNameSpace = objOutlook.GetNamespace("MAPI")
            myLog("[MAPI NameSpace object set]")
            ' Logon is called with no arguments, so no profile name or password is passed.
            objNameSpace.Logon()
            myLog("[MAPI NameSpace logged-on]")
            ' The session is kept late-bound as Object and is used only for Logoff on the later
            ' exit paths.
            objSession = objNameSpace.Session
            myLog("[MAPI Session object set]")
        Catch
            myStatus("Outlook logon failed")
            Me.Invoke(New MethodInvoker(AddressOf BringToFront))
            ' Inside this Catch, the VB Err object holds the description and number of the
            ' exception that ended the logon.
            myMessageBox("Error: " & Err.Description & " No: " & Err.Number.ToString)
            myStatus("Device Sync aborted")
            myStoppingThread()
            mySetTray("mGALSync16grey.ico", "Not Synchronized")
            mySetLabel(lblSynced, "Not Synchronized")
            myLogClose()
            Exit Sub
        End Try
        myLog("[Logged on to Outlook]")

        'Read settings from the registry
        myLog("[Opening Registry key...]")
        Dim regkey As Microsoft.Win32.RegistryKey
        ' The settings key is opened read-only under HKEY_LOCAL_MACHINE. Each value below is read
        ' in its own Try, so one bad value does not stop the others.
        regkey = Registry.LocalMachine.OpenSubKey(stAppKey, False)
        myLog("[Registry key opened...]")

        'DefaultInformationIsFull
        Dim intFullDetails As Integer
        Try
            ' 1 selects Full Details. A missing value gives Nothing, and CInt(Nothing) is 0, so
            ' the default is No Details.
            intFullDetails = CInt(regkey.GetValue("DefaultInformationIsFull"))
            myLog("[DefaultInformationIsFull: " & intFullDetails.ToString & "]")
        Catch
            intFullDetails = 0
        End Try

        'WarnWhenGALSizeExceeds
        Dim intSizeWarning As Integer
        Try
            ' This is the entry count above which the user is asked before going on. If the value
            ' is absent it becomes 0, so any non-empty list triggers the prompt.
            intSizeWarning = CInt(regkey.GetValue("WarnWhenGALSizeExceeds"))
            myLog("[WarnWhenGALSizeExceeds: " & intSizeWarning.ToString & "]")
        Catch
            intSizeWarning = 0
        End Try

        'Filters
        Dim intFilters As Integer
        Try
            ' The number of stored filters. A missing value gives 0, which turns off both
            ' filtering passes below.
            intFilters = CInt(regkey.GetValue("Filters"))
            myLog("[Filters: " & intFilters.ToString & "]")
        Catch
            intFilters = 0
        End Try
        Dim stFilter As String
        If intFilters > 0 Then
            For intX = 1 To intFilters
                ' Names are zero-based while intX is one-based. For example, Filters = 2 reads
                ' "Filter0" and then "Filter1".
                stFilter = CStr(regkey.GetValue("Filter" & (intX - 1).ToString))
                colFilters.Add(stFilter)
                myLog("[Filter: " & stFilter & "]")
            Next
        End If


        'AddressList
        Dim stAddressList As String
        Try
            ' The name of the chosen address list. An empty value means a default list is picked
            ' by name in the scan below.
            stAddressList = CStr(regkey.GetValue("AddressList"))
            myLog("[AddressList: " & stAddressList & "]")
        Catch
            stAddressList = ""
        End Try

        'AdditionalCategory
        Dim intAdditionalCategory As Integer
        Try
            intAdditionalCategory = CInt(regkey.GetValue("AdditionalCategory"))
            myLog("[AdditionalCategory: " & intAdditionalCategory.ToString & "]")
        Catch
        End Try

        'AdditionalCategoryField
        Dim stAdditionalCategoryField As String
        Try
            stAdditionalCategoryField = CStr(regkey.GetValue("AdditionalCategoryField"))
            myLog("[AdditionalCategoryField: " & stAdditionalCategoryField & "]")
        Catch
        End Try

        ' The key is closed once all settings have been read into locals. Nothing below reads the
        ' registry again until the writable open at the end.
        regkey.Close()
        myLog("[Registry key closed]")


        'Count the number of available Address Lists
        myStatus("Counting Address Lists...")
        Dim intAddressListsCount As Integer = 0
        Dim intAddressLists As Integer
        Dim intDefaultAddressList As Integer
        Try
            ' AddressLists is created late-bound through COM. Its Item indexes are 1-based here,
            ' matching the For loop below.
            objAddressLists = CreateObject("Redemption.AddressLists")
            myLog("[Address Lists object created (and set)]")
            If objAddressLists.Count > 0 Then
                For intAddressLists = 1 To objAddressLists.Count
                    objAddressList = objAddressLists.Item(intAddressLists)
                    ' Only lists with a non-empty name are counted for the "Found n Address Lists"
                    ' message. The matching below looks at every list.
                    If Not objAddressList.Name = "" And Not objAddressList.Name = Nothing Then
                        intAddressListsCount = intAddressListsCount + 1
                        myStatus("Address List " & intAddressLists.ToString & ": '" & objAddressList.Name & "'")
                        mySetLabel(StatusBar, "Counting Address Lists...")
                    End If
                    ' When no list is configured, the first list named "Global Address List" or
                    ' "Recipients" becomes the default, and its name is stored in stAddressList.
                    ' From then on, later lists take the Else branch and are matched against that
                    ' name.
                    If stAddressList = "" Or stAddressList = Nothing Then 'If the user has deleted or hasn't previously set AddressList value
                        If objAddressList.Name = "Global Address List" Or objAddressList.Name = "Recipients" Then
                            intDefaultAddressList = intAddressLists
                            stAddressList = objAddressList.Name
                            myLog("[Looking for null Address List, so matched at position '" & intAddressLists.ToString & "']")
                        End If
                        'Look for the AddressList name
                    Else
                        ' With several lists of the same name, the last match wins, because the
                        ' index is overwritten on each match.
                        If objAddressList.Name = stAddressList Then
                            intDefaultAddressList = intAddressLists
                            myLog("[Address List matched at position '" & intAddressLists.ToString & "']")
                        End If
                    End If
                Next intAddressLists
                ' Only the loop variable is cleared. objAddressLists stays in use for the opens
                ' below.
                objAddressList = Nothing
                myLog("[Safe Address List object cleared]")
                ' A device removed while the lists were being scanned ends the sync here, before
                ' Outlook work goes further.
                If m_rapi.DevicePresent = False Then
                    myStatus("Device Sync aborted")
                    myStoppingThread()
                    mySetTray("mGALSync16grey.ico", "Not Synchronized")
                    mySetLabel(lblSynced, "Not Synchronized")
                    myLogClose()
                    Exit Sub
                End If
            End If
            myStatus("Found " & Convert.ToString(intAddressListsCount) & " Address Lists")
        Catch
            ' Any failure while creating or scanning the lists ends the sync. A logoff is tried,
            ' and any error in that logoff is ignored.
            myStatus("Failed to find Address Lists")
            myStatus("Logging off Outlook...")
            Try
                objSession.Logoff()
                objUtils.Cleanup()
                myLog("[Outlook logged off]")
            Catch
            End Try
            myStatus("Device Sync aborted")
            myStoppingThread()
            mySetTray("mGALSync16grey.ico", "Not Synchronized")
            mySetLabel(lblSynced, "Not Synchronized")
            myLogClose()
            Exit Sub
        End Try

        'Check to see if the Address List is available (if not, the Address List may only exist in Cached Outlook mode)
        If intFullDetails = 1 Then
            ' The status line shows the detail mode together with the list name that was
            ' configured or found.
            myStatus("Opening '" & stAddressList & "' (Full Details)...")
        Else
            myStatus("Opening '" & stAddressList & "' (No Details)...")
        End If
        Try
            ' The list is opened again by the index found above. If no list matched,
            ' intDefaultAddressList is still 0.
            objAddressList = objAddressLists.Item(intDefaultAddressList)
            myLog("[Address List object set]")
        Catch
            myStatus("Failed to open Address List...")
            stCaption = "Warning: Address List not available"
            stPrompt = "The Address List '" & stAddressList & "' is currently not available." & vbCrLf & vbCrLf & "Perhaps this Address List can only accessed when Outlook is working online? Try connecting Outlook or select a different Address List."
            cmdButtons = MessageBoxButtons.OK
            Me.Invoke(New MethodInvoker(AddressOf BringToFront))
            response = myMessageBox(stPrompt, stCaption, cmdButtons, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            myStatus("Logging off Outlook...")
            Try
                objSession.Logoff()
                objUtils.Cleanup()
                myLog("[Outlook logged off]")
            Catch
            End Try
            myStatus("Device Sync aborted")
            myStoppingThread()
            mySetTray("mGALSync16grey.ico", "Not Synchronized")
            mySetLabel(lblSynced, "Not Synchronized")
            myLogClose()
            Exit Sub
        End Try
        ' The name is checked as well, so a wrong or default index cannot make the sync export a
        ' different list than the one named.
        If objAddressList.Name = stAddressList Then
            myStatus("'" & objAddressList.Name & "' opened")
        Else
            myStatus("Failed to open Address List...")
            stCaption = "Warning: Address List not available"
            stPrompt = "The Address List '" & stAddressList & "' is currently not available." & vbCrLf & vbCrLf & "Perhaps this Address List can only accessed when Outlook is working online? Try connecting Outlook or select a different Address List."
            cmdButtons = MessageBoxButtons.OK
            Me.Invoke(New MethodInvoker(AddressOf BringToFront))
            response = myMessageBox(stPrompt, stCaption, cmdButtons, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            myStatus("Logging off Outlook...")
            Try
                objSession.Logoff()
                objUtils.Cleanup()
                myLog("[Outlook logged off]")
            Catch
            End Try
            myStatus("Device Sync aborted")
            myStoppingThread()
            mySetTray("mGALSync16grey.ico", "Not Synchronized")
            mySetLabel(lblSynced, "Not Synchronized")
            myLogClose()
            Exit Sub
        End If

        'Count the number of entries in the Address List
        Dim intAddressListEntries As Integer = 0
        myStatus("Counting Address List entries...")
        Try
            ' Without filters, this Count is the figure used for the size warning. A failure here
            ' leaves 0, which never goes above the warning threshold.
            objAddressEntries = objAddressList.AddressEntries
            myLog("[Address List entry objects set]")
            intAddressListEntries = objAddressEntries.Count
            myStatus("Found " & objAddressEntries.Count.ToString & " total Address List entries")
        Catch
            intAddressListEntries = 0
            myStatus("Warning: Failed to count Address List entries")
        End Try

        Dim hasFilter As Boolean
        Dim negatedFilter As Short
        Dim stField, stOperator, stValue, stCurrentFilter, stContact As String
        ' With only "doesn't contain" filters, an entry that none of them finds counts.
        Dim onlyNegatedFilters As Boolean = True
        For Each stCurrentFilter In colFilters
            ' A filter string has its operator between two tabs, so this finds whether it is a
            ' "doesn't contain" filter. Any other operator clears the flag.
            If InStr(stCurrentFilter, vbTab & "doesn't contain" & vbTab) = 0 Then onlyNegatedFilters = False
        Next

        'If there are filters, count each item it is added
        If intFilters > 0 Then
            ' Eight slots, 0 to 7. Each row from this table comes back as values in this same
            ' column order, so row(n) matches colFilterFields(n).
            Dim colFilterFields(7)
            myLog("[Filtering: Address List MAPITable columns DIM'ed]")
            Dim row As Object
            myLog("[Filtering: Address List MAPITable row DIM'ed]")
            Dim table As Redemption.MAPITable
            myLog("[Filtering: Address List MAPITable table DIM'ed]")
            myLog("[Filtering: Address List MAPITable filter DIM'ed]")
            myLog("[Filtering: Address List MAPITable restriction DIM'ed]")
            ' This first table is only used to count filtered entries before any export starts.
            ' The export builds its own table further down.
            table = CreateObject("Redemption.MAPITable")
            myLog("[Filtering: Address List MAPITable created]")
            table.Item = objAddressLists.Item(intDefaultAddressList).AddressEntries
            myLog("[Filtering: Address List MAPITable set]")

            colFilterFields(0) = PR_DISPLAY_NAME
            colFilterFields(1) = PR_COMPANY_NAME
            colFilterFields(2) = PR_DEPARTMENT_NAME
            colFilterFields(3) = PR_STATE_OR_PROVINCE
            colFilterFields(4) = PR_OFFICE_LOCATION
            colFilterFields(5) = PR_BUSINESS_ADDRESS_COUNTRY
            colFilterFields(6) = PR_MANAGER_NAME
            colFilterFields(7) = PR_LOCALITY
            ' Setting Columns limits each row to these eight properties, which keeps the counting
            ' pass light.
            table.Columns = colFilterFields
            myLog("[Filtering: Address List Columns set]")
            myStatus("Counting filtered Address List entries...")
            intX = 0
            intAddressListEntries = 0
            ' The cursor is placed on the first row before GetRow. The loop below ends when GetRow
            ' returns Nothing after the last row.
            table.GoToFirst()
            myLog("[Filtering: Cursor at first row in Address List MAPITable]")
            row = table.GetRow()
            myLog("[Filtering: First row read in Address List MAPITable]")
            Do
                hasFilter = False
                negatedFilter = 0
                ' intX counts every row seen, whether or not it passes, for the "of n" part of the
                ' progress label.
                intX = intX + 1
                ' If the device is removed, the loop ends early and the check after the loop
                ' aborts the sync.
                If m_rapi.DevicePresent = False Then Exit Do
                stCurrentFilter = Nothing
                stField = Nothing
                stOperator = Nothing
                stValue = Nothing
                stContact = Nothing
                For Each stCurrentFilter In colFilters
                    ' Splits at the tabs. For "Department<TAB>contains<TAB>Sales": the first tab
                    ' is at 11, giving field "Department"; the rest from position 12 is
                    ' "contains<TAB>Sales"; its tab is at 9, giving operator "contains"; and the
                    ' value starts at 10, giving "Sales".
                    stField = Mid(stCurrentFilter, 1, InStr(stCurrentFilter, vbTab) - 1)
                    stCurrentFilter = Mid(stCurrentFilter, Len(stField) + 2)
                    stOperator = Mid(stCurrentFilter, 1, InStr(stCurrentFilter, vbTab) - 1)
                    stValue = Mid(stCurrentFilter, Len(stOperator) + 2)
                    ' A field name not listed here leaves stContact as it was, and the operator is
                    ' then tested against that value.
                    Select Case stField
                        Case "Name"
                            Try
                                ' A column that comes back as an Int32 instead of text is treated
                                ' as having no value. A Nothing value makes GetType throw, and the
                                ' Catch then clears stContact.
                                If row(0).GetType IsNot Type.GetType("System.Int32") Then
                                    stContact = row(0) 'Name
                                End If
                            Catch
                                stContact = Nothing
                            End Try
                        Case "Company"
                            Try
                                If row(1).GetType IsNot Type.GetType("System.Int32") Then
                                    stContact = row(1) 'Company
                                End If
                            Catch
                                stContact = Nothing
                            End Try
                        Case "Department"
                            Try
                                If row(2).GetType IsNot Type.GetType("System.Int32") Then
                                    stContact = row(2) 'Department
                                End If
                            Catch
                                stContact = Nothing
                            End Try
                        Case "State"
                            Try
                                If row(3).GetType IsNot Type.GetType("System.Int32") Then
                                    stContact = row(3) 'State
                                End If
                            Catch
                                stContact = Nothing
                            End Try
                        Case "Office"
                            Try
                                If row(4).GetType IsNot Type.GetType("System.Int32") Then
                                    stContact = row(4) 'Office
                                End If
                            Catch
                                stContact = Nothing
                            End Try
                        Case "Country"
                            Try
                                If row(5).GetType IsNot Type.GetType("System.Int32") Then
                                    stContact = row(5) 'Country
                                End If
                            Catch
                                stContact = Nothing
                            End Try
                        Case "Manager"
                            Try
                                If row(6).GetType IsNot Type.GetType("System.Int32") Then
                                    stContact = row(6) 'Manager
                                End If
                            Catch
                                stContact = Nothing
                            End Try
                        Case "City"
                            Try
                                If row(7).GetType IsNot Type.GetType("System.Int32") Then
                                    stContact = row(7) 'City
                                End If
                            Catch
                                stContact = Nothing
                            End Try
                    End Select
                    Select Case stOperator
                        Case "contains"
                            ' InStr returns 0 when stContact is Nothing, so a missing value never
                            ' satisfies "contains".
                            If InStr(stContact, stValue) > 0 Then
                                hasFilter = True
                            End If
                        Case "is (exactly)"
                            ' VB string equality treats Nothing and "" as equal. That is why "is
                            ' empty" and "is not empty" test both.
                            If stContact = stValue Then
                                hasFilter = True
                            End If
                        Case "doesn't contain"
                            ' Once a "doesn't contain" filter has hit (-1), later ones are not
                            ' checked, so a single hit excludes the entry.
                            If negatedFilter <> -1 Then
                                If InStr(stContact, stValue) > 0 Then
                                    negatedFilter = -1
                                Else
                                    negatedFilter = 1
                                End If
                            End If
                        Case "is empty"
                            If stContact = "" Or stContact = Nothing Then
                                hasFilter = True
                            End If
                        Case "is not empty"
                            If Not stContact = "" And Not stContact = Nothing Then
                                hasFilter = True
                            End If
                    End Select
                Next
                ' An entry counts only if at least one positive filter matched (or there are none)
                ' and no "doesn't contain" filter found its value. negatedFilter is 0 when no
                ' "doesn't contain" filter ran, 1 when every one so far passed, and -1 (which
                ' sticks) after any hit.
                If (hasFilter = True Or onlyNegatedFilters) And negatedFilter <> -1 Then
                    intAddressListEntries = intAddressListEntries + 1
                End If
                ' Updated on every row so the count can be watched during long lists.
                mySetLabel(StatusBar, "Found " & intAddressListEntries.ToString & " filtered Address List entries of " & intX.ToString)
                ' Moves to the next row. When it returns Nothing, the Loop Until condition ends
                ' the pass.
                row = table.GetRow()
            Loop Until row Is Nothing
            myLog("[Filtering: Finished looping through Address List MAPITable]")
            ' Tells a device removal, which ended the loop early, apart from the normal end of the
            ' rows.
            If m_rapi.DevicePresent = False Then
                myStatus("Device Sync aborted")
                myStoppingThread()
                mySetTray("mGALSync16grey.ico", "Not Synchronized")
                mySetLabel(lblSynced, "Not Synchronized")
                myLogClose()
                Exit Sub
            End If
            ' When no entry passes the filters, nothing could be exported, so the sync stops
            ' before any files are written.
            If intAddressListEntries > 0 Then
                myStatus(intAddressListEntries.ToString & " filtered Address List entries found")
            Else
                myStatus("No filtered Address List entries found")
                myStatus("Logging off Outlook...")
                Try
                    objSession.Logoff()
                    objUtils.Cleanup()
                    myLog("[Outlook logged off]")
                Catch
                End Try
                myStatus("Device Sync aborted")
                myStoppingThread()
                mySetTray("mGALSync16grey.ico", "Not Synchronized")
                mySetLabel(lblSynced, "Not Synchronized")
                myLogClose()
                Exit Sub
            End If
        End If

        'If the Address List has more entries than the preset warning value, show a warning and give the user the opportunity to escape
        If intAddressListEntries > intSizeWarning Then
            ' Compares the filtered count, or the unfiltered count when there are no filters, with
            ' the warning setting. For example, 1200 entries with a setting of 1000 prompts.
            stCaption = "Warning: Large Address List"
            stPrompt = "This Address List contains " & intAddressListEntries.ToString & " entries and may take several minutes to process. Proceed?"
            cmdButtons = MessageBoxButtons.YesNo
            Me.Invoke(New MethodInvoker(AddressOf BringToFront))
            response = myMessageBox(stPrompt, stCaption, cmdButtons, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            ' Only No cancels. Yes goes on to the export.
            If response = DialogResult.No Then
                myStatus("Logging off Outlook...")
                Try
                    objSession.Logoff()
                    objUtils.Cleanup()
                    myLog("[Outlook logged off]")
                Catch
                End Try
                myStatus("Device Sync aborted")
                myStoppingThread()
                mySetTray("mGALSync16grey.ico", "Not Synchronized")
                mySetLabel(lblSynced, "Not Synchronized")
                myLogClose()
                Exit Sub
            End If
        End If

        'Create file paths
        Dim stNewDATPath As String
        Dim stBAKPath As String
        ' Full Details and No Details use different file names, so the device keeps a separate
        ' snapshot for each mode.
        If intFullDetails = 1 Then
            stNewDATPath = Application.StartupPath & "\mGALFullDetails.dat"
            myLog("[DAT Path: " & stNewDATPath & "]")

            stBAKPath = Application.StartupPath & "\mGALFullDetails.bak"
            myLog("[BAK Path: " & stBAKPath & "]")
        Else
            stNewDATPath = Application.StartupPath & "\mGALNoDetails.dat"
            myLog("[DAT Path: " & stNewDATPath & "]")

            stBAKPath = Application.StartupPath & "\mGALNoDetails.bak"
            myLog("[BAK Path: " & stBAKPath & "]")
        End If

        ' Collects the display names the device must remove: entries that are gone and entries
        ' that changed.
        Dim stDeletePath As String = Application.StartupPath & "\mGALDelete.dat"
        myLog("[DEL Path: " & stDeletePath & "]")

        'Confirm ActiveSync is connected
        If m_rapi.Connected = True Then
            ' The device's copy of the last snapshot is brought back to compare against. Its
            ' absence is what triggers the reset below.
            myStatus("Checking device for last sync...")
            If intFullDetails = 1 Then
                Try
                    ' The True argument lets the fetched snapshot replace any local file of the
                    ' same name. A failed fetch is ignored and leaves no new local BAK.
                    m_rapi.CopyFileFromDevice(stBAKPath, "\mGALFullDetails.bak", True)
                    myStatus("Last sync file copied from device")
                Catch
                End Try
            Else
                Try
                    m_rapi.CopyFileFromDevice(stBAKPath, "\mGALNoDetails.bak", True)
                    myStatus("Last sync file copied from device")
                Catch
                End Try
            End If
        Else
            ' The connection is checked again, because it can drop during the long Outlook stages.
            myStatus("Error... ActiveSync not connected")
            myStatus("Device Sync aborted")
            myStoppingThread()
            mySetTray("mGALSync16grey.ico", "Not Synchronized")
            mySetLabel(lblSynced, "Not Synchronized")
            myLogClose()
            Exit Sub
        End If

        'If RES exists, a reset of the device has been requested
        If Not File.Exists(stBAKPath) Then
            ' With no snapshot, the device is treated as unsynced. An empty reset file is sent so
            ' the device clears its data before the full list arrives.
            Dim stRESPath As String = Application.StartupPath & "\mGALReset.dat"
            myLog("[RES Path: " & stRESPath & "]")

            Dim swReset As StreamWriter
            ' Opening and then closing a StreamWriter creates an empty file. Only whether the file
            ' exists matters to the device.
            swReset = New StreamWriter(stRESPath)
            myLog("[StreamWriter object created (and set)]")
            swReset.Close()
            myLog("[StreamWriter closed]")

            'If RES exists, a reset of the device has been requested
            If m_rapi.Connected = True Then
                Try
                    ' The device program is only started once the reset file is in place on the
                    ' device.
                    m_rapi.CopyFileToDevice(stRESPath, "\mGALReset.dat", True)
                    myLog("[RES file copied to device]")
                    ' The device application is started here with only the reset file in place. A
                    ' reset drops any data file already there, so this waits (at most a minute)
                    ' until the device has deleted the reset file. It is started again after the
                    ' data files are copied.
                    m_rapi.CreateProcess("\mGALSync\mGALSync.exe", "")
                    myLog("[Device EXE started]")
                    intX = 0
                    ' The loop polls once a second, at most 60 times. It stops early once the
                    ' device has removed the reset file.
                    Do While m_rapi.DeviceFileExists("\mGALReset.dat") And intX < 60
                        System.Threading.Thread.Sleep(1000)
                        intX = intX + 1
                    Loop
                Catch
                    myStatus("Error... cannot find mGALSync on device")
                End Try
            Else
                myStatus("Error... ActiveSync not connected")
            End If
            'Cleanup
            Try
                ' The local reset file is always removed, whether the device handshake worked or
                ' not.
                File.Delete(Application.StartupPath & "\mGALReset.dat")
                myLog("[DAT file deleted]")
            Catch
            End Try
        End If


        Dim swNew As StreamWriter
        ' Opening with a path creates or overwrites the file, so output from an earlier run is
        ' never appended to.
        swNew = New StreamWriter(stNewDATPath)
        myLog("[New StreamWriter object created (and set)]")
        Dim swDel As StreamWriter
        ' The delete file is also started empty on every run.
        swDel = New StreamWriter(stDeletePath)
        myLog("[Delete StreamWriter object created (and set)]")
        ' srBAK is only opened when a snapshot exists, and every later use is guarded by the same
        ' File.Exists test.
        Dim srBAK As StreamReader
        myLog("[StreamReader object cerated]")
        myLog("")

        'Create the new information strings by reading the BAK data or created empty strings
        myStatus("Check for new/updated Contacts...")
        ' intRecord counts exported entries, and lNew, lUpdate and intDelete count new lines,
        ' changed lines and removed names for the summary and the no-change check.
        Dim intRecord As Integer = 0
        Dim lDone As Integer = 1
        Dim lNew As Integer = 0
        Dim lUpdate As Integer = 0
        Dim intDelete As Integer
        Dim stLast, stFirst, stDisplay, stCompany, stDepartment, stState, stOffice, stCountry, stManager, stCity As String
        Dim stAddressFull, stTitle, stAssistant, stBusiness2, stAssistantPhone, stHome, stHome2, stFax, stMobile As String
        Dim stZip, stBusiness, stPager, stNotes, stEmailAdd As String
        Dim stBAKLine, stBAKName, stNewString As String
        Dim stTemp As String
        ' One BAK line is read ahead. The merge below compares the current table entry with this
        ' look-ahead line, and then advances it.
        If File.Exists(stBAKPath) = True Then
            srBAK = New StreamReader(stBAKPath)
            myLog("[StreamReader object set]")

            stBAKLine = srBAK.ReadLine()
            myLog("[First line read]")

        End If

        ' The 24 columns, indexed 0 to 23, that the export reads. Indexes 6 to 12 hold the fields
        ' the filters test, and indexes 13 to 23 are read only in Full Details mode.
        Dim col(23)
        myLog("[Address MAPITable columns DIM'ed]")
        Dim rowAddress As Object
        myLog("[Address MAPITable row DIM'ed]")
        Dim tableAddress As Redemption.MAPITable
        myLog("[Address MAPITable table DIM'ed]")
        myLog("[Address MAPITable filter DIM'ed]")
        myLog("[Address MAPITable restriction DIM'ed]")
        tableAddress = CreateObject("Redemption.MAPITable")
        myLog("[Address MAPITable table created]")
        ' The export table is built on the same address list index that the counting pass and the
        ' name check used.
        tableAddress.Item = objAddressLists.Item(intDefaultAddressList).AddressEntries
        myLog("[Address MAPITable items set]")

        col(0) = PR_DISPLAY_NAME
        col(1) = PR_GIVEN_NAME
        col(2) = PR_SURNAME
        col(3) = PR_BUSINESS_TELEPHONE_NUMBER
        col(4) = PR_MOBILE_TELEPHONE_NUMBER
        col(5) = PR_SMTP_ADDRESS
        col(6) = PR_COMPANY_NAME
        col(7) = PR_LOCALITY
        col(8) = PR_DEPARTMENT_NAME
        col(9) = PR_STATE_OR_PROVINCE
        col(10) = PR_OFFICE_LOCATION
        col(11) = PR_BUSINESS_ADDRESS_COUNTRY
        col(12) = PR_MANAGER_NAME
        col(13) = PR_STREET_ADDRESS
        col(14) = PR_TITLE
        col(15) = PR_POSTAL_CODE
        col(16) = PR_ASSISTANT
        col(17) = PR_BUSINESS2_TELEPHONE_NUMBER
        col(18) = PR_BUSINESS_FAX_NUMBER
        col(19) = PR_ASSISTANT_TELEPHONE_NUMBER
        col(20) = PR_HOME_TELEPHONE_NUMBER
        col(21) = PR_HOME2_TELEPHONE_NUMBER
        col(22) = PR_PAGER_TELEPHONE_NUMBER
        col(23) = PR_NOTES
        ' Row values come back in this column order. Every rowAddress(n) below depends on it, so
        ' adding or reordering a column means renumbering those reads.
        tableAddress.Columns = col
        myLog("[Address List MAPITable columns added]")
        tableAddress.GoToFirst()
        myLog("[Cursor at first row in Address List]")
        rowAddress = tableAddress.GetRow()
        myLog("[First row read]")

        ' Walks every row once, filters it, builds its record line and merges it against the
        ' snapshot.
        Do
            ' Leaves the loop if the device is removed. The check after the loop then aborts
            ' before any file is sent.
            If m_rapi.DevicePresent = False Then Exit Do
            Try
                ' The same pattern as the counting pass applies: an Int32 value, or a Nothing
                ' value that makes GetType throw, counts as no value.
                If rowAddress(0).GetType IsNot Type.GetType("System.Int32") Then
                    stDisplay = rowAddress(0)
                    myLog("[Display: " & stDisplay & "]")
                Else
                    stDisplay = Nothing
                End If
            Catch
                stDisplay = Nothing
            End Try

            ' Rows with no display name are dropped completely. They are neither counted, exported
            ' nor merged, since the display name is the snapshot key.
            If Len(stDisplay) > 0 Then

                ' Columns 1 to 12 are read for every row because the No Details record and the
                ' filters both need them. The filters use 6 to 12 and the record uses 1 to 5.
                Try
                    If rowAddress(1).GetType IsNot Type.GetType("System.Int32") Then
                        stFirst = rowAddress(1)
                        myLog("[First: " & stFirst & "]")
                    Else
                        stFirst = Nothing
                    End If
                Catch
                    stFirst = Nothing
                End Try
                Try
                    If rowAddress(2).GetType IsNot Type.GetType("System.Int32") Then
                        stLast = rowAddress(2)
                        myLog("[Last: " & stLast & "]")
                    Else
                        stLast = Nothing
                    End If
                Catch
                    stLast = Nothing
                End Try
                Try
                    If rowAddress(3).GetType IsNot Type.GetType("System.Int32") Then
                        stBusiness = rowAddress(3)
                        myLog("[Business: " & stBusiness & "]")
                    Else
                        stBusiness = Nothing
                    End If
                Catch
                    stBusiness = Nothing
                End Try
                Try
                    If rowAddress(4).GetType IsNot Type.GetType("System.Int32") Then
                        stMobile = rowAddress(4)
                        myLog("[Mobile: " & stMobile & "]")
                    Else
                        stMobile = Nothing
                    End If
                Catch
                    stMobile = Nothing
                End Try
                Try
                    If rowAddress(5).GetType IsNot Type.GetType("System.Int32") Then
                        stEmailAdd = rowAddress(5)
                        myLog("[Email: " & stEmailAdd & "]")
                    Else
                        stEmailAdd = Nothing
                    End If
                Catch
                    stEmailAdd = Nothing
                End Try
                Try
                    If rowAddress(6).GetType IsNot Type.GetType("System.Int32") Then
                        stCompany = rowAddress(6)
                        myLog("[Company: " & stCompany & "]")
                    Else
                        stCompany = Nothing
                    End If
                Catch
                    stCompany = Nothing
                End Try
                Try
                    If rowAddress(7).GetType IsNot Type.GetType("System.Int32") Then
                        stCity = rowAddress(7)
                        myLog("[City: " & stCity & "]")
                    Else
                        stCity = Nothing
                    End If
                Catch
                    stCity = Nothing
                End Try
                Try
                    If rowAddress(8).GetType IsNot Type.GetType("System.Int32") Then
                        stDepartment = rowAddress(8)
                        myLog("[Department: " & stDepartment & "]")
                    Else
                        stDepartment = Nothing
                    End If
                Catch
                    stDepartment = Nothing
                End Try
                Try
                    If rowAddress(9).GetType IsNot Type.GetType("System.Int32") Then
                        stState = rowAddress(9)
                        myLog("[State: " & stState & "]")
                    Else
                        stState = Nothing
                    End If
                Catch
                    stState = Nothing
                End Try
                Try
                    If rowAddress(10).GetType IsNot Type.GetType("System.Int32") Then
                        stOffice = rowAddress(10)
                        myLog("[Office: " & stOffice & "]")
                    Else
                        stOffice = Nothing
                    End If
                Catch
                    stOffice = Nothing
                End Try
                Try
                    If rowAddress(11).GetType IsNot Type.GetType("System.Int32") Then
                        stCountry = rowAddress(11)
                        myLog("[Country: " & stCountry & "]")
                    Else
                        stCountry = Nothing
                    End If
                Catch
                    stCountry = Nothing
                End Try
                Try
                    If rowAddress(12).GetType IsNot Type.GetType("System.Int32") Then
                        stManager = rowAddress(12)
                        myLog("[Manager: " & stManager & "]")
                    Else
                        stManager = Nothing
                    End If
                Catch
                    stManager = Nothing
                End Try

                'If there are filters, check and skip if entry doesn't match
                If intFilters > 0 Then
                    ' Filter state is reset for each entry, so no result carries over from the
                    ' previous row.
                    hasFilter = False
                    negatedFilter = 0
                    stCurrentFilter = Nothing
                    stField = Nothing
                    stOperator = Nothing
                    stValue = Nothing
                    stTemp = Nothing
                    For Each stCurrentFilter In colFilters
                        ' The same tab split as the counting pass. Here the value comes from the
                        ' fields already read for this row, not from a separate table.
                        stField = Mid(stCurrentFilter, 1, InStr(stCurrentFilter, vbTab) - 1)
                        stCurrentFilter = Mid(stCurrentFilter, Len(stField) + 2)
                        stOperator = Mid(stCurrentFilter, 1, InStr(stCurrentFilter, vbTab) - 1)
                        stValue = Mid(stCurrentFilter, Len(stOperator) + 2)
                        Select Case stField
                            Case "Company"
                                stTemp = stCompany 'Company
                            Case "Department"
                                stTemp = stDepartment 'Department
                            Case "State"
                                stTemp = stState 'State
                            Case "Office"
                                stTemp = stOffice 'Office
                            Case "Country"
                                stTemp = stCountry 'Country
                            Case "Manager"
                                stTemp = stManager 'Manager
                            Case "Name"
                                stTemp = stDisplay 'Name
                            Case "City"
                                stTemp = stCity 'City
                        End Select
                        Select Case stOperator
                            Case "contains"
                                If InStr(stTemp, stValue) > 0 Then
                                    hasFilter = True
                                End If
                            Case "is (exactly)"
                                If stTemp = stValue Then
                                    hasFilter = True
                                End If
                            Case "doesn't contain"
                                If negatedFilter <> -1 Then
                                    If InStr(stTemp, stValue) > 0 Then
                                        negatedFilter = -1
                                    Else
                                        negatedFilter = 1
                                    End If
                                End If
                            Case "is empty"
                                If stTemp = "" Or stTemp = Nothing Then
                                    hasFilter = True
                                End If
                            Case "is not empty"
                                If Not stTemp = "" And Not stTemp = Nothing Then
                                    hasFilter = True
                                End If
                        End Select
                    Next
                    ' For example, with "Department contains Sales" and "Name doesn't contain
                    ' Test", an entry in Sales named "Test Room" is skipped because the negated
                    ' filter hit. The same entry named "Main Room" passes.
                    If (hasFilter = True Or onlyNegatedFilters) And negatedFilter <> -1 Then
                    Else
                        ' Skipping jumps past the record build, the counters and the merge. The
                        ' look-ahead BAK line is not consumed.
                        GoTo SkipRecord
                    End If
                End If

                'Create a delimited string to use for exporting to the GAL.DAT file 
                If intFullDetails = 1 Then
                    ' The extra eleven columns are only read when Full Details is on. Otherwise
                    ' they are simply set to Nothing.
                    Try
                        If rowAddress(13).GetType IsNot Type.GetType("System.Int32") Then
                            stAddressFull = rowAddress(13)
                            ' Line breaks in a multi-line street address are turned into commas,
                            ' so that each record stays on one line of the line-based files.
                            stAddressFull = stAddressFull.Replace(vbCrLf, ",")
                            myLog("[Address: " & stAddressFull & "]")
                        Else
                            stAddressFull = Nothing
                        End If
                    Catch
                        stAddressFull = Nothing
                    End Try
                    Try
                        If rowAddress(14).GetType IsNot Type.GetType("System.Int32") Then
                            stTitle = rowAddress(14)
                            myLog("[Title: " & stTitle & "]")
                        Else
                            stTitle = Nothing
                        End If
                    Catch
                        stTitle = Nothing
                    End Try
                    Try
                        If rowAddress(15).GetType IsNot Type.GetType("System.Int32") Then
                            stZip = rowAddress(15)
                            myLog("[Zip: " & stZip & "]")
                        Else
                            stZip = Nothing
                        End If
                    Catch
                        stZip = Nothing
                    End Try
                    Try
                        If rowAddress(16).GetType IsNot Type.GetType("System.Int32") Then
                            stAssistant = rowAddress(16)
                            myLog("[Assistant: " & stAssistant & "]")
                        Else
                            stAssistant = Nothing
                        End If
                    Catch
                        stAssistant = Nothing
                    End Try
                    Try
                        If rowAddress(17).GetType IsNot Type.GetType("System.Int32") Then
                            stBusiness2 = rowAddress(17)
                            myLog("[Business2: " & stBusiness2 & "]")
                        Else
                            stBusiness2 = Nothing
                        End If
                    Catch
                        stBusiness2 = Nothing
                    End Try
                    Try
                        If rowAddress(18).GetType IsNot Type.GetType("System.Int32") Then
                            stFax = rowAddress(18)
                            myLog("[Fax: " & stFax & "]")
                        Else
                            stFax = Nothing
                        End If
                    Catch
                        stFax = Nothing
                    End Try
                    Try
                        If rowAddress(19).GetType IsNot Type.GetType("System.Int32") Then
                            stAssistantPhone = rowAddress(19)
                            myLog("[AssistantPhone: " & stAssistantPhone & "]")
                        Else
                            stAssistantPhone = Nothing
                        End If
                    Catch
                        stAssistantPhone = Nothing
                    End Try
                    Try
                        If rowAddress(20).GetType IsNot Type.GetType("System.Int32") Then
                            stHome = rowAddress(20)
                            myLog("[Home: " & stHome & "]")
                        Else
                            stHome = Nothing
                        End If
                    Catch
                        stHome = Nothing
                    End Try
                    Try
                        If rowAddress(21).GetType IsNot Type.GetType("System.Int32") Then
                            stHome2 = rowAddress(21)
                            myLog("[Home2: " & stHome2 & "]")
                        Else
                            stHome2 = Nothing
                        End If
                    Catch
                        stHome2 = Nothing
                    End Try
                    Try
                        If rowAddress(22).GetType IsNot Type.GetType("System.Int32") Then
                            stPager = rowAddress(22)
                            myLog("[Pager: " & stPager & "]")
                        Else
                            stPager = Nothing
                        End If
                    Catch
                        stPager = Nothing
                    End Try
                    Try
                        If rowAddress(23).GetType IsNot Type.GetType("System.Int32") Then
                            stNotes = rowAddress(23)
                            myLog("[Notes: " & stNotes & "]")
                        Else
                            stNotes = Nothing
                        End If
                    Catch
                        stNotes = Nothing
                    End Try
                    ' Full Details record of 24 tab-separated fields. The field order here differs
                    ' from the column order, and this order is what gets compared with the
                    ' snapshot lines.
                    stNewString = stDisplay & vbTab & stFirst & vbTab & stLast & vbTab & stAddressFull & vbTab & stTitle & vbTab & stCompany & vbTab & stCity & vbTab & stDepartment & vbTab & stState & vbTab & stOffice & vbTab & stZip & vbTab & stAssistant & vbTab & stCountry & vbTab & stBusiness & vbTab & stManager & vbTab & stBusiness2 & vbTab & stFax & vbTab & stAssistantPhone & vbTab & stHome & vbTab & stHome2 & vbTab & stMobile & vbTab & stPager & vbTab & stNotes & vbTab & stEmailAdd
                Else
                    ' These are cleared so values left from an earlier Full Details row cannot
                    ' leak into this record.
                    stAddressFull = Nothing
                    stTitle = Nothing
                    stZip = Nothing
                    stAssistant = Nothing
                    stBusiness2 = Nothing
                    stFax = Nothing
                    stAssistantPhone = Nothing
                    stHome = Nothing
                    stHome2 = Nothing
                    stPager = Nothing
                    stNotes = Nothing
                    ' No Details record of six fields. For example, display "Front Desk" with only
                    ' a business number "100" gives "Front Desk<TAB><TAB><TAB>100<TAB><TAB>",
                    ' because a Nothing part joins as an empty string.
                    stNewString = stDisplay & vbTab & stFirst & vbTab & stLast & vbTab & stBusiness & vbTab & stMobile & vbTab & stEmailAdd
                End If

                'Increase the counter and display progress
                intRecord = intRecord + 1
                ' The progress label names the detail mode, so the two kinds of run can be told
                ' apart.
                If intFullDetails = 1 Then
                    mySetLabel(StatusBar, "Reading Address List entries (Full Details): " & intRecord.ToString)
                Else
                    mySetLabel(StatusBar, "Reading Address List entries (No Details): " & intRecord.ToString)
                End If

                ' Merge step: compares this entry with the snapshot lines in order, one line of
                ' look-ahead at a time.
                If File.Exists(stBAKPath) = True Then
                    'New entry is not on the BAK, while existing BAK entries neeed to be removed to the DEL DAT
                    Dim xNew As Boolean = True
                    Dim xUpdate As Boolean = False
                    ' Snapshot lines are consumed in order. Every line passed before a name match
                    ' goes to the delete file, and if no line matches, all remaining lines are
                    ' consumed that way.
                    Do Until stBAKLine = Nothing
                        ' The key is the text before the first tab, which is the display name,
                        ' because every record line begins with it.
                        stBAKName = Mid(stBAKLine, 1, InStr(stBAKLine, vbTab) - 1)
                        If stBAKName = stDisplay Then
                            xNew = False
                            ' An identical line is written to neither file, so the device keeps
                            ' its copy. A changed line is written both as a delete of the old name
                            ' and as the new line.
                            If Not stNewString = stBAKLine Then
                                Try
                                    swDel.WriteLine(stBAKName)
                                    swNew.WriteLine(stNewString)
                                    lUpdate = lUpdate + 1
                                Catch
                                End Try
                            End If
                            ' Consumes the matched line and stops, so the next table entry is
                            ' compared starting from the line after it.
                            stBAKLine = srBAK.ReadLine()
                            Exit Do
                        Else
                            Try
                                ' This snapshot entry lies before the current name and did not
                                ' match, so it is counted as removed.
                                swDel.WriteLine(stBAKName)
                                intDelete = intDelete + 1
                            Catch
                            End Try
                        End If
                        stBAKLine = srBAK.ReadLine()
                    Loop

                    ' True when no snapshot line matched this entry's name, so it is written as a
                    ' new line.
                    If xNew = True Then
                        Try
                            swNew.WriteLine(stNewString)
                            lNew = lNew + 1
                        Catch
                        End Try
                    End If
                Else
                    'If a new address list is selected, create a new DAT file from scratch
                    Try
                        ' With no snapshot, every entry that passes is new, so the DAT holds the
                        ' whole filtered list.
                        swNew.WriteLine(stNewString)
                        lNew = lNew + 1
                    Catch
                    End Try
                End If
            End If

' Jump target for filtered-out rows. It only fetches the next row.
SkipRecord:
            ' The loop ends when GetRow returns Nothing after the last row.
            rowAddress = tableAddress.GetRow()
        Loop Until rowAddress Is Nothing
        myLog("[End of New/Update loop]")

        ' Checked before the leftover snapshot lines are written, so a device removal cannot turn
        ' the unread part of the snapshot into deletions.
        If m_rapi.DevicePresent = False Then
            myStatus("Device Sync aborted")
            myStoppingThread()
            mySetTray("mGALSync16grey.ico", "Not Synchronized")
            mySetLabel(lblSynced, "Not Synchronized")
            myLogClose()
            Exit Sub
        End If

        'If there are backup entries left they need to be removed from the device...
        Do Until stBAKLine = Nothing
            ' Snapshot lines never reached by the walk belong to entries no longer in the list,
            ' and each one is written as a delete.
            stBAKName = Mid(stBAKLine, 1, InStr(stBAKLine, vbTab) - 1)
            Try
                swDel.WriteLine(stBAKName)
                intDelete = intDelete + 1
            Catch
            End Try
            stBAKLine = srBAK.ReadLine()
        Loop

        ' Closed only when it was opened, which uses the same existence test as the open.
        If File.Exists(stBAKPath) = True Then
            Try
                srBAK.Close()
                myLog("[StreamReader closed]")
            Catch
            End Try
        End If
        Try
            ' Both writers are closed before the files are copied, so their buffered lines are on
            ' disk by then.
            swNew.Close()
            myLog("[New StreamWriter closed]")
        Catch
        End Try
        Try
            swDel.Close()
            myLog("[Del StreamWriter closed]")
        Catch
        End Try
        ' intRecord counts exported entries only, so unnamed rows and filtered-out rows are not
        ' part of it.
        myStatus(intRecord.ToString & " Address List entries checked")
        myStatus(lNew.ToString & " new, " & lUpdate.ToString & " updated, " & intDelete.ToString & " removed of " & intRecord.ToString)


        myLog("[Logging off Outlook...]")
        Try
            ' Logoff happens before the copy to the device, since nothing after this point reads
            ' Outlook.
            objSession.Logoff()
            objUtils.Cleanup()
            myLog("[Outlook logged off]")
        Catch
        End Try

        ' When nothing was new, changed or removed, nothing is sent to the device. The local files
        ' are removed and the run ends as synchronized, with the grey icon.
        If lNew + intDelete + lUpdate = 0 Then
            myStatus("No Address List changes to Sync")
            If File.Exists(stBAKPath) = True Then
                Try
                    File.Delete(stBAKPath)
                    myLog("[No changes, so delete BAK file]")
                Catch
                End Try
            End If
            If File.Exists(stNewDATPath) = True Then
                Try
                    File.Delete(stNewDATPath)
                    myLog("[No changes, so delete DAT file]")
                Catch
                End Try
            End If
            If File.Exists(stDeletePath) Then
                Try
                    File.Delete(stDeletePath)
                    myLog("[No changes, so delete DEL file]")
                Catch
                End Try
            End If
            myStatus("Device Sync complete!")
            myStoppingThread()
            mySetTray("mGALSync16grey.ico", "Synchronized")
            mySetLabel(lblSynced, "Synchronized")
            myLogClose()
            Exit Sub
        End If

        If m_rapi.Connected = True Then
            myStatus("Sync'ing GAL with device...")
            Try
                If intFullDetails = 1 Then
                    ' The DAT file for the current mode is copied over the device file of the same
                    ' name, and True allows it to replace an existing file.
                    m_rapi.CopyFileToDevice(stNewDATPath, "\mGALFullDetails.dat", True)
                    myLog("[Full details DAT file copied to device]")
                Else
                    m_rapi.CopyFileToDevice(stNewDATPath, "\mGALNoDetails.dat", True)
                    myLog("[No details DAT file copied to device]")
                End If

                'The DEL is quite large so only copy it if there are removals or changed entries
                If File.Exists(stDeletePath) = True And intDelete + lUpdate > 0 Then
                    ' The delete file is only copied when there are removals or updates. A run
                    ' with only new entries sends the DAT alone.
                    m_rapi.CopyFileToDevice(stDeletePath, "\mGALDelete.dat", True)
                    myLog("[DEL file copied to device]")
                End If

                myStatus("Data files copied to device")

                myStatus("Starting device application...")
                ' The device program is started after its data files are in place.
                m_rapi.CreateProcess("\mGALSync\mGALSync.exe", "")
                myLog("[Device EXE started]")
            Catch
                ' Any copy or launch failure disconnects and reports an abort. The local cleanup
                ' below still runs.
                myStatus("Error... cannot find mGALSync on device")
                myStatus("Disconnecting from device...")
                m_rapi.Disconnect()
                myStatus("Device Sync aborted")
            End Try
        Else
            myStatus("Error... ActiveSync not connected")
        End If

        ' Local BAK, DAT and delete files are removed after every run that gets this far, so the
        ' next run starts by fetching the snapshot again.
        If File.Exists(stBAKPath) = True Then
            Try
                File.Delete(stBAKPath)
                myLog("[Delete BAK file]")
            Catch
            End Try
        End If
        If File.Exists(stNewDATPath) = True Then
            Try
                File.Delete(stNewDATPath)
                myLog("[Delete DAT file]")
            Catch
            End Try
        End If
        If File.Exists(stDeletePath) Then
            Try
                File.Delete(stDeletePath)
                myLog("[Delete DEL file]")
            Catch
            End Try
        End If
        ' The link is closed only if it is still up. It may already have been closed in the copy
        ' failure path.
        If m_rapi.Connected = True Then
            myStatus("Disconnecting from device")
            Try
                m_rapi.Disconnect()
                myLog("[RAPI disconnected]")
            Catch
            End Try
        End If
        ' Focus is sent through Invoke, like BringToFront, so it runs on the form's own thread.
        Me.Invoke(New MethodInvoker(AddressOf ListBox1.Focus))

        'Save the time of sync
        myLog("[Opening Registry key...]")
        Dim regkey2 As Microsoft.Win32.RegistryKey
        ' The key is opened writable here, unlike the read-only open used for the settings.
        'LastSyncSuccess
        Try
            ' A key that can't be opened for writing is passed over like a failed write.
            regkey2 = Registry.LocalMachine.OpenSubKey(stAppKey, True)
            myLog("[Registry key opened...]")
            ' DateTime.Now.ToString uses the current culture's general format, and that text is
            ' what is saved and shown.
            Dim dtLastSyncSuccess As DateTime = DateTime.Now
            Dim stLastSyncSuccess As String = dtLastSyncSuccess.ToString
            regkey2.SetValue("LastSyncSuccess", stLastSyncSuccess)
            myLog("[LastSync: " & stLastSyncSuccess & "]")
            mySetLabel(lblLastSync, "Last Sync: " & stLastSyncSuccess)
            regkey2.Close()
            myLog("[Registry key closed]")
        Catch
        End Try

        myStatus("Device Sync complete! Check device for progress...")
        myStoppingThread()
        ' Uses the normal icon, unlike the grey one used on the abort paths and on the no-change
        ' path.
        mySetTray("mGALSync16.ico", "Synchronized")
        mySetLabel(lblSynced, "Synchronized")
        myLogClose()

    End Sub

End Class
End Namespace
