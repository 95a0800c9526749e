Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Gives each test its own registry (MONO_REGISTRY_PATH, set before the first registry access),
''' its own folders, and reaches the form's private members the way its own handlers call them.
''' </summary>
Public Module TestEnvironment
    Public ReadOnly Root As String = MakeRoot()

    Private Function MakeRoot() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "mGALSyncTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(folder, "registry"))
        ' A control used from a sync thread throws at once, where in the program it breaks at times.
        Control.CheckForIllegalCrossThreadCalls = True
        Return folder
    End Function

    ''' <summary>Clears the program's settings and gives back a new empty folder under Root.</summary>
    Public Function Reset() As String
        Registry.LocalMachine.DeleteSubKeyTree(mGALSyncDesktop.mGALSync.stAppKey, False)
        Dim folder As String = Path.Combine(Root, Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>Stores settings under stAppKey, as the Options dialog does.</summary>
    Public Sub SetSettings(ByVal ParamArray nameValues() As Object)
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(mGALSyncDesktop.mGALSync.stAppKey)
            For i As Integer = 0 To nameValues.Length - 1 Step 2
                key.SetValue(CStr(nameValues(i)), nameValues(i + 1))
            Next
        End Using
    End Sub

    Public Function GetSetting(ByVal name As String) As Object
        Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(mGALSyncDesktop.mGALSync.stAppKey)
            Return If(key Is Nothing, Nothing, key.GetValue(name))
        End Using
    End Function

    ''' <summary>
    ''' Creates and shows the main window as Main does, on the given device folder (docked while
    ''' it exists) and Outlook profile folder.
    ''' </summary>
    Public Function Start(ByVal device As String, ByVal profile As String) As mGALSyncDesktop.mGALSync
        Environment.SetEnvironmentVariable("DEVICE_STANDIN_DIR", device)
        Environment.SetEnvironmentVariable("OUTLOOK_STANDIN_DIR", profile)
        Dim myForm As New mGALSyncDesktop.mGALSync()
        myForm.Show()
        Application.DoEvents()
        Return myForm
    End Function

    ''' <summary>
    ''' Clicks a button or menu item of the window, then pumps its messages until the sync or reset
    ''' thread it started has ended.
    ''' </summary>
    Public Sub RunJob(ByVal myForm As mGALSyncDesktop.mGALSync, ByVal name As String)
        CallPrivate(GetPrivate(myForm, name), "PerformClick")
        Assert.NotNull(myForm.mySyncThread)
        Dim myEnd As Date = Date.Now.AddMinutes(2)
        Do While myForm.mySyncThread IsNot Nothing AndAlso myForm.mySyncThread.IsAlive AndAlso Date.Now < myEnd
            Application.DoEvents()
        Loop
        Assert.False(myForm.mySyncThread.IsAlive)
    End Sub

    ''' <summary>
    ''' Hides the window's tray icon, stops its docking events (a later test's device folder would
    ''' raise them) and disposes the window.
    ''' </summary>
    Public Sub Close(ByVal myForm As mGALSyncDesktop.mGALSync)
        If myForm Is Nothing Then Return
        DirectCast(GetPrivate(myForm, "myNotifyIcon"), NotifyIcon).Visible = False
        myForm.GetType().GetProperty("m_activesync", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(myForm, Nothing, Nothing)
        myForm.Dispose()
        ' The window's fonts are freed by the finalizer; libgdiplus frees them safely only while no
        ' other thread draws, so that is done here rather than during a later test.
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>Calls a private method of the form, as its handlers and threads do.</summary>
    Public Function CallPrivate(ByVal target As Object, ByVal name As String, ByVal ParamArray args() As Object) As Object
        Dim method As MethodInfo = target.GetType().GetMethod(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        Try
            Return method.Invoke(target, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>Reads a private field of the form, or a control (a WithEvents field is a property).</summary>
    Public Function GetPrivate(ByVal target As Object, ByVal name As String) As Object
        Dim flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public
        Dim field As FieldInfo = target.GetType().GetField(name, flags)
        If field IsNot Nothing Then Return field.GetValue(target)
        Return target.GetType().GetProperty(name, flags).GetValue(target, Nothing)
    End Function
End Module
