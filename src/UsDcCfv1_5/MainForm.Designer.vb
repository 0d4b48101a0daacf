Imports UsDcCfv1_5
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices

Namespace UsDcCfv1_5
Partial Public Class MainForm
    Inherits Form

#Region " Windows Form Designer generated code "

    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(MainForm))
        Me.menuMain = New System.Windows.Forms.MainMenu()
        Me.miFile = New System.Windows.Forms.MenuItem()
        Me.miFileRead = New System.Windows.Forms.MenuItem()
        Me.miFileSave = New System.Windows.Forms.MenuItem()
        Me.miFileSaveOne = New System.Windows.Forms.MenuItem()
        Me.miFileSaveAll = New System.Windows.Forms.MenuItem()
        Me.miFileProcess = New System.Windows.Forms.MenuItem()
        Me.miProcessAdd = New System.Windows.Forms.MenuItem()
        Me.miProcessSubtract = New System.Windows.Forms.MenuItem()
        Me.miProcessMulti = New System.Windows.Forms.MenuItem()
        Me.miProcessDivide = New System.Windows.Forms.MenuItem()
        Me.miProcessTransform = New System.Windows.Forms.MenuItem()
        Me.miProcessSep1 = New System.Windows.Forms.MenuItem()
        Me.miProcessAverage = New System.Windows.Forms.MenuItem()
        Me.miProcessSep2 = New System.Windows.Forms.MenuItem()
        Me.miProcessDerivative = New System.Windows.Forms.MenuItem()
        Me.miFileSaveIndices = New System.Windows.Forms.MenuItem()
        Me.miFileExit = New System.Windows.Forms.MenuItem()
        Me.miExecute = New System.Windows.Forms.MenuItem()
        Me.miExecuteScan = New System.Windows.Forms.MenuItem()
        Me.miExecuteDark = New System.Windows.Forms.MenuItem()
        Me.miScanSep = New System.Windows.Forms.MenuItem()
        Me.miExecuteITime = New System.Windows.Forms.MenuItem()
        Me.miView = New System.Windows.Forms.MenuItem()
        Me.miViewScanBuffers = New System.Windows.Forms.MenuItem()
        Me.miViewScanGraphs = New System.Windows.Forms.MenuItem()
        Me.miViewIndexBuffers = New System.Windows.Forms.MenuItem()
        Me.miViewIndexGraphs = New System.Windows.Forms.MenuItem()
        Me.miViewSep1 = New System.Windows.Forms.MenuItem()
        Me.miViewEraseCursor = New System.Windows.Forms.MenuItem()
        Me.miViewSep2 = New System.Windows.Forms.MenuItem()
        Me.miBacklight = New System.Windows.Forms.MenuItem()
        Me.miSetup = New System.Windows.Forms.MenuItem()
        Me.miPreferences = New System.Windows.Forms.MenuItem()
        Me.miSystemParameters = New System.Windows.Forms.MenuItem()
        Me.miIndices = New System.Windows.Forms.MenuItem()
        Me.miHelp = New System.Windows.Forms.MenuItem()
        Me.miHelpContents = New System.Windows.Forms.MenuItem()
        Me.miHelpAbout = New System.Windows.Forms.MenuItem()
        Me.sbMain = New System.Windows.Forms.StatusBar()
        Me.tcMain = New System.Windows.Forms.TabControl()
        Me.tpScanBuffers = New System.Windows.Forms.TabPage()
        Me.dgScanBuffers = New System.Windows.Forms.DataGrid()
        Me.btnToggleRCF = New System.Windows.Forms.Button()
        Me.btnToggleGraph = New System.Windows.Forms.Button()
        Me.btnEraseBuffers = New System.Windows.Forms.Button()
        Me.tpScanGraphs = New System.Windows.Forms.TabPage()
        Me.pbScanChart = New System.Windows.Forms.PictureBox()
        Me.gbxSgraphs = New OpenNETCF.Windows.Forms.GroupBox()
        Me.rbCh1 = New System.Windows.Forms.RadioButton()
        Me.rbCh2 = New System.Windows.Forms.RadioButton()
        Me.rbReflectance = New System.Windows.Forms.RadioButton()
        Me.rbAbsorbance = New System.Windows.Forms.RadioButton()
        Me.tpIndexBuffers = New System.Windows.Forms.TabPage()
        Me.btnSaveIndices = New System.Windows.Forms.Button()
        Me.btnIndexSetup = New System.Windows.Forms.Button()
        Me.rbChBIndices = New System.Windows.Forms.RadioButton()
        Me.rbReflIndices = New System.Windows.Forms.RadioButton()
        Me.dgKinetics = New System.Windows.Forms.DataGrid()
        Me.tpIndexGraphs = New System.Windows.Forms.TabPage()
        Me.ckbxRatio = New System.Windows.Forms.CheckBox()
        Me.ckbxNormDif = New System.Windows.Forms.CheckBox()
        Me.ckbxExperimental = New System.Windows.Forms.CheckBox()
        Me.ckbxDerivative = New System.Windows.Forms.CheckBox()
        Me.ckbxIntegral = New System.Windows.Forms.CheckBox()
        Me.ckbxAverage = New System.Windows.Forms.CheckBox()
        Me.ckbxMax = New System.Windows.Forms.CheckBox()
        Me.ckbxMin = New System.Windows.Forms.CheckBox()
        Me.pbKineticsChart = New System.Windows.Forms.PictureBox()
        Me.tlbrMain = New System.Windows.Forms.ToolBar()
        Me.tbbtnScan = New System.Windows.Forms.ToolBarButton()
        Me.tbbtnDark = New System.Windows.Forms.ToolBarButton()
        Me.tbbtnITime = New System.Windows.Forms.ToolBarButton()
        Me.ilToolBar = New System.Windows.Forms.ImageList()
        Me.Timer1 = New System.Windows.Forms.Timer()
        Me.miSetupSep = New System.Windows.Forms.MenuItem()
        Me.miPassThru = New System.Windows.Forms.MenuItem()
        Me.menuMain.MenuItems.Add(Me.miFile)
        Me.menuMain.MenuItems.Add(Me.miExecute)
        Me.menuMain.MenuItems.Add(Me.miView)
        Me.menuMain.MenuItems.Add(Me.miSetup)
        Me.menuMain.MenuItems.Add(Me.miHelp)
        Me.miFile.MenuItems.Add(Me.miFileRead)
        Me.miFile.MenuItems.Add(Me.miFileSave)
        Me.miFile.MenuItems.Add(Me.miFileProcess)
        Me.miFile.MenuItems.Add(Me.miFileSaveIndices)
        Me.miFile.MenuItems.Add(Me.miFileExit)
        Me.miFile.Text = "File"
        Me.miFileRead.Text = "Read Data..."
        Me.miFileSave.MenuItems.Add(Me.miFileSaveOne)
        Me.miFileSave.MenuItems.Add(Me.miFileSaveAll)
        Me.miFileSave.Text = "Save Data"
        Me.miFileSaveOne.Text = "Current Buffer..."
        Me.miFileSaveAll.Text = "All Buffers..."
        Me.miFileProcess.MenuItems.Add(Me.miProcessAdd)
        Me.miFileProcess.MenuItems.Add(Me.miProcessSubtract)
        Me.miFileProcess.MenuItems.Add(Me.miProcessMulti)
        Me.miFileProcess.MenuItems.Add(Me.miProcessDivide)
        Me.miFileProcess.MenuItems.Add(Me.miProcessTransform)
        Me.miFileProcess.MenuItems.Add(Me.miProcessSep1)
        Me.miFileProcess.MenuItems.Add(Me.miProcessAverage)
        Me.miFileProcess.MenuItems.Add(Me.miProcessSep2)
        Me.miFileProcess.MenuItems.Add(Me.miProcessDerivative)
        Me.miFileProcess.Text = "Process Data"
        Me.miProcessAdd.Text = "Add..."
        Me.miProcessSubtract.Text = "Subtract..."
        Me.miProcessMulti.Text = "Multiply..."
        Me.miProcessDivide.Text = "Divide..."
        Me.miProcessTransform.Text = "Transform..."
        Me.miProcessSep1.Text = "-"
        Me.miProcessAverage.Text = "Average..."
        Me.miProcessSep2.Text = "-"
        Me.miProcessDerivative.Text = "Derivative"
        Me.miFileSaveIndices.Text = "Save Indices"
        Me.miFileExit.Text = "Exit"
        Me.miExecute.MenuItems.Add(Me.miExecuteScan)
        Me.miExecute.MenuItems.Add(Me.miExecuteDark)
        Me.miExecute.MenuItems.Add(Me.miScanSep)
        Me.miExecute.MenuItems.Add(Me.miExecuteITime)
        Me.miExecute.Text = "Scanning"
        Me.miExecuteScan.Text = "Do Scan/Toggle AutoScan On/Off"
        Me.miExecuteDark.Text = "Dark Scan"
        Me.miScanSep.Text = "-"
        Me.miExecuteITime.Text = "Optimize Scan Integration"
        Me.miView.MenuItems.Add(Me.miViewScanBuffers)
        Me.miView.MenuItems.Add(Me.miViewScanGraphs)
        Me.miView.MenuItems.Add(Me.miViewIndexBuffers)
        Me.miView.MenuItems.Add(Me.miViewIndexGraphs)
        Me.miView.MenuItems.Add(Me.miViewSep1)
        Me.miView.MenuItems.Add(Me.miViewEraseCursor)
        Me.miView.MenuItems.Add(Me.miViewSep2)
        Me.miView.MenuItems.Add(Me.miBacklight)
        Me.miView.Text = "View"
        Me.miViewScanBuffers.Text = "Scan Buffers"
        Me.miViewScanGraphs.Text = "Scan Graphs"
        Me.miViewIndexBuffers.Text = "Index Buffers"
        Me.miViewIndexGraphs.Text = "Index Graphs"
        Me.miViewSep1.Text = "-"
        Me.miViewEraseCursor.Text = "Erase Graph Cursor"
        Me.miViewSep2.Text = "-"
        Me.miBacklight.Checked = True
        Me.miBacklight.Text = "BackLight"
        Me.miSetup.MenuItems.Add(Me.miPreferences)
        Me.miSetup.MenuItems.Add(Me.miSystemParameters)
        Me.miSetup.MenuItems.Add(Me.miIndices)
        Me.miSetup.MenuItems.Add(Me.miSetupSep)
        Me.miSetup.MenuItems.Add(Me.miPassThru)
        Me.miSetup.Text = "Setup"
        Me.miPreferences.Text = "Scan Preferences..."
        Me.miSystemParameters.Text = "System Parameters..."
        Me.miIndices.Text = "Indices..."
        Me.miHelp.MenuItems.Add(Me.miHelpContents)
        Me.miHelp.MenuItems.Add(Me.miHelpAbout)
        Me.miHelp.Text = "Help"
        Me.miHelpContents.Text = "Contents"
        Me.miHelpAbout.Text = "About"
        Me.sbMain.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.sbMain.Location = New System.Drawing.Point(0, 507)
        Me.sbMain.Size = New System.Drawing.Size(634, 24)
        Me.sbMain.Text = "default text"
        Me.tcMain.Controls.Add(Me.tpScanBuffers)
        Me.tcMain.Controls.Add(Me.tpScanGraphs)
        Me.tcMain.Controls.Add(Me.tpIndexBuffers)
        Me.tcMain.Controls.Add(Me.tpIndexGraphs)
        Me.tcMain.Location = New System.Drawing.Point(0, 24)
        Me.tcMain.SelectedIndex = 0
        Me.tcMain.Size = New System.Drawing.Size(632, 368)
        Me.tpScanBuffers.Controls.Add(Me.dgScanBuffers)
        Me.tpScanBuffers.Controls.Add(Me.btnToggleRCF)
        Me.tpScanBuffers.Controls.Add(Me.btnToggleGraph)
        Me.tpScanBuffers.Controls.Add(Me.btnEraseBuffers)
        Me.tpScanBuffers.Location = New System.Drawing.Point(4, 22)
        Me.tpScanBuffers.Size = New System.Drawing.Size(624, 342)
        Me.tpScanBuffers.Text = "Scan Buffers(4)"
        Me.dgScanBuffers.Location = New System.Drawing.Point(8, 8)
        Me.dgScanBuffers.Size = New System.Drawing.Size(608, 300)
        Me.dgScanBuffers.Text = "DataGrid1"
        Me.btnToggleRCF.Location = New System.Drawing.Point(16, 320)
        Me.btnToggleRCF.Size = New System.Drawing.Size(80, 20)
        Me.btnToggleRCF.Text = "Toggle RCF"
        Me.btnToggleGraph.Location = New System.Drawing.Point(112, 320)
        Me.btnToggleGraph.Size = New System.Drawing.Size(112, 20)
        Me.btnToggleGraph.Text = "Toggle Graph (8)"
        Me.btnEraseBuffers.Location = New System.Drawing.Point(504, 320)
        Me.btnEraseBuffers.Size = New System.Drawing.Size(104, 20)
        Me.btnEraseBuffers.Text = "Erase Buffers..."
        Me.tpScanGraphs.Controls.Add(Me.pbScanChart)
        Me.tpScanGraphs.Controls.Add(Me.gbxSgraphs)
        Me.tpScanGraphs.Location = New System.Drawing.Point(4, 22)
        Me.tpScanGraphs.Size = New System.Drawing.Size(624, 342)
        Me.tpScanGraphs.Text = "Scan Graphs(5)"
        Me.pbScanChart.Location = New System.Drawing.Point(8, 8)
        Me.pbScanChart.Size = New System.Drawing.Size(608, 304)
        Me.pbScanChart.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.gbxSgraphs.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.gbxSgraphs.Controls.Add(Me.rbCh1)
        Me.gbxSgraphs.Controls.Add(Me.rbCh2)
        Me.gbxSgraphs.Controls.Add(Me.rbReflectance)
        Me.gbxSgraphs.Controls.Add(Me.rbAbsorbance)
        Me.gbxSgraphs.Location = New System.Drawing.Point(8, 312)
        Me.gbxSgraphs.Size = New System.Drawing.Size(608, 32)
        Me.rbCh1.Location = New System.Drawing.Point(8, 8)
        Me.rbCh1.Size = New System.Drawing.Size(64, 20)
        Me.rbCh1.Text = "Ch A"
        Me.rbCh2.Location = New System.Drawing.Point(80, 8)
        Me.rbCh2.Size = New System.Drawing.Size(56, 20)
        Me.rbCh2.Text = "Ch B"
        Me.rbReflectance.Location = New System.Drawing.Point(144, 8)
        Me.rbReflectance.Text = "Reflectance"
        Me.rbAbsorbance.Location = New System.Drawing.Point(256, 8)
        Me.rbAbsorbance.Text = "Absorbance"
        Me.tpIndexBuffers.Controls.Add(Me.btnSaveIndices)
        Me.tpIndexBuffers.Controls.Add(Me.btnIndexSetup)
        Me.tpIndexBuffers.Controls.Add(Me.rbChBIndices)
        Me.tpIndexBuffers.Controls.Add(Me.rbReflIndices)
        Me.tpIndexBuffers.Controls.Add(Me.dgKinetics)
        Me.tpIndexBuffers.Location = New System.Drawing.Point(4, 22)
        Me.tpIndexBuffers.Size = New System.Drawing.Size(624, 342)
        Me.tpIndexBuffers.Text = "Index Buffers(6)"
        Me.btnSaveIndices.Location = New System.Drawing.Point(24, 320)
        Me.btnSaveIndices.Size = New System.Drawing.Size(112, 20)
        Me.btnSaveIndices.Text = "Save Indices"
        Me.btnIndexSetup.Location = New System.Drawing.Point(168, 320)
        Me.btnIndexSetup.Size = New System.Drawing.Size(104, 20)
        Me.btnIndexSetup.Text = "Setup Indices..."
        Me.rbChBIndices.Location = New System.Drawing.Point(320, 320)
        Me.rbChBIndices.Size = New System.Drawing.Size(128, 20)
        Me.rbChBIndices.Text = "compute for Ch B"
        Me.rbReflIndices.Location = New System.Drawing.Point(456, 320)
        Me.rbReflIndices.Size = New System.Drawing.Size(160, 20)
        Me.rbReflIndices.Text = "compute for reflectance"
        Me.dgKinetics.Location = New System.Drawing.Point(8, 8)
        Me.dgKinetics.Size = New System.Drawing.Size(608, 300)
        Me.dgKinetics.Text = "DataGrid1"
        Me.tpIndexGraphs.Controls.Add(Me.ckbxRatio)
        Me.tpIndexGraphs.Controls.Add(Me.ckbxNormDif)
        Me.tpIndexGraphs.Controls.Add(Me.ckbxExperimental)
        Me.tpIndexGraphs.Controls.Add(Me.ckbxDerivative)
        Me.tpIndexGraphs.Controls.Add(Me.ckbxIntegral)
        Me.tpIndexGraphs.Controls.Add(Me.ckbxAverage)
        Me.tpIndexGraphs.Controls.Add(Me.ckbxMax)
        Me.tpIndexGraphs.Controls.Add(Me.ckbxMin)
        Me.tpIndexGraphs.Controls.Add(Me.pbKineticsChart)
        Me.tpIndexGraphs.Location = New System.Drawing.Point(4, 22)
        Me.tpIndexGraphs.Size = New System.Drawing.Size(624, 342)
        Me.tpIndexGraphs.Text = "Index Graphs(7)"
        Me.ckbxRatio.Location = New System.Drawing.Point(48, 320)
        Me.ckbxRatio.Size = New System.Drawing.Size(56, 20)
        Me.ckbxRatio.Text = "Ratio"
        Me.ckbxNormDif.Location = New System.Drawing.Point(104, 320)
        Me.ckbxNormDif.Size = New System.Drawing.Size(80, 20)
        Me.ckbxNormDif.Text = "Norm Diff"
        Me.ckbxExperimental.Location = New System.Drawing.Point(184, 320)
        Me.ckbxExperimental.Size = New System.Drawing.Size(96, 20)
        Me.ckbxExperimental.Text = "Experimental"
        Me.ckbxDerivative.Location = New System.Drawing.Point(280, 320)
        Me.ckbxDerivative.Size = New System.Drawing.Size(80, 20)
        Me.ckbxDerivative.Text = "Derivative"
        Me.ckbxIntegral.Location = New System.Drawing.Point(360, 320)
        Me.ckbxIntegral.Size = New System.Drawing.Size(72, 20)
        Me.ckbxIntegral.Text = "Integral"
        Me.ckbxAverage.Location = New System.Drawing.Point(432, 320)
        Me.ckbxAverage.Size = New System.Drawing.Size(72, 20)
        Me.ckbxAverage.Text = "Average"
        Me.ckbxMax.Location = New System.Drawing.Point(504, 320)
        Me.ckbxMax.Size = New System.Drawing.Size(56, 20)
        Me.ckbxMax.Text = "Max"
        Me.ckbxMin.Location = New System.Drawing.Point(560, 320)
        Me.ckbxMin.Size = New System.Drawing.Size(56, 20)
        Me.ckbxMin.Text = "Min"
        Me.pbKineticsChart.Location = New System.Drawing.Point(8, 8)
        Me.pbKineticsChart.Size = New System.Drawing.Size(608, 304)
        Me.pbKineticsChart.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.tlbrMain.Buttons.Add(Me.tbbtnScan)
        Me.tlbrMain.Buttons.Add(Me.tbbtnDark)
        Me.tlbrMain.Buttons.Add(Me.tbbtnITime)
        Me.tlbrMain.ImageList = Me.ilToolBar
        Me.tbbtnScan.ImageIndex = 0
        Me.tbbtnDark.ImageIndex = 1
        Me.tbbtnITime.ImageIndex = 2
        Me.ilToolBar.Images.Add(CType(resources.GetObject("resource"), System.Drawing.Image))
        Me.ilToolBar.Images.Add(CType(resources.GetObject("resource1"), System.Drawing.Image))
        Me.ilToolBar.Images.Add(CType(resources.GetObject("resource2"), System.Drawing.Image))
        Me.ilToolBar.ImageSize = New System.Drawing.Size(48, 16)
        Me.miSetupSep.Text = "-"
        Me.miPassThru.Text = "Allow External Control..."
        Me.ClientSize = New System.Drawing.Size(634, 531)
        Me.Controls.Add(Me.sbMain)
        Me.Controls.Add(Me.tcMain)
        Me.Controls.Add(Me.tlbrMain)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Menu = Me.menuMain
        Me.MinimizeBox = False
        Me.Text = "UniSpec-DC_NETCF"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
    End Sub

