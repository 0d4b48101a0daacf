' Runs the program in the test process as its Sub Main does, on a UI thread of its own, and
' answers the dialogs and message boxes that it opens.
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Harness
    ''' <summary>"Type: text" of each dialog and message box answered, oldest first.</summary>
    Public ReadOnly Seen As New List(Of String)
    Private ReadOnly myAnswers As New Queue(Of Action(Of Form))
    Private ReadOnly myHandled As New HashSet(Of Form)
    Private myThread As Thread
    Private myReady As Boolean
    Private myQuietTicks As Integer

    Public ReadOnly Property AppDir() As String
        Get
            Return Path.GetDirectoryName(GetType(MainForm).Assembly.Location)
        End Get
    End Property

    ''' <summary>Answers the next dialog that opens with this action instead of closing it.</summary>
    Public Sub Answer(ByVal action As Action(Of Form))
        SyncLock myAnswers
            myAnswers.Enqueue(action)
        End SyncLock
    End Sub

    ''' <summary>Answers the next dialog, which must be a T, with this action.</summary>
    Public Sub Answer(Of T As Form)(ByVal action As Action(Of T))
        Answer(Sub(f As Form) action(DirectCast(f, T)))
    End Sub

    Public Function MessageText(ByVal f As Form) As String
        Dim field As FieldInfo = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Return If(field Is Nothing, f.Text, CStr(field.GetValue(f)))
    End Function

    Public Function SeenText() As String
        SyncLock Seen
            Return String.Join(vbLf, Seen)
        End SyncLock
    End Function

    Private Sub AnswerDialogs(ByVal sender As Object, ByVal e As EventArgs)
        Dim top As Form = Nothing
        For Each f As Form In Application.OpenForms
            If f IsNot gMainForm AndAlso f.Visible AndAlso f.Modal AndAlso Not myHandled.Contains(f) Then top = f
        Next
        If top Is Nothing Then
            ' Ready once the main window has stood alone for a few ticks: no dialog of OnLoad is
            ' still to come, since between two of them no tick can run.
            If gMainForm IsNot Nothing AndAlso gMainForm.Visible AndAlso Application.OpenForms.Count = 1 Then
                myQuietTicks += 1
                If myQuietTicks >= 4 Then myReady = True
            Else
                myQuietTicks = 0
            End If
            Return
        End If
        myQuietTicks = 0
        myHandled.Add(top)
        SyncLock Seen
            Seen.Add(top.GetType().Name & ": " & MessageText(top))
        End SyncLock
        Dim action As Action(Of Form) = Nothing
        SyncLock myAnswers
            If myAnswers.Count > 0 Then action = myAnswers.Dequeue()
        End SyncLock
        If action IsNot Nothing Then
            action(top)
        ElseIf top.GetType().Name = "MessageBoxForm" Then
            top.DialogResult = DialogResult.OK
        Else
            top.DialogResult = DialogResult.Cancel
        End If
    End Sub

    ''' <summary>Starts the program; withoutIni removes Unispec.ini first, as on a first start.</summary>
    Public Sub StartProgram(Optional ByVal withoutIni As Boolean = False)
        If withoutIni Then File.Delete(Path.Combine(AppDir, "Unispec.ini"))
        myReady = False
        myQuietTicks = 0
        gMainForm = Nothing
        myHandled.Clear()
        myThread = New Thread(
            Sub()
                Dim answerer As New System.Windows.Forms.Timer With {.Interval = 50}
                AddHandler answerer.Tick, AddressOf AnswerDialogs
                answerer.Start()
                MainForm.Main()
                answerer.Dispose()
            End Sub)
        myThread.SetApartmentState(ApartmentState.STA)
        myThread.Start()
        WaitUntil(Function() myReady, 30000)
    End Sub

    ''' <summary>Runs the action on the program's UI thread, as a click or key press does.</summary>
    Public Sub Run(ByVal action As Action)
        gMainForm.Invoke(action)
    End Sub

    Public Function Run(Of T)(ByVal func As Func(Of T)) As T
        Return DirectCast(gMainForm.Invoke(func), T)
    End Function

    ''' <summary>File > Exit, then waits for Sub Main to return.</summary>
    Public Sub StopProgram()
        If myThread Is Nothing OrElse Not myThread.IsAlive Then Return
        gMainForm.BeginInvoke(New Action(Sub() gMainForm.miFileExit.PerformClick()))
        myThread.Join(30000)
    End Sub

    Public Sub WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal timeoutMs As Integer = 10000)
        Dim until As DateTime = DateTime.Now.AddMilliseconds(timeoutMs)
        Do Until condition()
            If DateTime.Now > until Then Throw New TimeoutException("condition not met; dialogs seen:" & vbLf & SeenText())
            Thread.Sleep(20)
        Loop
    End Sub
End Module

''' <summary>Base of the tests that use the running program: starts it before, stops it after.</summary>
Public MustInherit Class ProgramTest
    Implements IDisposable

    Protected Sub New()
        StartProgram()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopProgram()
    End Sub
End Class
