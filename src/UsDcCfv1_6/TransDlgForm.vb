' Collects three numeric factors A, B and C in a modal dialog and stores them in the shared values
' gTransFormA, gTransFormB and gTransFormC through ValidateABC. The OK button, Enter on the form,
' or Enter on the focused OK button each run ValidateABC and then close with OK. Escape, Cancel,
' or Enter on the focused Cancel button close with Cancel and leave the shared values unchanged.
' Each box's Validating handler only warns about non-numeric text. DefInstance keeps one lazily
' created shared form.
Option Explicit On 
Imports System.ComponentModel

Namespace UsDcCfv1_6
Friend Class TransDlgForm
	Inherits System.Windows.Forms.Form
	
    Private Shared m_vb6FormDefInstance As TransDlgForm
    Private Shared m_InitializingDefInstance As Boolean

    Public Sub New()
        MyBase.new()

        ' Only an instance built inside the DefInstance getter, while the flag is set, registers
        ' itself here. Forms created directly with New do not replace the shared instance.
        If m_vb6FormDefInstance Is Nothing AndAlso m_InitializingDefInstance Then
            m_vb6FormDefInstance = Me
        End If

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' With these set, clicking either button closes a modal ShowDialog with that result.
        btnTransDlgOk.DialogResult = System.Windows.Forms.DialogResult.OK
        btnTransDlgCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel

        ' The point is 10 pixels right of and below the OK button's lower-left corner, offset by
        ' the form's Left and Top rather than by its client-area origin.
        Dim X As Integer = Me.Left + btnTransDlgOk.Left + 10
        Dim Y As Integer = Me.Top + btnTransDlgOk.Bottom + 10
        Bitsy.SetCursorPos(X, Y)
    End Sub

    Public Shared Property DefInstance() As TransDlgForm
        Get
            If m_vb6FormDefInstance Is Nothing Then
                m_InitializingDefInstance = True
                m_vb6FormDefInstance = New TransDlgForm
                m_InitializingDefInstance = False
            End If
            DefInstance = m_vb6FormDefInstance
        End Get
        Set(ByVal Value As TransDlgForm)
            m_vb6FormDefInstance = Value
        End Set
    End Property

    Private Sub BtnOk_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnTransDlgOk.Click
        'THIS IS THE HANDLER FOR THE TRANSFORM SCREEN OK BUTTON

        ValidateABC()

        If (gTransFormA <> 0 Or gTransFormB <> 0 Or gTransFormC <> 0) Then
        End If

        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub BtnCancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles btnTransDlgCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub TransDlgForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ABox.Focus()
    End Sub
    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        ' Escape arrives as character 27 and Enter as 13, which match the Keys values compared
        ' below.
        Dim KeyChr As Short = Asc(e.KeyChar)

        If KeyChr = System.Windows.Forms.Keys.Escape Then
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        ElseIf KeyChr = System.Windows.Forms.Keys.Return Then
            ValidateABC()
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If

    End Sub
    Private Sub Controls_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles ABox.KeyPress, BBox.KeyPress, CBox.KeyPress, btnTransDlgOk.KeyPress, btnTransDlgCancel.KeyPress
        Dim KeyChr As Integer = Asc(e.KeyChar)


        If KeyChr = System.Windows.Forms.Keys.Escape Then
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        ElseIf KeyChr = System.Windows.Forms.Keys.Return Then


            ' Enter in a text box matches neither branch, so this handler does not close the
            ' dialog in that case.
            If btnTransDlgOk.Focused Then
                ValidateABC()
                Me.DialogResult = Windows.Forms.DialogResult.OK
            ElseIf btnTransDlgCancel.Focused Then
                Me.DialogResult = Windows.Forms.DialogResult.Cancel
            End If
        End If
    End Sub
    ''' <summary>
    ''' Val reads the leading number and ignores the rest, so "12abc" gives 12 and empty or
    ''' non-numeric text gives 0. The Catch covers Val throwing, such as on an overflowing exponent,
    ''' and also sets 0.
    ''' </summary>
    Private Sub ValidateABC()
        Try
            gTransFormA = Val(ABox.Text)
        Catch ex As Exception
            gTransFormA = 0.0
        End Try

        Try
            gTransFormB = Val(BBox.Text)
        Catch ex As Exception
            gTransFormB = 0.0
        End Try

        Try
            gTransFormC = Val(CBox.Text)
        Catch ex As Exception
            gTransFormC = 0.0
        End Try
    End Sub

    Private Sub ABox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ABox.Validating
        Try
            ' Empty text also throws here and shows the message. e.Cancel is never set, so focus
            ' still moves on and the text is kept.
            Convert.ToDouble(ABox.Text)
        Catch ex As Exception
            MsgBox("Factor A must be a number.", MsgBoxStyle.Exclamation, "UniSpec")
        End Try

    End Sub

    Private Sub BBox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles BBox.Validating
        Try
            Convert.ToDouble(BBox.Text)
        Catch ex As Exception
            MsgBox("Factor B must be a number.", MsgBoxStyle.Exclamation, "UniSpec")
        End Try

    End Sub

    Private Sub CBox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles CBox.Validating
        Try
            Convert.ToDouble(CBox.Text)
        Catch ex As Exception
            MsgBox("Factor C must be a number.", MsgBoxStyle.Exclamation, "UniSpec")
        End Try

    End Sub
End Class
End Namespace
