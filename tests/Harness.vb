' Runs the program in the test process as its Sub Main does, on a UI thread of its own, and
' answers the dialogs and message boxes that it opens.
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Harness
    ''' <summary>"Type: text" of each dialog and message box answered, oldest first.</summary>
    Public ReadOnly Seen As New List(Of String)
    Private ReadOnly myAnswers As New Queue(Of KeyValuePair(Of Type, Action(Of Form)))
    Private ReadOnly myHandled As New HashSet(Of Form)
    Private myThread As Thread
    Private myReady As Boolean
    Private myOpened As Form

    Public ReadOnly Property AppDir() As String
        Get
            Return Path.GetDirectoryName(GetType(MainForm).Assembly.Location)
        End Get
    End Property

    ''' <summary>Answers the next dialog that is a T with this action instead of closing it; any
    ''' other dialog that comes first gets the default answer.</summary>
    Public Sub Answer(Of T As Form)(ByVal action As Action(Of T))
        SyncLock myAnswers
            myAnswers.Enqueue(New KeyValuePair(Of Type, Action(Of Form))(GetType(T), Sub(f As Form) action(DirectCast(f, T))))
        End SyncLock
    End Sub

    ''' <summary>Answers the next file dialog by typing the path and pressing Open or Save.</summary>
    Public Sub AnswerFile(ByVal filePath As String)
        Answer(Of Form)(Sub(f As Form)
                   Dim flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
                   Dim owner As Object = f.GetType().GetField("owner", flags).GetValue(f)
                   DirectCast(GetType(FileDialog).GetField("fileNameComboBox", flags).GetValue(owner), ComboBox).Text = filePath
                   Click(DirectCast(GetType(FileDialog).GetField("openSaveButton", flags).GetValue(owner), Button))
               End Sub)
    End Sub

    ''' <summary>Opens a modal dialog of type T through the action, and returns the dialog while it stays open.</summary>
    Public Function OpenDialog(Of T As Form)(ByVal action As Action) As T
        Dim shown As T = Nothing
        ' A closed dialog leaves OpenForms before its ShowDialog returns; until then it cannot be shown again.
        WaitUntil(Function() Run(Function() Application.OpenForms.Cast(Of Form)().All(Function(f) f Is gMainForm OrElse Not f.Visible) AndAlso
                                            (myOpened Is Nothing OrElse Not myOpened.Modal)))
        Answer(Of T)(Sub(d) shown = d)
        gMainForm.BeginInvoke(action)
        WaitUntil(Function() shown IsNot Nothing)
        myOpened = shown
        Return shown
    End Function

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
            ' Ready once the main window stands alone outside OnLoad (whose dialogs run their
            ' own loops, in which this tick runs too).
            If gMainForm IsNot Nothing AndAlso gMainForm.Visible AndAlso Application.OpenForms.Count = 1 AndAlso
               Not New Diagnostics.StackTrace().ToString().Contains("OnLoad") Then myReady = True
            Return
        End If
        myHandled.Add(top)
        Dim shown As Form = top
        AddHandler top.VisibleChanged, Sub() If Not shown.Visible Then myHandled.Remove(shown)
        SyncLock Seen
            Seen.Add(top.GetType().Name & ": " & MessageText(top))
        End SyncLock
        Dim action As Action(Of Form) = Nothing
        SyncLock myAnswers
            If myAnswers.Count > 0 AndAlso myAnswers.Peek().Key.IsInstanceOfType(top) Then action = myAnswers.Dequeue().Value
        End SyncLock
        If action IsNot Nothing Then
            ' Posted, not run here: a dialog that the action opens needs the next ticks to answer it.
            top.BeginInvoke(New Action(Sub() action(top)))
        ElseIf top.GetType().Name = "MessageBoxForm" Then
            top.DialogResult = DialogResult.OK
        Else
            top.DialogResult = DialogResult.Cancel
        End If
    End Sub

    ''' <summary>Starts the program, by default without Unispec.ini as on a first start, so that no
    ''' test class sees the settings that another left.</summary>
    Public Sub StartProgram(Optional ByVal keepIni As Boolean = False)
        If myThread IsNot Nothing AndAlso myThread.IsAlive Then Throw New InvalidOperationException("the program from the last test still runs")
        If Not keepIni Then File.Delete(Path.Combine(AppDir, "Unispec.ini"))
        myReady = False
        SyncLock Seen
            Seen.Clear()
        End SyncLock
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
        myThread.IsBackground = True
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
        ' Dialogs first: File > Exit taken inside a dialog's loop would leave the main loop running.
        Run(Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    If f IsNot gMainForm Then f.Close()
                Next
            End Sub)
        WaitUntil(Function() Application.OpenForms.Count = 1)
        Threading.Thread.Sleep(200)
        gMainForm.BeginInvoke(New Action(Sub()
                                             ' The GPS form lives as long as the program; dispose it on its own thread.
                                             If gGpsFrm IsNot Nothing Then gGpsFrm.Dispose()
                                             gGpsFrm = Nothing
                                             gMainForm.miFileExit.PerformClick()
                                         End Sub))
        myThread.Join(30000)
    End Sub

    Public Sub WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal timeoutMs As Integer = 10000)
        Dim until As DateTime = DateTime.Now.AddMilliseconds(timeoutMs)
        Do Until condition()
            If DateTime.Now > until Then Throw New TimeoutException("condition not met; open: " & String.Join(", ", Application.OpenForms.Cast(Of Form)().Select(Function(f) f.GetType().Name & If(f.Visible, "", "(hidden)"))) & "; dialogs seen:" & vbLf & SeenText())
            Thread.Sleep(20)
        Loop
    End Sub
End Module
