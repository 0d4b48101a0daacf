' Stand-in for the handheld's platform calls (the Windows CE kernel and the board's drivers):
' named events, the local clock, the mouse pointer, the detector reset line "GPI5:", the
' backlight and starting a program. Device names map to this machine through settings: the
' environment variable named after the device (GPI5) gives the file that takes its bytes, and
' UNISPEC_HELP_VIEWER names the program that CreateProcess starts in place of the CE viewer.
Imports System.IO
Imports System.Threading

Public Structure SYSTEMTIME
    Public wYear As Short
    Public wMonth As Short
    Public wDayOfWeek As Short
    Public wDay As Short
    Public wHour As Short
    Public wMinute As Short
    Public wSecond As Short
    Public wMilliseconds As Short
End Structure

Public Class ProcessInfo
    Public hProcess As IntPtr
    Public hThread As IntPtr
    Public ProcessID As Integer
    Public ThreadID As Integer
End Class

Public Class Bitsy
    Private Shared ReadOnly theHandles As New Dictionary(Of Integer, Object)
    Private Shared theNextHandle As Integer = 100

    ''' <summary>The backlight state that SIOBackLightON/OFF last set.</summary>
    Public Shared BackLightOn As Boolean = True

    Private Shared Function NewHandle(ByVal target As Object) As IntPtr
        SyncLock theHandles
            theNextHandle += 1
            theHandles(theNextHandle) = target
            Return New IntPtr(theNextHandle)
        End SyncLock
    End Function

    Public Shared Function CreateEvent(ByVal lpEventAttributes As IntPtr, ByVal bManualReset As Integer, ByVal bInitialState As Integer, ByVal lpName As String) As IntPtr
        Return NewHandle(New ManualResetEvent(bInitialState <> 0))
    End Function

    Public Shared Function CloseHandle(ByVal hObject As IntPtr) As Boolean
        Dim target As Object = Nothing
        SyncLock theHandles
            If Not theHandles.TryGetValue(hObject.ToInt32(), target) Then Return False
            theHandles.Remove(hObject.ToInt32())
        End SyncLock
        If TypeOf target Is IDisposable Then DirectCast(target, IDisposable).Dispose()
        Return True
    End Function

    Public Shared Sub GetLocalTime(ByRef lpSystemTime As SYSTEMTIME)
        Dim now As DateTime = DateTime.Now
        lpSystemTime.wYear = CShort(now.Year)
        lpSystemTime.wMonth = CShort(now.Month)
        lpSystemTime.wDayOfWeek = CShort(now.DayOfWeek)
        lpSystemTime.wDay = CShort(now.Day)
        lpSystemTime.wHour = CShort(now.Hour)
        lpSystemTime.wMinute = CShort(now.Minute)
        lpSystemTime.wSecond = CShort(now.Second)
        lpSystemTime.wMilliseconds = CShort(now.Millisecond)
    End Sub

    Public Shared Function SetCursorPos(ByVal X As Integer, ByVal Y As Integer) As Boolean
        System.Windows.Forms.Cursor.Position = New System.Drawing.Point(X, Y)
        Return True
    End Function

    ''' <summary>Opens a device such as "GPI5:": its bytes go to the file that the setting names, or nowhere.</summary>
    Public Shared Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As IntPtr
        Dim target As String = Environment.GetEnvironmentVariable(lpFileName.TrimEnd(":"c))
        If String.IsNullOrEmpty(target) Then Return NewHandle(Stream.Null)
        Return NewHandle(New FileStream(target, FileMode.Append, FileAccess.Write))
    End Function

    Public Shared Function WriteFile(ByVal hFile As IntPtr, ByRef lpBuffer As Byte, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As Integer) As Boolean
        Dim target As Object = Nothing
        SyncLock theHandles
            If Not theHandles.TryGetValue(hFile.ToInt32(), target) OrElse Not TypeOf target Is Stream Then Return False
        End SyncLock
        Dim output As Stream = DirectCast(target, Stream)
        output.WriteByte(lpBuffer)
        output.Flush()
        lpNumberOfBytesWritten = 1
        Return True
    End Function

    Public Shared Sub SIOBackLightON()
        BackLightOn = True
    End Sub

    Public Shared Sub SIOBackLightOFF()
        BackLightOn = False
    End Sub

    ''' <summary>Starts the program that UNISPEC_HELP_VIEWER names with the document as its argument.</summary>
    Public Shared Function CreateProcess(ByVal pszImageName As String, ByVal pszCmdLine As String, ByVal psaProcess As IntPtr, ByVal psaThread As IntPtr, ByVal fInheritHandles As Integer, ByVal fdwCreate As Integer, ByVal pvEnvironment As IntPtr, ByVal pszCurDir As IntPtr, ByVal psiStartInfo() As Byte, ByRef pProcInfo As ProcessInfo) As Integer
        Dim viewer As String = Environment.GetEnvironmentVariable("UNISPEC_HELP_VIEWER")
        If String.IsNullOrEmpty(viewer) Then Return 0
        Dim document As String = pszCmdLine.Replace("\"c, Path.DirectorySeparatorChar)
        Try
            Dim started As Process = Process.Start(viewer, """" & document & """")
            pProcInfo.hProcess = NewHandle(started)
            pProcInfo.ProcessID = started.Id
            Return 1
        Catch ex As Exception
            Return 0
        End Try
    End Function
End Class
