' Stand-ins for the parts of the OpenNETCF libraries of the handheld that the program uses,
' other than the serial port: storage card free space, three controls, the sound player, the
' registry and two kernel event calls. Each hands on to the .NET (Mono) class that does the work.
Imports System.IO
Imports System.Windows.Forms

Namespace OpenNETCF.IO
    Public Class StorageCard
        Public Class DiskFreeSpace
            Public FreeBytesAvailable As Long
        End Class

        ''' <summary>Free space of the drive that holds the folder; with no folder, as the platform
        ''' call does, of the current one.</summary>
        Public Shared Function GetDiskFreeSpace(ByVal directoryName As String) As DiskFreeSpace
            If String.IsNullOrEmpty(directoryName) Then directoryName = Environment.CurrentDirectory
            Dim drive As New DriveInfo(Path.GetPathRoot(Path.GetFullPath(directoryName)))
            Dim space As New DiskFreeSpace
            space.FreeBytesAvailable = drive.AvailableFreeSpace
            Return space
        End Function
    End Class
End Namespace

Namespace OpenNETCF.Windows.Forms
    Public Class GroupBox
        Inherits System.Windows.Forms.GroupBox
        Public Property BorderStyle As System.Windows.Forms.BorderStyle
    End Class

    Public Class TextBoxEx
        Inherits System.Windows.Forms.TextBox
    End Class

    Public Class SoundPlayer
        Private ReadOnly myPath As String

        Public Sub New(ByVal soundLocation As String)
            myPath = soundLocation
        End Sub

        ''' <summary>Plays the wave file; a missing file or no sound device stays silent.</summary>
        Public Sub Play()
            Try
                If File.Exists(myPath) Then
                    Using player As New System.Media.SoundPlayer(myPath)
                        player.Play()
                    End Using
                End If
            Catch ex As Exception
            End Try
        End Sub
    End Class
End Namespace

Namespace OpenNETCF.Win32
    Public Class Registry
        Public Shared ReadOnly Property CurrentUser() As RegistryKey
            Get
                Return New RegistryKey(Microsoft.Win32.Registry.CurrentUser)
            End Get
        End Property
    End Class

    Public Class RegistryKey
        Private ReadOnly myKey As Microsoft.Win32.RegistryKey

        Public Sub New(ByVal key As Microsoft.Win32.RegistryKey)
            myKey = key
        End Sub

        ''' <summary>
        ''' Opens a subkey. The handheld's registry always holds its ControlPanel keys; Mono's starts
        ''' empty, so a writable open creates a missing key as the device would have it.
        ''' </summary>
        Public Function OpenSubKey(ByVal name As String, ByVal writable As Boolean) As RegistryKey
            Dim key As Microsoft.Win32.RegistryKey = myKey.OpenSubKey(name, writable)
            If key Is Nothing AndAlso writable Then key = myKey.CreateSubKey(name)
            If key Is Nothing Then Return Nothing
            Return New RegistryKey(key)
        End Function

        Public Function GetValue(ByVal name As String, ByVal defaultValue As Object) As Object
            Return myKey.GetValue(name, defaultValue)
        End Function

        Public Sub SetValue(ByVal name As String, ByVal value As Object)
            If TypeOf value Is UInteger Then
                myKey.SetValue(name, CInt(CUInt(value) And Integer.MaxValue), Microsoft.Win32.RegistryValueKind.DWord)
            Else
                myKey.SetValue(name, value)
            End If
        End Sub

        Public Sub DeleteValue(ByVal name As String)
            myKey.DeleteValue(name, False)
        End Sub

        Public Sub Close()
            myKey.Close()
        End Sub
    End Class

    ''' <summary>Kernel event calls; no other program here waits on the handheld's events.</summary>
    Public Class Core
        Public Shared Function SetEvent(ByVal hEvent As IntPtr) As Boolean
            Return hEvent <> IntPtr.Zero
        End Function

        Public Shared Function ResetEvent(ByVal hEvent As IntPtr) As Boolean
            Return hEvent <> IntPtr.Zero
        End Function
    End Class
End Namespace
