' Declares the main window's controls as fields and creates them through InitializeComponent in
' the constructor, then gives both chart picture boxes a white background. Every control is held
' in a Friend WithEvents field, so methods of this class can bind to its events with Handles
' clauses and stay bound even if the field is reassigned. Option Strict Off allows late binding
' and implicit narrowing conversions throughout this file, while Option Explicit On still requires
' every variable to be declared.
Option Strict Off
Option Explicit On 

Imports System
Imports System.Threading
Imports OpenNETCF
Imports OpenNETCF.Drawing
Imports OpenNETCF.Windows.Forms
Imports OpenNETCF.IO
Imports USB2000CF
Imports DCCFv1_5

Namespace UsDcCfv1_5
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "
    ''' <summary>
    ''' Construction order matters: the base Form must be initialized before InitializeComponent
    ''' fills the control fields, and any change to a control must come after that call, because the
    ''' fields are Nothing until they are assigned.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' These two assignments run after InitializeComponent, so whatever background the scan and
        ' kinetics charts had is replaced by white, and both boxes end up with the same
        ' background.
        Me.pbScanChart.BackColor = System.Drawing.Color.White
        Me.pbKineticsChart.BackColor = System.Drawing.Color.White
    End Sub

    ''' <summary>
    ''' Overloads Overrides replaces Form.Dispose(Boolean); this version only passes the disposing
    ''' flag on to the base class and releases nothing itself.
    ''' </summary>
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Each control field is Friend, so any code in this assembly can reach it. Each is also
    ''' WithEvents, so assigning a new control moves any Handles-bound handlers to the new instance
    ''' and detaches them from the old one.
    ''' </summary>
    Friend WithEvents pbKineticsChart As System.Windows.Forms.PictureBox
    Friend WithEvents menuMain As System.Windows.Forms.MainMenu
    Friend WithEvents miFile As System.Windows.Forms.MenuItem
    Friend WithEvents miExecute As System.Windows.Forms.MenuItem
    Friend WithEvents miView As System.Windows.Forms.MenuItem
    Friend WithEvents miSetup As System.Windows.Forms.MenuItem
    Friend WithEvents miHelp As System.Windows.Forms.MenuItem
    Friend WithEvents miHelpContents As System.Windows.Forms.MenuItem
    Friend WithEvents miHelpAbout As System.Windows.Forms.MenuItem
    Friend WithEvents miFileRead As System.Windows.Forms.MenuItem
    Friend WithEvents miFileSave As System.Windows.Forms.MenuItem
    Friend WithEvents miFileProcess As System.Windows.Forms.MenuItem
    Friend WithEvents miFileExit As System.Windows.Forms.MenuItem
    Friend WithEvents miExecuteScan As System.Windows.Forms.MenuItem
    Friend WithEvents miExecuteDark As System.Windows.Forms.MenuItem
    Friend WithEvents miExecuteITime As System.Windows.Forms.MenuItem
    Friend WithEvents miViewScanBuffers As System.Windows.Forms.MenuItem
    Friend WithEvents miViewScanGraphs As System.Windows.Forms.MenuItem
    Friend WithEvents miViewIndexBuffers As System.Windows.Forms.MenuItem
    Friend WithEvents miViewIndexGraphs As System.Windows.Forms.MenuItem
    Friend WithEvents sbMain As System.Windows.Forms.StatusBar
    Friend WithEvents tcMain As System.Windows.Forms.TabControl
    Friend WithEvents tpScanBuffers As System.Windows.Forms.TabPage
    Friend WithEvents tpScanGraphs As System.Windows.Forms.TabPage
    Friend WithEvents tpIndexBuffers As System.Windows.Forms.TabPage
    Friend WithEvents tpIndexGraphs As System.Windows.Forms.TabPage
    Friend WithEvents dgScanBuffers As System.Windows.Forms.DataGrid
    Friend WithEvents gbxSgraphs As OpenNETCF.Windows.Forms.GroupBox
    Friend WithEvents pbScanChart As System.Windows.Forms.PictureBox
    Friend WithEvents dgKinetics As System.Windows.Forms.DataGrid
    Friend WithEvents ckbxMin As System.Windows.Forms.CheckBox
    Friend WithEvents ckbxRatio As System.Windows.Forms.CheckBox
    Friend WithEvents ckbxMax As System.Windows.Forms.CheckBox
    Friend WithEvents miSetupSep As System.Windows.Forms.MenuItem
    Friend WithEvents ckbxNormDif As System.Windows.Forms.CheckBox
    Friend WithEvents ckbxExperimental As System.Windows.Forms.CheckBox
    Friend WithEvents ckbxDerivative As System.Windows.Forms.CheckBox
    Friend WithEvents ckbxIntegral As System.Windows.Forms.CheckBox
    Friend WithEvents btnEraseBuffers As System.Windows.Forms.Button
    Friend WithEvents ckbxAverage As System.Windows.Forms.CheckBox
    Friend WithEvents btnSaveIndices As System.Windows.Forms.Button
    Friend WithEvents btnIndexSetup As System.Windows.Forms.Button
    Friend WithEvents miFileSaveAll As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread through the message loop, so a handler
    ''' can use these controls directly without Invoke, but a slow handler freezes the form while it
    ''' runs.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents miFileSaveOne As System.Windows.Forms.MenuItem
    Friend WithEvents miProcessSep2 As System.Windows.Forms.MenuItem
    Friend WithEvents miProcessSep1 As System.Windows.Forms.MenuItem
    Friend WithEvents rbAbsorbance As System.Windows.Forms.RadioButton
    Friend WithEvents miProcessDerivative As System.Windows.Forms.MenuItem
    Friend WithEvents miProcessAverage As System.Windows.Forms.MenuItem
    Friend WithEvents miProcessTransform As System.Windows.Forms.MenuItem
    Friend WithEvents miProcessDivide As System.Windows.Forms.MenuItem
    Friend WithEvents miProcessMulti As System.Windows.Forms.MenuItem
    Friend WithEvents miProcessSubtract As System.Windows.Forms.MenuItem
    Friend WithEvents miProcessAdd As System.Windows.Forms.MenuItem
    Friend WithEvents miViewSep2 As System.Windows.Forms.MenuItem
    Friend WithEvents rbChBIndices As System.Windows.Forms.RadioButton
    Friend WithEvents miViewEraseCursor As System.Windows.Forms.MenuItem
    Friend WithEvents rbReflectance As System.Windows.Forms.RadioButton
    Friend WithEvents rbCh2 As System.Windows.Forms.RadioButton
    Friend WithEvents rbCh1 As System.Windows.Forms.RadioButton
    Friend WithEvents miIndices As System.Windows.Forms.MenuItem
    Friend WithEvents miViewSep1 As System.Windows.Forms.MenuItem
    Friend WithEvents miSystemParameters As System.Windows.Forms.MenuItem
    Friend WithEvents miFileSaveIndices As System.Windows.Forms.MenuItem
    Friend WithEvents rbReflIndices As System.Windows.Forms.RadioButton
    Friend WithEvents miScanSep As System.Windows.Forms.MenuItem
    Friend WithEvents miPreferences As System.Windows.Forms.MenuItem
    Friend WithEvents tlbrMain As System.Windows.Forms.ToolBar
    Friend WithEvents btnToggleRCF As System.Windows.Forms.Button
    Friend WithEvents btnToggleGraph As System.Windows.Forms.Button
    ''' <summary>
    ''' ToolBarButton has no Click event of its own; clicks on these three buttons arrive through
    ''' the ToolBar's ButtonClick event, whose arguments identify the button that was pressed.
    ''' </summary>
    Friend WithEvents tbbtnScan As System.Windows.Forms.ToolBarButton
    Friend WithEvents tbbtnDark As System.Windows.Forms.ToolBarButton
    Friend WithEvents tbbtnITime As System.Windows.Forms.ToolBarButton
    Friend WithEvents miPassThru As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' An ImageList supplies pictures by index; once it is assigned to a ToolBar's ImageList
    ''' property, each ToolBarButton's ImageIndex picks its image from this list.
    ''' </summary>
    Friend WithEvents ilToolBar As System.Windows.Forms.ImageList
    Friend WithEvents miBacklight As System.Windows.Forms.MenuItem
#End Region
End Class
End Namespace
