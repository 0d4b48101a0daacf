' Defines the fields and construction logic of a Windows Forms main window. It declares the menu
' items, toolbar buttons, tab pages, data grids, chart picture boxes, check boxes, radio buttons,
' timers and a SciCom GPS toolkit component, all as WithEvents fields so handler methods can
' attach through Handles clauses. The constructor lets InitializeComponent build the controls
' first, then paints both chart areas white. Dispose passes straight through to the base Form.
#Region " Imports "
Imports OpenNETCF.MSAccess
Imports SciCom.GPSToolKit
Imports System
#End Region



Namespace UsDcCfv1_6
Partial Public Class MainForm
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "


    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    ''' <summary>
    ''' Along with pbScanChart, this picture box is given a white background in the constructor, so
    ''' anything drawn on it appears over white rather than the default control colour.
    ''' </summary>
    Friend WithEvents pbKineticsChart As System.Windows.Forms.PictureBox
    ''' <summary>
    ''' Declared WithEvents, so the GPS component's events can be handled by methods with a Handles
    ''' clause on this field.
    ''' </summary>
    Friend WithEvents GpsToolKit1 As SciCom.GPSToolKit.GPSToolKit
    ''' <summary>
    ''' A form-level field, so its value persists between the methods that use it instead of being
    ''' reset per call as a local would be.
    ''' </summary>
    Dim i As Single ' incrementation variable
    ''' <summary>
    ''' Being unsigned, it cannot hold negative values; with VB's default overflow checking,
    ''' stepping it below zero raises an OverflowException instead of wrapping.
    ''' </summary>
    Dim j As UInt32 ' incrementation variable
    Friend WithEvents pbScanChart As System.Windows.Forms.PictureBox

    ''' <summary>
    ''' The base Form is constructed first, then InitializeComponent creates the controls; only
    ''' after that can the chart picture boxes be touched, because nothing else in this constructor
    ''' assigns them.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
        pbScanChart.BackColor = Color.White
        ' Both charts get the same white background, giving the scan and kinetics plots a uniform
        ' look whichever tab is shown.
        pbKineticsChart.BackColor = Color.White
    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The disposing flag is passed on unchanged, so the base Form decides whether managed
        ' resources are released.
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Main menu and its items; the mi prefix marks menu items, and the names show the nesting,
    ''' such as miFileRead and miFileSave under miFile.
    ''' </summary>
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
    ''' <summary>
    ''' Tab control that holds the four pages below, which pair buffer grids with graph views for
    ''' both scans and indices.
    ''' </summary>
    Friend WithEvents tcMain As System.Windows.Forms.TabControl
    Friend WithEvents tpScanBuffers As System.Windows.Forms.TabPage
    Friend WithEvents tpScanGraphs As System.Windows.Forms.TabPage
    Friend WithEvents tpIndexBuffers As System.Windows.Forms.TabPage
    Friend WithEvents tpIndexGraphs As System.Windows.Forms.TabPage
    Friend WithEvents dgScanBuffers As System.Windows.Forms.DataGrid
    Friend WithEvents tlbrMain As System.Windows.Forms.ToolBar
    Friend WithEvents tbbtnScan As System.Windows.Forms.ToolBarButton
    Friend WithEvents tbbtnDark As System.Windows.Forms.ToolBarButton
    Friend WithEvents tbbtnITime As System.Windows.Forms.ToolBarButton
    Friend WithEvents ilToolBar As System.Windows.Forms.ImageList
    Friend WithEvents btnToggleGraph As System.Windows.Forms.Button
    Friend WithEvents btnToggleRCF As System.Windows.Forms.Button
    Friend WithEvents miPreferences As System.Windows.Forms.MenuItem
    Friend WithEvents miSystemParameters As System.Windows.Forms.MenuItem
    Friend WithEvents miIndices As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' This group box comes from OpenNETCF.Windows.Forms, not System.Windows.Forms, so its members
    ''' follow that library's implementation.
    ''' </summary>
    Friend WithEvents gbxSgraphs As OpenNETCF.Windows.Forms.GroupBox
    Friend WithEvents rbCh1 As System.Windows.Forms.RadioButton
    Friend WithEvents rbCh2 As System.Windows.Forms.RadioButton
    Friend WithEvents rbReflectance As System.Windows.Forms.RadioButton
    Friend WithEvents rbAbsorbance As System.Windows.Forms.RadioButton
    ''' <summary>
    ''' A Windows Forms timer raises Tick on the UI thread, so its handlers can update controls
    ''' directly without marshalling.
    ''' </summary>
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents btnEraseBuffers As System.Windows.Forms.Button
    Friend WithEvents miBacklight As System.Windows.Forms.MenuItem
    Friend WithEvents miViewSep1 As System.Windows.Forms.MenuItem
    Friend WithEvents miScanSep As System.Windows.Forms.MenuItem
    Friend WithEvents miViewEraseCursor As System.Windows.Forms.MenuItem
    Friend WithEvents miViewSep2 As System.Windows.Forms.MenuItem
    Friend WithEvents miProcessAdd As System.Windows.Forms.MenuItem
    Friend WithEvents miProcessSubtract As System.Windows.Forms.MenuItem
    Friend WithEvents miProcessMulti As System.Windows.Forms.MenuItem
    Friend WithEvents miProcessDivide As System.Windows.Forms.MenuItem
    Friend WithEvents miProcessTransform As System.Windows.Forms.MenuItem
    Friend WithEvents miProcessAverage As System.Windows.Forms.MenuItem
    Friend WithEvents miProcessDerivative As System.Windows.Forms.MenuItem
    Friend WithEvents miProcessSep1 As System.Windows.Forms.MenuItem
    Friend WithEvents miProcessSep2 As System.Windows.Forms.MenuItem
    Friend WithEvents miFileSaveOne As System.Windows.Forms.MenuItem
    Friend WithEvents miFileSaveAll As System.Windows.Forms.MenuItem
    Friend WithEvents dgKinetics As System.Windows.Forms.DataGrid
    Friend WithEvents btnIndexSetup As System.Windows.Forms.Button
    Friend WithEvents btnSaveIndices As System.Windows.Forms.Button
    ''' <summary>
    ''' Check boxes that appear to select which index calculations apply; their states are
    ''' independent of each other, so several can be checked at once.
    ''' </summary>
    Friend WithEvents ckbxAverage As System.Windows.Forms.CheckBox
    Friend WithEvents ckbxIntegral As System.Windows.Forms.CheckBox
    Friend WithEvents ckbxDerivative As System.Windows.Forms.CheckBox
    Friend WithEvents ckbxExperimental As System.Windows.Forms.CheckBox
    Friend WithEvents ckbxNormDif As System.Windows.Forms.CheckBox
    Friend WithEvents ckbxRatio As System.Windows.Forms.CheckBox
    Friend WithEvents ckbxMin As System.Windows.Forms.CheckBox
    Friend WithEvents ckbxMax As System.Windows.Forms.CheckBox
    Friend WithEvents rbChBIndices As System.Windows.Forms.RadioButton
    Friend WithEvents rbReflIndices As System.Windows.Forms.RadioButton
    Friend WithEvents miFileSaveIndices As System.Windows.Forms.MenuItem
    Friend WithEvents miSetupSep As System.Windows.Forms.MenuItem
    Friend WithEvents miPassThru As System.Windows.Forms.MenuItem
    ''' <summary>
    ''' A second UI-thread timer, separate from Timer1, so each can run on its own interval and be
    ''' enabled or stopped independently.
    ''' </summary>
    Friend WithEvents TimerAltSerial As System.Windows.Forms.Timer

#End Region


End Class
End Namespace
