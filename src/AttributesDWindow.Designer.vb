<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AttributesDWindow
    Inherits System.Windows.Forms.UserControl
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Friend WithEvents Tabs As System.Windows.Forms.TabControl
	Friend WithEvents TabAtt As System.Windows.Forms.TabPage
	Friend WithEvents TabLink As System.Windows.Forms.TabPage
	Friend WithEvents btnSetAll As System.Windows.Forms.Button
	Friend WithEvents grpPreservation As System.Windows.Forms.GroupBox
	Friend WithEvents cmbPreservation As System.Windows.Forms.ComboBox
	Friend WithEvents btnPreservationSet As System.Windows.Forms.Button
	Friend WithEvents grpEjMorph As System.Windows.Forms.GroupBox
	Friend WithEvents txtEjMorph As System.Windows.Forms.TextBox
	Friend WithEvents lblEjD As System.Windows.Forms.Label
	Friend WithEvents cmbEjD As System.Windows.Forms.ComboBox
	Friend WithEvents lblEjC As System.Windows.Forms.Label
	Friend WithEvents cmbEjC As System.Windows.Forms.ComboBox
	Friend WithEvents lblEjB As System.Windows.Forms.Label
	Friend WithEvents cmbEjB As System.Windows.Forms.ComboBox
	Friend WithEvents lblEjType As System.Windows.Forms.Label
	Friend WithEvents cmbEjType As System.Windows.Forms.ComboBox
	Friend WithEvents btnEjMorphSet As System.Windows.Forms.Button
	Friend WithEvents grpIntMorph As System.Windows.Forms.GroupBox
	Friend WithEvents btnIntMorphSet As System.Windows.Forms.Button
	Friend WithEvents cmbIntMorph As System.Windows.Forms.ComboBox
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents Label2 As System.Windows.Forms.Label
	Friend WithEvents pnlDefs As System.Windows.Forms.Panel
	Friend WithEvents Label6 As System.Windows.Forms.Label
	Friend WithEvents Label5 As System.Windows.Forms.Label
	Friend WithEvents btnShowDefs As System.Windows.Forms.CheckBox
	Friend WithEvents lblTLayer As System.Windows.Forms.Label
	Friend WithEvents lblSLayer As System.Windows.Forms.Label
	Friend WithEvents cmbTLayer As System.Windows.Forms.ComboBox
	Friend WithEvents cmbSLayer As System.Windows.Forms.ComboBox
	Friend WithEvents btnLink As System.Windows.Forms.Button
	Friend WithEvents Label9 As System.Windows.Forms.Label
	Friend WithEvents cmbTField As System.Windows.Forms.ComboBox
	Friend WithEvents lblSField As System.Windows.Forms.Label
	Friend WithEvents cmbSField As System.Windows.Forms.ComboBox
	Friend WithEvents btnShowHelp As System.Windows.Forms.CheckBox
	Friend WithEvents pnlHelp As System.Windows.Forms.Panel
	Friend WithEvents Label12 As System.Windows.Forms.Label
	Friend WithEvents TabFlag As System.Windows.Forms.TabPage
	Friend WithEvents lblFlagTF As System.Windows.Forms.Label
	Friend WithEvents btnFlagFalse As System.Windows.Forms.Button
	Friend WithEvents btnFlagTrue As System.Windows.Forms.Button
	Friend WithEvents btnAddFlagField As System.Windows.Forms.Button
	Friend WithEvents lblFlagDesc As System.Windows.Forms.Label
	Friend WithEvents grpFlagDesc As System.Windows.Forms.GroupBox
	Public WithEvents chkLinkFeatures As System.Windows.Forms.CheckBox
	Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AttributesDWindow))
        Me.Tabs = New System.Windows.Forms.TabControl
        Me.TabAtt = New System.Windows.Forms.TabPage
        Me.btnShowDefs = New System.Windows.Forms.CheckBox
        Me.pnlDefs = New System.Windows.Forms.Panel
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.btnSetAll = New System.Windows.Forms.Button
        Me.grpPreservation = New System.Windows.Forms.GroupBox
        Me.cmbPreservation = New System.Windows.Forms.ComboBox
        Me.btnPreservationSet = New System.Windows.Forms.Button
        Me.grpEjMorph = New System.Windows.Forms.GroupBox
        Me.txtEjMorph = New System.Windows.Forms.TextBox
        Me.lblEjD = New System.Windows.Forms.Label
        Me.cmbEjD = New System.Windows.Forms.ComboBox
        Me.lblEjC = New System.Windows.Forms.Label
        Me.cmbEjC = New System.Windows.Forms.ComboBox
        Me.lblEjB = New System.Windows.Forms.Label
        Me.cmbEjB = New System.Windows.Forms.ComboBox
        Me.lblEjType = New System.Windows.Forms.Label
        Me.cmbEjType = New System.Windows.Forms.ComboBox
        Me.btnEjMorphSet = New System.Windows.Forms.Button
        Me.grpIntMorph = New System.Windows.Forms.GroupBox
        Me.btnIntMorphSet = New System.Windows.Forms.Button
        Me.cmbIntMorph = New System.Windows.Forms.ComboBox
        Me.TabLink = New System.Windows.Forms.TabPage
        Me.chkLinkFeatures = New System.Windows.Forms.CheckBox
        Me.pnlHelp = New System.Windows.Forms.Panel
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Label12 = New System.Windows.Forms.Label
        Me.btnShowHelp = New System.Windows.Forms.CheckBox
        Me.btnLink = New System.Windows.Forms.Button
        Me.Label9 = New System.Windows.Forms.Label
        Me.cmbTField = New System.Windows.Forms.ComboBox
        Me.lblSField = New System.Windows.Forms.Label
        Me.cmbSField = New System.Windows.Forms.ComboBox
        Me.lblTLayer = New System.Windows.Forms.Label
        Me.lblSLayer = New System.Windows.Forms.Label
        Me.cmbTLayer = New System.Windows.Forms.ComboBox
        Me.cmbSLayer = New System.Windows.Forms.ComboBox
        Me.TabFlag = New System.Windows.Forms.TabPage
        Me.grpFlagDesc = New System.Windows.Forms.GroupBox
        Me.lblFlagDesc = New System.Windows.Forms.Label
        Me.lblFlagTF = New System.Windows.Forms.Label
        Me.btnFlagFalse = New System.Windows.Forms.Button
        Me.btnFlagTrue = New System.Windows.Forms.Button
        Me.btnAddFlagField = New System.Windows.Forms.Button
        Me.Tabs.SuspendLayout()
        Me.TabAtt.SuspendLayout()
        Me.pnlDefs.SuspendLayout()
        Me.grpPreservation.SuspendLayout()
        Me.grpEjMorph.SuspendLayout()
        Me.grpIntMorph.SuspendLayout()
        Me.TabLink.SuspendLayout()
        Me.pnlHelp.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.TabFlag.SuspendLayout()
        Me.grpFlagDesc.SuspendLayout()
        Me.SuspendLayout()
        '
        'Tabs
        '
        '
        'Tabs.Controls
        '
        Me.Tabs.Controls.Add(Me.TabAtt)
        Me.Tabs.Controls.Add(Me.TabLink)
        Me.Tabs.Controls.Add(Me.TabFlag)
        Me.Tabs.Location = New System.Drawing.Point(3, 0)
        Me.Tabs.Multiline = True
        Me.Tabs.Name = "Tabs"
        Me.Tabs.Padding = New System.Drawing.Point(0, 0)
        Me.Tabs.SelectedIndex = 0
        Me.Tabs.Size = New System.Drawing.Size(209, 382)
        Me.Tabs.TabIndex = 0
        '
        'TabAtt
        '
        Me.TabAtt.BackColor = System.Drawing.SystemColors.Control
        '
        'TabAtt.Controls
        '
        Me.TabAtt.Controls.Add(Me.btnShowDefs)
        Me.TabAtt.Controls.Add(Me.pnlDefs)
        Me.TabAtt.Controls.Add(Me.btnSetAll)
        Me.TabAtt.Controls.Add(Me.grpPreservation)
        Me.TabAtt.Controls.Add(Me.grpEjMorph)
        Me.TabAtt.Controls.Add(Me.grpIntMorph)
        Me.TabAtt.Location = New System.Drawing.Point(4, 22)
        Me.TabAtt.Name = "TabAtt"
        Me.TabAtt.Padding = New System.Windows.Forms.Padding(3)
        Me.TabAtt.Size = New System.Drawing.Size(201, 356)
        Me.TabAtt.TabIndex = 0
        Me.TabAtt.Text = "Ejecta"
        '
        'btnShowDefs
        '
        Me.btnShowDefs.Appearance = System.Windows.Forms.Appearance.Button
        Me.btnShowDefs.AutoSize = True
        Me.btnShowDefs.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.5!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnShowDefs.Location = New System.Drawing.Point(8, 255)
        Me.btnShowDefs.Name = "btnShowDefs"
        Me.btnShowDefs.Size = New System.Drawing.Size(24, 23)
        Me.btnShowDefs.TabIndex = 4
        Me.btnShowDefs.Text = "?"
        Me.btnShowDefs.UseVisualStyleBackColor = True
        '
        'pnlDefs
        '
        Me.pnlDefs.Controls.Add(Me.Label1)
        Me.pnlDefs.Controls.Add(Me.Label6)
        Me.pnlDefs.Controls.Add(Me.Label2)
        Me.pnlDefs.Controls.Add(Me.Label5)
        Me.pnlDefs.Location = New System.Drawing.Point(0, 278)
        Me.pnlDefs.Name = "pnlDefs"
        Me.pnlDefs.Size = New System.Drawing.Size(201, 83)
        Me.pnlDefs.TabIndex = 15
        Me.pnlDefs.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(5, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(29, 65)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "SLE" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "DLE" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "MLE" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Pd" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "R"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(139, 9)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(56, 52)
        Me.Label6.TabIndex = 14
        Me.Label6.Text = "- Pancake" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "- Circular" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "- Sinuous" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "-  Radial"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(37, 9)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(76, 65)
        Me.Label2.TabIndex = 10
        Me.Label2.Text = "- Single Layer" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "- Double Layer" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "- Multi-Layer" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "- Pedes" & _
            "tal" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "- Rampant"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(118, 9)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(21, 52)
        Me.Label5.TabIndex = 13
        Me.Label5.Text = "P" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "C" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "S" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Rd"
        '
        'btnSetAll
        '
        Me.btnSetAll.Location = New System.Drawing.Point(37, 255)
        Me.btnSetAll.Name = "btnSetAll"
        Me.btnSetAll.Size = New System.Drawing.Size(154, 23)
        Me.btnSetAll.TabIndex = 3
        Me.btnSetAll.Text = "Set All"
        Me.btnSetAll.UseVisualStyleBackColor = True
        '
        'grpPreservation
        '
        '
        'grpPreservation.Controls
        '
        Me.grpPreservation.Controls.Add(Me.cmbPreservation)
        Me.grpPreservation.Controls.Add(Me.btnPreservationSet)
        Me.grpPreservation.Location = New System.Drawing.Point(8, 202)
        Me.grpPreservation.Name = "grpPreservation"
        Me.grpPreservation.Size = New System.Drawing.Size(183, 47)
        Me.grpPreservation.TabIndex = 2
        Me.grpPreservation.TabStop = False
        Me.grpPreservation.Text = "Preservation"
        '
        'cmbPreservation
        '
        Me.cmbPreservation.FormattingEnabled = True
        Me.cmbPreservation.Location = New System.Drawing.Point(7, 19)
        Me.cmbPreservation.Name = "cmbPreservation"
        Me.cmbPreservation.Size = New System.Drawing.Size(124, 21)
        Me.cmbPreservation.TabIndex = 0
        '
        'btnPreservationSet
        '
        Me.btnPreservationSet.Location = New System.Drawing.Point(137, 19)
        Me.btnPreservationSet.Name = "btnPreservationSet"
        Me.btnPreservationSet.Size = New System.Drawing.Size(40, 23)
        Me.btnPreservationSet.TabIndex = 1
        Me.btnPreservationSet.Text = "Set"
        Me.btnPreservationSet.UseVisualStyleBackColor = True
        '
        'grpEjMorph
        '
        '
        'grpEjMorph.Controls
        '
        Me.grpEjMorph.Controls.Add(Me.txtEjMorph)
        Me.grpEjMorph.Controls.Add(Me.lblEjD)
        Me.grpEjMorph.Controls.Add(Me.cmbEjD)
        Me.grpEjMorph.Controls.Add(Me.lblEjC)
        Me.grpEjMorph.Controls.Add(Me.cmbEjC)
        Me.grpEjMorph.Controls.Add(Me.lblEjB)
        Me.grpEjMorph.Controls.Add(Me.cmbEjB)
        Me.grpEjMorph.Controls.Add(Me.lblEjType)
        Me.grpEjMorph.Controls.Add(Me.cmbEjType)
        Me.grpEjMorph.Controls.Add(Me.btnEjMorphSet)
        Me.grpEjMorph.Location = New System.Drawing.Point(8, 61)
        Me.grpEjMorph.Name = "grpEjMorph"
        Me.grpEjMorph.Size = New System.Drawing.Size(183, 135)
        Me.grpEjMorph.TabIndex = 1
        Me.grpEjMorph.TabStop = False
        Me.grpEjMorph.Text = "Ejecta Morphology"
        '
        'txtEjMorph
        '
        Me.txtEjMorph.Location = New System.Drawing.Point(6, 106)
        Me.txtEjMorph.Name = "txtEjMorph"
        Me.txtEjMorph.Size = New System.Drawing.Size(125, 20)
        Me.txtEjMorph.TabIndex = 4
        '
        'lblEjD
        '
        Me.lblEjD.AutoSize = True
        Me.lblEjD.Location = New System.Drawing.Point(95, 62)
        Me.lblEjD.Name = "lblEjD"
        Me.lblEjD.Size = New System.Drawing.Size(54, 13)
        Me.lblEjD.TabIndex = 10
        Me.lblEjD.Text = "Ejecta_D:"
        '
        'cmbEjD
        '
        Me.cmbEjD.FormattingEnabled = True
        Me.cmbEjD.Location = New System.Drawing.Point(98, 79)
        Me.cmbEjD.Name = "cmbEjD"
        Me.cmbEjD.Size = New System.Drawing.Size(79, 21)
        Me.cmbEjD.TabIndex = 3
        '
        'lblEjC
        '
        Me.lblEjC.AutoSize = True
        Me.lblEjC.Location = New System.Drawing.Point(6, 62)
        Me.lblEjC.Name = "lblEjC"
        Me.lblEjC.Size = New System.Drawing.Size(53, 13)
        Me.lblEjC.TabIndex = 8
        Me.lblEjC.Text = "Ejecta_C:"
        '
        'cmbEjC
        '
        Me.cmbEjC.FormattingEnabled = True
        Me.cmbEjC.Location = New System.Drawing.Point(6, 79)
        Me.cmbEjC.Name = "cmbEjC"
        Me.cmbEjC.Size = New System.Drawing.Size(79, 21)
        Me.cmbEjC.TabIndex = 2
        '
        'lblEjB
        '
        Me.lblEjB.AutoSize = True
        Me.lblEjB.Location = New System.Drawing.Point(95, 20)
        Me.lblEjB.Name = "lblEjB"
        Me.lblEjB.Size = New System.Drawing.Size(53, 13)
        Me.lblEjB.TabIndex = 6
        Me.lblEjB.Text = "Ejecta_B:"
        '
        'cmbEjB
        '
        Me.cmbEjB.FormattingEnabled = True
        Me.cmbEjB.Location = New System.Drawing.Point(98, 37)
        Me.cmbEjB.Name = "cmbEjB"
        Me.cmbEjB.Size = New System.Drawing.Size(79, 21)
        Me.cmbEjB.TabIndex = 1
        '
        'lblEjType
        '
        Me.lblEjType.AutoSize = True
        Me.lblEjType.Location = New System.Drawing.Point(6, 20)
        Me.lblEjType.Name = "lblEjType"
        Me.lblEjType.Size = New System.Drawing.Size(67, 13)
        Me.lblEjType.TabIndex = 4
        Me.lblEjType.Text = "Ejecta Type:"
        '
        'cmbEjType
        '
        Me.cmbEjType.FormattingEnabled = True
        Me.cmbEjType.Location = New System.Drawing.Point(7, 37)
        Me.cmbEjType.Name = "cmbEjType"
        Me.cmbEjType.Size = New System.Drawing.Size(79, 21)
        Me.cmbEjType.TabIndex = 0
        '
        'btnEjMorphSet
        '
        Me.btnEjMorphSet.Location = New System.Drawing.Point(137, 106)
        Me.btnEjMorphSet.Name = "btnEjMorphSet"
        Me.btnEjMorphSet.Size = New System.Drawing.Size(40, 23)
        Me.btnEjMorphSet.TabIndex = 5
        Me.btnEjMorphSet.Text = "Set"
        Me.btnEjMorphSet.UseVisualStyleBackColor = True
        '
        'grpIntMorph
        '
        '
        'grpIntMorph.Controls
        '
        Me.grpIntMorph.Controls.Add(Me.btnIntMorphSet)
        Me.grpIntMorph.Controls.Add(Me.cmbIntMorph)
        Me.grpIntMorph.Location = New System.Drawing.Point(8, 6)
        Me.grpIntMorph.Name = "grpIntMorph"
        Me.grpIntMorph.Size = New System.Drawing.Size(183, 49)
        Me.grpIntMorph.TabIndex = 0
        Me.grpIntMorph.TabStop = False
        Me.grpIntMorph.Text = "Interior Morphology"
        '
        'btnIntMorphSet
        '
        Me.btnIntMorphSet.Location = New System.Drawing.Point(137, 20)
        Me.btnIntMorphSet.Name = "btnIntMorphSet"
        Me.btnIntMorphSet.Size = New System.Drawing.Size(40, 23)
        Me.btnIntMorphSet.TabIndex = 1
        Me.btnIntMorphSet.Text = "Set"
        Me.btnIntMorphSet.UseVisualStyleBackColor = True
        '
        'cmbIntMorph
        '
        Me.cmbIntMorph.FormattingEnabled = True
        Me.cmbIntMorph.Location = New System.Drawing.Point(7, 20)
        Me.cmbIntMorph.Name = "cmbIntMorph"
        Me.cmbIntMorph.Size = New System.Drawing.Size(124, 21)
        Me.cmbIntMorph.TabIndex = 0
        '
        'TabLink
        '
        Me.TabLink.BackColor = System.Drawing.SystemColors.Control
        '
        'TabLink.Controls
        '
        Me.TabLink.Controls.Add(Me.chkLinkFeatures)
        Me.TabLink.Controls.Add(Me.pnlHelp)
        Me.TabLink.Controls.Add(Me.btnShowHelp)
        Me.TabLink.Controls.Add(Me.btnLink)
        Me.TabLink.Controls.Add(Me.Label9)
        Me.TabLink.Controls.Add(Me.cmbTField)
        Me.TabLink.Controls.Add(Me.lblSField)
        Me.TabLink.Controls.Add(Me.cmbSField)
        Me.TabLink.Controls.Add(Me.lblTLayer)
        Me.TabLink.Controls.Add(Me.lblSLayer)
        Me.TabLink.Controls.Add(Me.cmbTLayer)
        Me.TabLink.Controls.Add(Me.cmbSLayer)
        Me.TabLink.Location = New System.Drawing.Point(4, 22)
        Me.TabLink.Name = "TabLink"
        Me.TabLink.Padding = New System.Windows.Forms.Padding(3)
        Me.TabLink.Size = New System.Drawing.Size(201, 356)
        Me.TabLink.TabIndex = 1
        Me.TabLink.Text = "Link"
        '
        'chkLinkFeatures
        '
        Me.chkLinkFeatures.AutoSize = True
        Me.chkLinkFeatures.Location = New System.Drawing.Point(9, 6)
        Me.chkLinkFeatures.Name = "chkLinkFeatures"
        Me.chkLinkFeatures.Size = New System.Drawing.Size(90, 17)
        Me.chkLinkFeatures.TabIndex = 18
        Me.chkLinkFeatures.Text = "Link Features"
        Me.chkLinkFeatures.UseVisualStyleBackColor = True
        '
        'pnlHelp
        '
        '
        'pnlHelp.Controls
        '
        Me.pnlHelp.Controls.Add(Me.GroupBox1)
        Me.pnlHelp.Location = New System.Drawing.Point(0, 239)
        Me.pnlHelp.Name = "pnlHelp"
        Me.pnlHelp.Size = New System.Drawing.Size(201, 115)
        Me.pnlHelp.TabIndex = 17
        Me.pnlHelp.Visible = False
        '
        'GroupBox1
        '
        '
        'GroupBox1.Controls
        '
        Me.GroupBox1.Controls.Add(Me.Label12)
        Me.GroupBox1.Location = New System.Drawing.Point(6, 2)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(190, 108)
        Me.GroupBox1.TabIndex = 10
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "About:"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(10, 19)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(159, 78)
        Me.Label12.TabIndex = 9
        Me.Label12.Text = "'Target' and 'Source' layers must" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "be part of an edit session " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "simultaneously. If a desired layer" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "does not appear on the menus," & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "make sure both reside within" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "same data source."
        '
        'btnShowHelp
        '
        Me.btnShowHelp.Appearance = System.Windows.Forms.Appearance.Button
        Me.btnShowHelp.AutoSize = True
        Me.btnShowHelp.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.5!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnShowHelp.Location = New System.Drawing.Point(7, 208)
        Me.btnShowHelp.Name = "btnShowHelp"
        Me.btnShowHelp.Size = New System.Drawing.Size(24, 23)
        Me.btnShowHelp.TabIndex = 5
        Me.btnShowHelp.Text = "?"
        Me.btnShowHelp.UseVisualStyleBackColor = True
        '
        'btnLink
        '
        Me.btnLink.Enabled = False
        Me.btnLink.Location = New System.Drawing.Point(37, 208)
        Me.btnLink.Name = "btnLink"
        Me.btnLink.Size = New System.Drawing.Size(157, 23)
        Me.btnLink.TabIndex = 4
        Me.btnLink.Text = "Link"
        Me.btnLink.UseVisualStyleBackColor = True
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(6, 74)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(32, 13)
        Me.Label9.TabIndex = 7
        Me.Label9.Text = "Field:"
        '
        'cmbTField
        '
        Me.cmbTField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTField.Enabled = False
        Me.cmbTField.FormattingEnabled = True
        Me.cmbTField.Location = New System.Drawing.Point(6, 92)
        Me.cmbTField.Name = "cmbTField"
        Me.cmbTField.Size = New System.Drawing.Size(109, 21)
        Me.cmbTField.TabIndex = 1
        '
        'lblSField
        '
        Me.lblSField.AutoSize = True
        Me.lblSField.Location = New System.Drawing.Point(5, 160)
        Me.lblSField.Name = "lblSField"
        Me.lblSField.Size = New System.Drawing.Size(32, 13)
        Me.lblSField.TabIndex = 5
        Me.lblSField.Text = "Field:"
        '
        'cmbSField
        '
        Me.cmbSField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSField.Enabled = False
        Me.cmbSField.FormattingEnabled = True
        Me.cmbSField.Location = New System.Drawing.Point(6, 178)
        Me.cmbSField.Name = "cmbSField"
        Me.cmbSField.Size = New System.Drawing.Size(109, 21)
        Me.cmbSField.TabIndex = 3
        '
        'lblTLayer
        '
        Me.lblTLayer.AutoSize = True
        Me.lblTLayer.Location = New System.Drawing.Point(5, 31)
        Me.lblTLayer.Name = "lblTLayer"
        Me.lblTLayer.Size = New System.Drawing.Size(115, 13)
        Me.lblTLayer.TabIndex = 3
        Me.lblTLayer.Text = "Target Layer: (Polyline)"
        '
        'lblSLayer
        '
        Me.lblSLayer.AutoSize = True
        Me.lblSLayer.Location = New System.Drawing.Point(5, 117)
        Me.lblSLayer.Name = "lblSLayer"
        Me.lblSLayer.Size = New System.Drawing.Size(106, 13)
        Me.lblSLayer.TabIndex = 2
        Me.lblSLayer.Text = "Source Layer: (Point)"
        '
        'cmbTLayer
        '
        Me.cmbTLayer.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.ListItems
        Me.cmbTLayer.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTLayer.Enabled = False
        Me.cmbTLayer.FormattingEnabled = True
        Me.cmbTLayer.Location = New System.Drawing.Point(5, 49)
        Me.cmbTLayer.Name = "cmbTLayer"
        Me.cmbTLayer.Size = New System.Drawing.Size(189, 21)
        Me.cmbTLayer.TabIndex = 0
        '
        'cmbSLayer
        '
        Me.cmbSLayer.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbSLayer.Enabled = False
        Me.cmbSLayer.FormattingEnabled = True
        Me.cmbSLayer.Location = New System.Drawing.Point(5, 135)
        Me.cmbSLayer.Name = "cmbSLayer"
        Me.cmbSLayer.Size = New System.Drawing.Size(189, 21)
        Me.cmbSLayer.TabIndex = 2
        '
        'TabFlag
        '
        Me.TabFlag.BackColor = System.Drawing.SystemColors.Control
        '
        'TabFlag.Controls
        '
        Me.TabFlag.Controls.Add(Me.grpFlagDesc)
        Me.TabFlag.Controls.Add(Me.lblFlagTF)
        Me.TabFlag.Controls.Add(Me.btnFlagFalse)
        Me.TabFlag.Controls.Add(Me.btnFlagTrue)
        Me.TabFlag.Controls.Add(Me.btnAddFlagField)
        Me.TabFlag.Location = New System.Drawing.Point(4, 22)
        Me.TabFlag.Name = "TabFlag"
        Me.TabFlag.Padding = New System.Windows.Forms.Padding(3)
        Me.TabFlag.Size = New System.Drawing.Size(201, 356)
        Me.TabFlag.TabIndex = 2
        Me.TabFlag.Text = "Flag"
        '
        'grpFlagDesc
        '
        '
        'grpFlagDesc.Controls
        '
        Me.grpFlagDesc.Controls.Add(Me.lblFlagDesc)
        Me.grpFlagDesc.Location = New System.Drawing.Point(5, 123)
        Me.grpFlagDesc.Name = "grpFlagDesc"
        Me.grpFlagDesc.Size = New System.Drawing.Size(190, 227)
        Me.grpFlagDesc.TabIndex = 5
        Me.grpFlagDesc.TabStop = False
        Me.grpFlagDesc.Text = "About:"
        '
        'lblFlagDesc
        '
        Me.lblFlagDesc.AutoSize = True
        Me.lblFlagDesc.Location = New System.Drawing.Point(10, 19)
        Me.lblFlagDesc.Name = "lblFlagDesc"
        Me.lblFlagDesc.Size = New System.Drawing.Size(153, 195)
        Me.lblFlagDesc.TabIndex = 4
        Me.lblFlagDesc.Text = resources.GetString("lblFlagDesc.Text")
        '
        'lblFlagTF
        '
        Me.lblFlagTF.AutoSize = True
        Me.lblFlagTF.Location = New System.Drawing.Point(13, 13)
        Me.lblFlagTF.Name = "lblFlagTF"
        Me.lblFlagTF.Size = New System.Drawing.Size(130, 13)
        Me.lblFlagTF.TabIndex = 3
        Me.lblFlagTF.Text = "Set selection to Complete:"
        '
        'btnFlagFalse
        '
        Me.btnFlagFalse.Location = New System.Drawing.Point(104, 35)
        Me.btnFlagFalse.Name = "btnFlagFalse"
        Me.btnFlagFalse.Size = New System.Drawing.Size(77, 23)
        Me.btnFlagFalse.TabIndex = 1
        Me.btnFlagFalse.Text = "False"
        Me.btnFlagFalse.UseVisualStyleBackColor = True
        '
        'btnFlagTrue
        '
        Me.btnFlagTrue.Location = New System.Drawing.Point(22, 35)
        Me.btnFlagTrue.Name = "btnFlagTrue"
        Me.btnFlagTrue.Size = New System.Drawing.Size(77, 23)
        Me.btnFlagTrue.TabIndex = 0
        Me.btnFlagTrue.Text = "True"
        Me.btnFlagTrue.UseVisualStyleBackColor = True
        '
        'btnAddFlagField
        '
        Me.btnAddFlagField.Location = New System.Drawing.Point(49, 79)
        Me.btnAddFlagField.Name = "btnAddFlagField"
        Me.btnAddFlagField.Size = New System.Drawing.Size(104, 23)
        Me.btnAddFlagField.TabIndex = 2
        Me.btnAddFlagField.Text = "Add Flag Field"
        Me.btnAddFlagField.UseVisualStyleBackColor = True
        '
        'AttributesDWindow
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        '
        'AttributesDWindow.Controls
        '
        Me.Controls.Add(Me.Tabs)
        Me.Name = "AttributesDWindow"
        Me.Size = New System.Drawing.Size(215, 386)
        Me.Tabs.ResumeLayout(False)
        Me.TabAtt.ResumeLayout(False)
        Me.TabAtt.PerformLayout()
        Me.pnlDefs.ResumeLayout(False)
        Me.pnlDefs.PerformLayout()
        Me.grpPreservation.ResumeLayout(False)
        Me.grpEjMorph.ResumeLayout(False)
        Me.grpEjMorph.PerformLayout()
        Me.grpIntMorph.ResumeLayout(False)
        Me.TabLink.ResumeLayout(False)
        Me.TabLink.PerformLayout()
        Me.pnlHelp.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.TabFlag.ResumeLayout(False)
        Me.TabFlag.PerformLayout()
        Me.grpFlagDesc.ResumeLayout(False)
        Me.grpFlagDesc.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
#End Region
End Class
