' An About dialog that shows fixed name, version and year text, centres itself over the main form,
' moves the mouse pointer near its OK button and closes on Escape or Enter. One shared default
' instance is built lazily through DefInstance, and the constructor registers itself as that
' instance only during that creation.
Namespace UsDcCfv1_6
Friend Class Aboutform
    Inherits System.Windows.Forms.Form

    Private Shared m_vb6FormDefInstance As Aboutform
    Private Shared m_InitializingDefInstance As Boolean

    Public Sub New()
        MyBase.New()

        ' Forms made with a plain New leave the shared instance alone, because the flag is only
        ' true inside the DefInstance getter.
        If m_vb6FormDefInstance Is Nothing Then
            If m_InitializingDefInstance Then
                m_vb6FormDefInstance = Me
            End If
        End If
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        ' This makes OK end a ShowDialog call with DialogResult.OK.
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK

        lblAppName.Text = "UniSpec Dual Channel NETCF"
        lblAppVersion.Text = "1.6"
        lblCopyright.Text = "2009"
        ' Centres on the main form. For example, a 640 wide main form and a 464 wide dialog give
        ' x = 88 right of the main form's left edge.
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(gMainForm.Left + CInt((gMainForm.Size.Width / 2) - (Me.Size.Width / 2)), _
                                gMainForm.Top + CInt((gMainForm.Size.Height / 2) - (Me.Size.Height / 2)))
        System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default

        ' The target point is the form's position plus the OK button's offsets, moved 10 pixels
        ' further right and down.
        Dim mousePtx As Integer = Me.Left + btnOK.Left + 10
        Dim mousePty As Integer = Me.Top + btnOK.Bottom + 10
        Bitsy.SetCursorPos(mousePtx, mousePty)
    End Sub

    ''' <summary>
    ''' Setting this to Nothing makes the next read build a fresh form.
    ''' </summary>
    Public Shared Property DefInstance() As Aboutform
        Get
            If m_vb6FormDefInstance Is Nothing Then
                m_InitializingDefInstance = True
                m_vb6FormDefInstance = New Aboutform()
                m_InitializingDefInstance = False
            End If
            Return m_vb6FormDefInstance
        End Get
        Set(ByVal value As Aboutform)
            m_vb6FormDefInstance = value
        End Set
    End Property

    Private Sub Aboutform_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Escape (27) and Enter (13) both close the form.
    ''' </summary>
    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyAscii As Integer = Asc(e.KeyChar)
        If KeyAscii = 27 Then
            Me.Close()
        End If
        If KeyAscii = 13 Then
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Keys typed into the OK button or tbCompany are passed to OnKeyPress, so the same close keys
    ''' work there.
    ''' </summary>
    Private Sub btnOK_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles btnOK.KeyPress, tbCompany.KeyPress
        Me.OnKeyPress(e)
    End Sub
End Class
End Namespace
