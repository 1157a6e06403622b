Partial Class importProfiles
    Inherits System.Windows.Forms.Form

    'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
    'Elle peut être modifiée à l'aide du Concepteur Windows Form.  
    'Ne la modifiez pas à l'aide de l'éditeur de code.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(importProfiles))
        btnImportRoot = New Button()
        picProfiles = New PictureBox()
        picVisu3d = New PictureBox()
        btnExportGcode = New Button()
        txtStats = New TextBox()
        clistGcode = New CheckedListBox()
        MenuStrip1 = New MenuStrip()
        MenuFile = New ToolStripMenuItem()
        Open = New ToolStripMenuItem()
        SAVE = New ToolStripMenuItem()
        ClearProfiles = New ToolStripMenuItem()
        MenuTools = New ToolStripMenuItem()
        DatToDxfPoly = New ToolStripMenuItem()
        DatToDxfPolyHD = New ToolStripMenuItem()
        DatToDatHD = New ToolStripMenuItem()
        DatToDxfSpline = New ToolStripMenuItem()
        calibrateKerf = New ToolStripMenuItem()
        DeltaWingFromLE = New ToolStripMenuItem()
        MenuHelp = New ToolStripMenuItem()
        About = New ToolStripMenuItem()
        Language = New ToolStripMenuItem()
        pnlControls = New Panel()
        Panel3 = New Panel()
        Label21 = New Label()
        txtExitLength = New TextBox()
        Label20 = New Label()
        txtEntryLength = New TextBox()
        Label19 = New Label()
        txtExitAngle = New TextBox()
        Label18 = New Label()
        txtEntryAngle = New TextBox()
        Label17 = New Label()
        txtSafety = New TextBox()
        btnPlay = New Button()
        txtFeedRate = New TextBox()
        Panel4 = New Panel()
        Label16 = New Label()
        txtTemperature = New TextBox()
        Label15 = New Label()
        txtWireLength = New TextBox()
        Label14 = New Label()
        txtStockRLMargin = New TextBox()
        txtRightkerf = New TextBox()
        txtLeftkerf = New TextBox()
        Label10 = New Label()
        Label11 = New Label()
        Label9 = New Label()
        Label1 = New Label()
        txtStockWidth = New TextBox()
        Label5 = New Label()
        txtStockHeight = New TextBox()
        txtBottomMargin = New TextBox()
        Label6 = New Label()
        Label8 = New Label()
        btnFlipY = New Button()
        btnFlipX = New Button()
        TrackBar1 = New TrackBar()
        btnImportTip = New Button()
        txtWingLength = New TextBox()
        txtDihedral = New TextBox()
        txtBackSweep = New TextBox()
        Label2 = New Label()
        Label3 = New Label()
        Label4 = New Label()
        clFlip = New CheckedListBox()
        Panel1 = New Panel()
        Label7 = New Label()
        btTipToRoot = New Button()
        btLockStock = New Button()
        Label12 = New Label()
        Label13 = New Label()
        txtRootChord = New TextBox()
        txtTipChord = New TextBox()
        Panel2 = New Panel()
        Label24 = New Label()
        txtRootWashout = New TextBox()
        Label23 = New Label()
        txtTipWashout = New TextBox()
        Label22 = New Label()
        btFind = New Button()
        Panel5 = New Panel()
        ToolTip1 = New ToolTip(components)
        Panel6 = New Panel()
        Label25 = New Label()
        CType(picProfiles, ComponentModel.ISupportInitialize).BeginInit()
        CType(picVisu3d, ComponentModel.ISupportInitialize).BeginInit()
        MenuStrip1.SuspendLayout()
        pnlControls.SuspendLayout()
        Panel3.SuspendLayout()
        Panel4.SuspendLayout()
        CType(TrackBar1, ComponentModel.ISupportInitialize).BeginInit()
        Panel1.SuspendLayout()
        Panel2.SuspendLayout()
        Panel5.SuspendLayout()
        Panel6.SuspendLayout()
        SuspendLayout()
        ' 
        ' btnImportRoot
        ' 
        resources.ApplyResources(btnImportRoot, "btnImportRoot")
        btnImportRoot.Name = "btnImportRoot"
        btnImportRoot.UseVisualStyleBackColor = True
        ' 
        ' picProfiles
        ' 
        resources.ApplyResources(picProfiles, "picProfiles")
        picProfiles.BackColor = Color.Black
        picProfiles.Name = "picProfiles"
        picProfiles.TabStop = False
        ' 
        ' picVisu3d
        ' 
        resources.ApplyResources(picVisu3d, "picVisu3d")
        picVisu3d.BackColor = Color.FromArgb(CByte(30), CByte(30), CByte(30))
        picVisu3d.Name = "picVisu3d"
        picVisu3d.TabStop = False
        ' 
        ' btnExportGcode
        ' 
        resources.ApplyResources(btnExportGcode, "btnExportGcode")
        btnExportGcode.Name = "btnExportGcode"
        ' 
        ' txtStats
        ' 
        resources.ApplyResources(txtStats, "txtStats")
        txtStats.Name = "txtStats"
        ' 
        ' clistGcode
        ' 
        clistGcode.CheckOnClick = True
        clistGcode.FormattingEnabled = True
        clistGcode.Items.AddRange(New Object() {resources.GetString("clistGcode.Items"), resources.GetString("clistGcode.Items1"), resources.GetString("clistGcode.Items2")})
        resources.ApplyResources(clistGcode, "clistGcode")
        clistGcode.Name = "clistGcode"
        ' 
        ' MenuStrip1
        ' 
        MenuStrip1.Items.AddRange(New ToolStripItem() {MenuFile, MenuTools, MenuHelp})
        resources.ApplyResources(MenuStrip1, "MenuStrip1")
        MenuStrip1.Name = "MenuStrip1"
        ' 
        ' MenuFile
        ' 
        MenuFile.DropDownItems.AddRange(New ToolStripItem() {Open, SAVE, ClearProfiles})
        MenuFile.Name = "MenuFile"
        resources.ApplyResources(MenuFile, "MenuFile")
        ' 
        ' Open
        ' 
        Open.Name = "Open"
        resources.ApplyResources(Open, "Open")
        ' 
        ' SAVE
        ' 
        SAVE.Name = "SAVE"
        resources.ApplyResources(SAVE, "SAVE")
        ' 
        ' ClearProfiles
        ' 
        ClearProfiles.Name = "ClearProfiles"
        resources.ApplyResources(ClearProfiles, "ClearProfiles")
        ' 
        ' MenuTools
        ' 
        MenuTools.DropDownItems.AddRange(New ToolStripItem() {DatToDxfPoly, DatToDxfPolyHD, DatToDatHD, DatToDxfSpline, calibrateKerf, DeltaWingFromLE})
        MenuTools.Name = "MenuTools"
        resources.ApplyResources(MenuTools, "MenuTools")
        ' 
        ' DatToDxfPoly
        ' 
        DatToDxfPoly.Name = "DatToDxfPoly"
        resources.ApplyResources(DatToDxfPoly, "DatToDxfPoly")
        ' 
        ' DatToDxfPolyHD
        ' 
        DatToDxfPolyHD.Name = "DatToDxfPolyHD"
        resources.ApplyResources(DatToDxfPolyHD, "DatToDxfPolyHD")
        ' 
        ' DatToDatHD
        ' 
        DatToDatHD.Name = "DatToDatHD"
        resources.ApplyResources(DatToDatHD, "DatToDatHD")
        ' 
        ' DatToDxfSpline
        ' 
        DatToDxfSpline.Name = "DatToDxfSpline"
        resources.ApplyResources(DatToDxfSpline, "DatToDxfSpline")
        ' 
        ' calibrateKerf
        ' 
        calibrateKerf.Name = "calibrateKerf"
        resources.ApplyResources(calibrateKerf, "calibrateKerf")
        ' 
        ' DeltaWingFromLE
        ' 
        DeltaWingFromLE.Name = "DeltaWingFromLE"
        DeltaWingFromLE.Text = My.Resources.Resource.DeltaWingFromLE
        ' 
        ' MenuHelp
        ' 
        MenuHelp.DropDownItems.AddRange(New ToolStripItem() {About, Language})
        MenuHelp.Name = "MenuHelp"
        resources.ApplyResources(MenuHelp, "MenuHelp")
        ' 
        ' About
        ' 
        About.Name = "About"
        resources.ApplyResources(About, "About")
        ' 
        ' Language
        ' 
        Language.Name = "Language"
        resources.ApplyResources(Language, "Language")
        ' 
        ' pnlControls
        ' 
        resources.ApplyResources(pnlControls, "pnlControls")
        pnlControls.Controls.Add(Panel3)
        pnlControls.Controls.Add(txtSafety)
        pnlControls.Controls.Add(btnPlay)
        pnlControls.Controls.Add(txtFeedRate)
        pnlControls.Controls.Add(clistGcode)
        pnlControls.Controls.Add(btnExportGcode)
        pnlControls.Controls.Add(Panel4)
        pnlControls.Name = "pnlControls"
        ' 
        ' Panel3
        ' 
        Panel3.BorderStyle = BorderStyle.FixedSingle
        Panel3.Controls.Add(Label21)
        Panel3.Controls.Add(txtExitLength)
        Panel3.Controls.Add(Label20)
        Panel3.Controls.Add(txtEntryLength)
        Panel3.Controls.Add(Label19)
        Panel3.Controls.Add(txtExitAngle)
        Panel3.Controls.Add(Label18)
        Panel3.Controls.Add(txtEntryAngle)
        Panel3.Controls.Add(Label17)
        resources.ApplyResources(Panel3, "Panel3")
        Panel3.Name = "Panel3"
        ' 
        ' Label21
        ' 
        resources.ApplyResources(Label21, "Label21")
        Label21.Name = "Label21"
        ' 
        ' txtExitLength
        ' 
        resources.ApplyResources(txtExitLength, "txtExitLength")
        txtExitLength.Name = "txtExitLength"
        ' 
        ' Label20
        ' 
        resources.ApplyResources(Label20, "Label20")
        Label20.Name = "Label20"
        ' 
        ' txtEntryLength
        ' 
        resources.ApplyResources(txtEntryLength, "txtEntryLength")
        txtEntryLength.Name = "txtEntryLength"
        ' 
        ' Label19
        ' 
        resources.ApplyResources(Label19, "Label19")
        Label19.Name = "Label19"
        ' 
        ' txtExitAngle
        ' 
        resources.ApplyResources(txtExitAngle, "txtExitAngle")
        txtExitAngle.Name = "txtExitAngle"
        ' 
        ' Label18
        ' 
        resources.ApplyResources(Label18, "Label18")
        Label18.Name = "Label18"
        ' 
        ' txtEntryAngle
        ' 
        resources.ApplyResources(txtEntryAngle, "txtEntryAngle")
        txtEntryAngle.Name = "txtEntryAngle"
        ' 
        ' Label17
        ' 
        resources.ApplyResources(Label17, "Label17")
        Label17.Name = "Label17"
        ' 
        ' txtSafety
        ' 
        resources.ApplyResources(txtSafety, "txtSafety")
        txtSafety.Name = "txtSafety"
        ' 
        ' btnPlay
        ' 
        resources.ApplyResources(btnPlay, "btnPlay")
        btnPlay.Name = "btnPlay"
        btnPlay.UseVisualStyleBackColor = True
        ' 
        ' txtFeedRate
        ' 
        resources.ApplyResources(txtFeedRate, "txtFeedRate")
        txtFeedRate.Name = "txtFeedRate"
        ' 
        ' Panel4
        ' 
        Panel4.BorderStyle = BorderStyle.FixedSingle
        Panel4.Controls.Add(Label16)
        Panel4.Controls.Add(txtTemperature)
        Panel4.Controls.Add(Label15)
        Panel4.Controls.Add(txtWireLength)
        Panel4.Controls.Add(Label14)
        Panel4.Controls.Add(txtStockRLMargin)
        Panel4.Controls.Add(txtRightkerf)
        Panel4.Controls.Add(txtLeftkerf)
        Panel4.Controls.Add(Label10)
        Panel4.Controls.Add(Label11)
        Panel4.Controls.Add(Label9)
        Panel4.Controls.Add(Label1)
        Panel4.Controls.Add(txtStockWidth)
        Panel4.Controls.Add(Label5)
        Panel4.Controls.Add(txtStockHeight)
        Panel4.Controls.Add(txtBottomMargin)
        Panel4.Controls.Add(Label6)
        Panel4.Controls.Add(Label8)
        resources.ApplyResources(Panel4, "Panel4")
        Panel4.Name = "Panel4"
        ' 
        ' Label16
        ' 
        resources.ApplyResources(Label16, "Label16")
        Label16.Name = "Label16"
        ' 
        ' txtTemperature
        ' 
        resources.ApplyResources(txtTemperature, "txtTemperature")
        txtTemperature.Name = "txtTemperature"
        ' 
        ' Label15
        ' 
        resources.ApplyResources(Label15, "Label15")
        Label15.Name = "Label15"
        ' 
        ' txtWireLength
        ' 
        resources.ApplyResources(txtWireLength, "txtWireLength")
        txtWireLength.Name = "txtWireLength"
        ' 
        ' Label14
        ' 
        resources.ApplyResources(Label14, "Label14")
        Label14.Name = "Label14"
        ' 
        ' txtStockRLMargin
        ' 
        resources.ApplyResources(txtStockRLMargin, "txtStockRLMargin")
        txtStockRLMargin.Name = "txtStockRLMargin"
        ' 
        ' txtRightkerf
        ' 
        resources.ApplyResources(txtRightkerf, "txtRightkerf")
        txtRightkerf.Name = "txtRightkerf"
        ' 
        ' txtLeftkerf
        ' 
        resources.ApplyResources(txtLeftkerf, "txtLeftkerf")
        txtLeftkerf.Name = "txtLeftkerf"
        ' 
        ' Label10
        ' 
        resources.ApplyResources(Label10, "Label10")
        Label10.Name = "Label10"
        ' 
        ' Label11
        ' 
        resources.ApplyResources(Label11, "Label11")
        Label11.Name = "Label11"
        ' 
        ' Label9
        ' 
        resources.ApplyResources(Label9, "Label9")
        Label9.Name = "Label9"
        ' 
        ' Label1
        ' 
        resources.ApplyResources(Label1, "Label1")
        Label1.Name = "Label1"
        ' 
        ' txtStockWidth
        ' 
        resources.ApplyResources(txtStockWidth, "txtStockWidth")
        txtStockWidth.Name = "txtStockWidth"
        ' 
        ' Label5
        ' 
        resources.ApplyResources(Label5, "Label5")
        Label5.Name = "Label5"
        ' 
        ' txtStockHeight
        ' 
        resources.ApplyResources(txtStockHeight, "txtStockHeight")
        txtStockHeight.Name = "txtStockHeight"
        ' 
        ' txtBottomMargin
        ' 
        resources.ApplyResources(txtBottomMargin, "txtBottomMargin")
        txtBottomMargin.Name = "txtBottomMargin"
        ' 
        ' Label6
        ' 
        resources.ApplyResources(Label6, "Label6")
        Label6.Name = "Label6"
        ' 
        ' Label8
        ' 
        resources.ApplyResources(Label8, "Label8")
        Label8.Name = "Label8"
        ' 
        ' btnFlipY
        ' 
        resources.ApplyResources(btnFlipY, "btnFlipY")
        btnFlipY.Name = "btnFlipY"
        btnFlipY.UseVisualStyleBackColor = True
        ' 
        ' btnFlipX
        ' 
        resources.ApplyResources(btnFlipX, "btnFlipX")
        btnFlipX.Name = "btnFlipX"
        btnFlipX.UseVisualStyleBackColor = True
        ' 
        ' TrackBar1
        ' 
        resources.ApplyResources(TrackBar1, "TrackBar1")
        TrackBar1.Name = "TrackBar1"
        ' 
        ' btnImportTip
        ' 
        resources.ApplyResources(btnImportTip, "btnImportTip")
        btnImportTip.Name = "btnImportTip"
        btnImportTip.UseVisualStyleBackColor = True
        ' 
        ' txtWingLength
        ' 
        resources.ApplyResources(txtWingLength, "txtWingLength")
        txtWingLength.Name = "txtWingLength"
        ' 
        ' txtDihedral
        ' 
        resources.ApplyResources(txtDihedral, "txtDihedral")
        txtDihedral.Name = "txtDihedral"
        ' 
        ' txtBackSweep
        ' 
        resources.ApplyResources(txtBackSweep, "txtBackSweep")
        txtBackSweep.Name = "txtBackSweep"
        ' 
        ' Label2
        ' 
        resources.ApplyResources(Label2, "Label2")
        Label2.Name = "Label2"
        ' 
        ' Label3
        ' 
        resources.ApplyResources(Label3, "Label3")
        Label3.Name = "Label3"
        ' 
        ' Label4
        ' 
        resources.ApplyResources(Label4, "Label4")
        Label4.Name = "Label4"
        ' 
        ' clFlip
        ' 
        clFlip.CheckOnClick = True
        clFlip.FormattingEnabled = True
        clFlip.Items.AddRange(New Object() {resources.GetString("clFlip.Items"), resources.GetString("clFlip.Items1")})
        resources.ApplyResources(clFlip, "clFlip")
        clFlip.Name = "clFlip"
        ' 
        ' Panel1
        ' 
        Panel1.BorderStyle = BorderStyle.FixedSingle
        Panel1.Controls.Add(Label7)
        Panel1.Controls.Add(btnFlipX)
        Panel1.Controls.Add(clFlip)
        Panel1.Controls.Add(btnFlipY)
        resources.ApplyResources(Panel1, "Panel1")
        Panel1.Name = "Panel1"
        ' 
        ' Label7
        ' 
        resources.ApplyResources(Label7, "Label7")
        Label7.Name = "Label7"
        ' 
        ' btTipToRoot
        ' 
        resources.ApplyResources(btTipToRoot, "btTipToRoot")
        btTipToRoot.Name = "btTipToRoot"
        btTipToRoot.UseVisualStyleBackColor = True
        ' 
        ' btLockStock
        ' 
        resources.ApplyResources(btLockStock, "btLockStock")
        btLockStock.Name = "btLockStock"
        btLockStock.UseVisualStyleBackColor = True
        ' 
        ' Label12
        ' 
        resources.ApplyResources(Label12, "Label12")
        Label12.Name = "Label12"
        ' 
        ' Label13
        ' 
        resources.ApplyResources(Label13, "Label13")
        Label13.Name = "Label13"
        ' 
        ' txtRootChord
        ' 
        resources.ApplyResources(txtRootChord, "txtRootChord")
        txtRootChord.Name = "txtRootChord"
        ' 
        ' txtTipChord
        ' 
        resources.ApplyResources(txtTipChord, "txtTipChord")
        txtTipChord.Name = "txtTipChord"
        ' 
        ' Panel2
        ' 
        Panel2.BorderStyle = BorderStyle.FixedSingle
        Panel2.Controls.Add(Label24)
        Panel2.Controls.Add(txtRootWashout)
        Panel2.Controls.Add(txtTipChord)
        Panel2.Controls.Add(txtRootChord)
        Panel2.Controls.Add(Label23)
        Panel2.Controls.Add(Label4)
        Panel2.Controls.Add(Label3)
        Panel2.Controls.Add(Panel1)
        Panel2.Controls.Add(Label13)
        Panel2.Controls.Add(Label2)
        Panel2.Controls.Add(txtTipWashout)
        Panel2.Controls.Add(Label22)
        resources.ApplyResources(Panel2, "Panel2")
        Panel2.Name = "Panel2"
        ' 
        ' Label24
        ' 
        resources.ApplyResources(Label24, "Label24")
        Label24.Name = "Label24"
        ' 
        ' txtRootWashout
        ' 
        resources.ApplyResources(txtRootWashout, "txtRootWashout")
        txtRootWashout.Name = "txtRootWashout"
        txtRootWashout.ReadOnly = True
        ' 
        ' Label23
        ' 
        resources.ApplyResources(Label23, "Label23")
        Label23.Name = "Label23"
        ' 
        ' txtTipWashout
        ' 
        resources.ApplyResources(txtTipWashout, "txtTipWashout")
        txtTipWashout.Name = "txtTipWashout"
        ' 
        ' Label22
        ' 
        resources.ApplyResources(Label22, "Label22")
        Label22.Name = "Label22"
        ' 
        ' btFind
        ' 
        resources.ApplyResources(btFind, "btFind")
        btFind.Name = "btFind"
        btFind.UseVisualStyleBackColor = True
        ' 
        ' Panel5
        ' 
        resources.ApplyResources(Panel5, "Panel5")
        Panel5.Controls.Add(btFind)
        Panel5.Controls.Add(picVisu3d)
        Panel5.Name = "Panel5"
        ' 
        ' Panel6
        ' 
        Panel6.BorderStyle = BorderStyle.FixedSingle
        Panel6.Controls.Add(Label25)
        Panel6.Controls.Add(btLockStock)
        Panel6.Controls.Add(btTipToRoot)
        resources.ApplyResources(Panel6, "Panel6")
        Panel6.Name = "Panel6"
        ' 
        ' Label25
        ' 
        resources.ApplyResources(Label25, "Label25")
        Label25.Name = "Label25"
        ' 
        ' importProfiles
        ' 
        resources.ApplyResources(Me, "$this")
        Controls.Add(Panel6)
        Controls.Add(Panel5)
        Controls.Add(txtBackSweep)
        Controls.Add(txtDihedral)
        Controls.Add(txtWingLength)
        Controls.Add(btnImportTip)
        Controls.Add(picProfiles)
        Controls.Add(txtStats)
        Controls.Add(TrackBar1)
        Controls.Add(pnlControls)
        Controls.Add(btnImportRoot)
        Controls.Add(MenuStrip1)
        Controls.Add(Panel2)
        MainMenuStrip = MenuStrip1
        Name = "importProfiles"
        CType(picProfiles, ComponentModel.ISupportInitialize).EndInit()
        CType(picVisu3d, ComponentModel.ISupportInitialize).EndInit()
        MenuStrip1.ResumeLayout(False)
        MenuStrip1.PerformLayout()
        pnlControls.ResumeLayout(False)
        pnlControls.PerformLayout()
        Panel3.ResumeLayout(False)
        Panel3.PerformLayout()
        Panel4.ResumeLayout(False)
        Panel4.PerformLayout()
        CType(TrackBar1, ComponentModel.ISupportInitialize).EndInit()
        Panel1.ResumeLayout(False)
        Panel1.PerformLayout()
        Panel2.ResumeLayout(False)
        Panel2.PerformLayout()
        Panel5.ResumeLayout(False)
        Panel6.ResumeLayout(False)
        Panel6.PerformLayout()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents btnImportRoot As Button
    Friend WithEvents picProfiles As PictureBox

End Class