#End Region

    Shared Sub Main()

        Try

            ' The named event is the single-instance guard: a second launch opens the same object
            ' and sees error 183 instead of starting another window.
            gEventHandle = Bitsy.CreateEvent(IntPtr.Zero, 0, 0, "PelreZoUniSpec")

            ' You can call GetLastError directly after calling 
            ' CreateEvent or use Marshal.GetLastWin32Error instead 
            Dim errorValue As Integer = Marshal.GetLastWin32Error()

            'if handle null, error
            If gEventHandle.Equals(System.IntPtr.Zero) Then
                MsgBox("Please report to PelreZo Error= failed to create OS event object.", MsgBoxStyle.Critical, "UniSpec")

            ElseIf (errorValue = 183) Then ' an event with the same name exists already
                MsgBox("UniSpec is already running. Please use TaskBar to activate.", MsgBoxStyle.Information, "UniSpec")
            Else
                gMainForm = New MainForm      'Create the MainForm in the Global Object 
                'launch the winds loop
                Application.Run(gMainForm)    'Set main as our new MainForm
            End If


        Catch ex As Exception 'unhandled exceptions only seem to go here for now
            MsgBox("Please report to PelreZo Unhandled exception= " & ex.Message, MsgBoxStyle.Critical, "UniSpec")
            ' gMainForm is Nothing if the failure came before the form was built.
            If Not IsNothing(gMainForm) Then
                FILEUTIL.DebugLogWriteLineTS("MainForm.Main: " & ex.Message, ETrace.eNone)
                gMainForm.Close()
                gMainForm.Dispose()
            End If
            'drops to finally, real exit on closing dialog
        Finally ' (this always executes, will close after msgbox unless other threads still open causing gui to wait)
            ' Released only after Application.Run returns, so the name stays held while the window
            ' is open.
            If Not gEventHandle.Equals(System.IntPtr.Zero) Then
                Bitsy.CloseHandle(gEventHandle)
            End If
        End Try

    End Sub

    Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
        MyBase.OnResize(e)
        Dim tcrect As System.Drawing.Rectangle = Me.tcMain.Bounds
        Dim sbRect As System.Drawing.Rectangle = Me.sbMain.Bounds
        Dim sbOldTop As Int16 = Me.sbMain.Top
        ' Tabs stretch down to the status bar's top; with the designer layout that is 507 - 24 =
        ' 483 pixels.
        tcrect.Height = Me.sbMain.Top - Me.tcMain.Top
        Me.tcMain.Bounds = tcrect
    End Sub

End Class
End Namespace
