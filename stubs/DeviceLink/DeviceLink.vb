' Stand-in for the docked device and its desktop link (namespace mGALCommunication: RAPI and
' ActiveSync), with only the members the desktop program calls. The device is the folder named by
' DEVICE_STANDIN_DIR, docked while that folder exists. A device file keeps its full device path as
' its file name in that folder: "\mGALDelete.dat" is the file named \mGALDelete.dat there. No
' program is started on the device: the device program is started by hand with that folder as its
' current folder, and picks up the files on its next tick.
Imports System.IO
Imports System.Threading

Namespace mGALCommunication

    Public Class RAPI
        Private ReadOnly m_activesync As New ActiveSync
        Private m_connected As Boolean = False

        ''' <summary>The ActiveSync object of this link, which tells when a device docks.</summary>
        Public ReadOnly Property ActiveSync() As ActiveSync
            Get
                Return m_activesync
            End Get
        End Property

        ''' <summary>True once the desktop side is connected, until Disconnect.</summary>
        Public ReadOnly Property Connected() As Boolean
            Get
                Return m_connected
            End Get
        End Property

        ''' <summary>True while a device is docked: the device folder exists.</summary>
        Public ReadOnly Property DevicePresent() As Boolean
            Get
                Return Docked()
            End Get
        End Property

        ''' <summary>Connects the desktop side; whether a device is docked is DevicePresent's answer.</summary>
        Public Sub Connect()
            m_connected = True
        End Sub

        Public Sub Disconnect()
            m_connected = False
        End Sub

        Public Function DeviceFileExists(ByVal remoteFile As String) As Boolean
            Return DevicePresent AndAlso File.Exists(DevicePath(remoteFile))
        End Function

        Public Sub CopyFileFromDevice(ByVal localFile As String, ByVal remoteFile As String)
            CopyFileFromDevice(localFile, remoteFile, False)
        End Sub

        Public Sub CopyFileFromDevice(ByVal localFile As String, ByVal remoteFile As String, ByVal overwrite As Boolean)
            File.Copy(DevicePath(remoteFile), localFile, overwrite)
        End Sub

        Public Sub CopyFileToDevice(ByVal localFile As String, ByVal remoteFile As String, ByVal overwrite As Boolean)
            File.Copy(localFile, DevicePath(remoteFile), overwrite)
        End Sub

        ''' <summary>Fails when the program isn't on the device; the device program itself is run by hand.</summary>
        Public Sub CreateProcess(ByVal applicationName As String, ByVal commandLine As String)
            If Not DeviceFileExists(applicationName) Then
                Throw New FileNotFoundException("The program is not on the device.", applicationName)
            End If
        End Sub

        Private Shared Function DeviceFolder() As String
            Return Environment.GetEnvironmentVariable("DEVICE_STANDIN_DIR")
        End Function

        Friend Shared Function Docked() As Boolean
            Return DeviceFolder() <> "" AndAlso Directory.Exists(DeviceFolder())
        End Function

        ''' <summary>The file in the device folder whose name is the whole device path.</summary>
        Private Function DevicePath(ByVal remoteFile As String) As String
            If Not DevicePresent Then Throw New IOException("No device is connected.")
            Return Path.Combine(DeviceFolder(), remoteFile)
        End Function
    End Class

    ''' <summary>
    ''' Raises Answer and then Active, on its own thread, when the device folder appears while the
    ''' program runs.
    ''' </summary>
    Public Class ActiveSync
        Public Event Answer()
        Public Event Active()

        Private m_docked As Boolean

        Public Sub New()
            m_docked = RAPI.Docked()
            Dim watcher As New Thread(AddressOf Watch)
            watcher.IsBackground = True
            watcher.Start()
        End Sub

        Private Sub Watch()
            Do
                Thread.Sleep(1000)
                Dim nowDocked As Boolean = RAPI.Docked()
                If nowDocked And Not m_docked Then
                    RaiseEvent Answer()
                    RaiseEvent Active()
                End If
                m_docked = nowDocked
            Loop
        End Sub
    End Class
End Namespace
