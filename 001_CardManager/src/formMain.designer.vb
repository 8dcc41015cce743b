Namespace CardManager
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class formMain
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(formMain))
        Me.tabMain = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.pnlList = New System.Windows.Forms.Panel()
        Me.btnEvolve = New System.Windows.Forms.Button()
        Me.lblList = New System.Windows.Forms.Label()
        Me.dgvList = New System.Windows.Forms.DataGridView()
        Me.dgvcolAttribute = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvcolName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvcolCategory = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvcolCost = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvcolLevel = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvcolHP = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvcolATK = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvcolEstimation = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvcolGrade = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvcolFinal = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvcolTarget = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvcolId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvcolAttributeId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvcolCurrentGrade = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvcolFinalGrade = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvcolTargetGrade = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvcolRemarks = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.dgvcolHidden = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.btnDel = New System.Windows.Forms.Button()
        Me.btnMod = New System.Windows.Forms.Button()
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.chkShowAll = New System.Windows.Forms.CheckBox()
        Me.chkOnlyIncompleted = New System.Windows.Forms.CheckBox()
        Me.chkOnlyEvolution = New System.Windows.Forms.CheckBox()
        Me.cbAttribute1 = New System.Windows.Forms.ComboBox()
        Me.lblAttribute1 = New System.Windows.Forms.Label()
        Me.pnlSkillFilter = New System.Windows.Forms.Panel()
        Me.chkSkill16 = New System.Windows.Forms.CheckBox()
        Me.chkSkill15 = New System.Windows.Forms.CheckBox()
        Me.chkSkill14 = New System.Windows.Forms.CheckBox()
        Me.chkSkill13 = New System.Windows.Forms.CheckBox()
        Me.chkSkill12 = New System.Windows.Forms.CheckBox()
        Me.chkSkill11 = New System.Windows.Forms.CheckBox()
        Me.chkSkill10 = New System.Windows.Forms.CheckBox()
        Me.chkSkill9 = New System.Windows.Forms.CheckBox()
        Me.chkSkill8 = New System.Windows.Forms.CheckBox()
        Me.chkSkill7 = New System.Windows.Forms.CheckBox()
        Me.chkSkill6 = New System.Windows.Forms.CheckBox()
        Me.chkSkill5 = New System.Windows.Forms.CheckBox()
        Me.chkSkill4 = New System.Windows.Forms.CheckBox()
        Me.chkSkill3 = New System.Windows.Forms.CheckBox()
        Me.chkSkill2 = New System.Windows.Forms.CheckBox()
        Me.chkSkill1 = New System.Windows.Forms.CheckBox()
        Me.lblSkillFilter = New System.Windows.Forms.Label()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.tlpMaterials = New System.Windows.Forms.TableLayoutPanel()
        Me.cbAttribute2 = New System.Windows.Forms.ComboBox()
        Me.lblAttribute2 = New System.Windows.Forms.Label()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.cbAttribute3 = New System.Windows.Forms.ComboBox()
        Me.lblAttribute3 = New System.Windows.Forms.Label()
        Me.tlpFullMaterials = New System.Windows.Forms.TableLayoutPanel()
        Me.TabPage4 = New System.Windows.Forms.TabPage()
        Me.chkEditPresentBox = New System.Windows.Forms.CheckBox()
        Me.chkShowAllPresents = New System.Windows.Forms.CheckBox()
        Me.cbPresentAttribute = New System.Windows.Forms.ComboBox()
        Me.lblPresentAttribute = New System.Windows.Forms.Label()
        Me.lblPresentBox = New System.Windows.Forms.Label()
        Me.dgvPresentBox = New BoundDataGridView()
        Me.pbcolPage = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.pbcolName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.pbcolGrade = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.pbcolAttribute = New ValueMemberComboBoxColumn()
        Me.pbcolId = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.pbcolDeleted = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.pbcolNumber = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cmsPresentBox = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.tsmipbCleanUp = New System.Windows.Forms.ToolStripMenuItem()
        Me.cbPresentName = New System.Windows.Forms.ComboBox()
        Me.lblPresentName = New System.Windows.Forms.Label()
        Me.cbPresentGrade = New System.Windows.Forms.ComboBox()
        Me.lblPresentGrade = New System.Windows.Forms.Label()
        Me.cbPresentMaterial = New System.Windows.Forms.ComboBox()
        Me.lblPresentMaterial = New System.Windows.Forms.Label()
        Me.ttList = New System.Windows.Forms.ToolTip(Me.components)
        Me.tabMain.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.pnlList.SuspendLayout()
        CType(Me.dgvList, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlSkillFilter.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.TabPage4.SuspendLayout()
        CType(Me.dgvPresentBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.cmsPresentBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'tabMain
        '
        Me.tabMain.Controls.Add(Me.TabPage1)
        Me.tabMain.Controls.Add(Me.TabPage2)
        Me.tabMain.Controls.Add(Me.TabPage3)
        Me.tabMain.Controls.Add(Me.TabPage4)
        Me.tabMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabMain.ItemSize = New System.Drawing.Size(64, 19)
        Me.tabMain.Location = New System.Drawing.Point(0, 0)
        Me.tabMain.Name = "tabMain"
        Me.tabMain.SelectedIndex = 0
        Me.tabMain.Size = New System.Drawing.Size(900, 600)
        Me.tabMain.TabIndex = 0
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.pnlList)
        Me.TabPage1.Controls.Add(Me.chkShowAll)
        Me.TabPage1.Controls.Add(Me.chkOnlyIncompleted)
        Me.TabPage1.Controls.Add(Me.chkOnlyEvolution)
        Me.TabPage1.Controls.Add(Me.cbAttribute1)
        Me.TabPage1.Controls.Add(Me.lblAttribute1)
        Me.TabPage1.Controls.Add(Me.pnlSkillFilter)
        Me.TabPage1.Controls.Add(Me.lblSkillFilter)
        Me.TabPage1.Location = New System.Drawing.Point(4, 23)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(892, 573)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "カード一覧"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'pnlList
        '
        Me.pnlList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlList.Controls.Add(Me.btnEvolve)
        Me.pnlList.Controls.Add(Me.lblList)
        Me.pnlList.Controls.Add(Me.dgvList)
        Me.pnlList.Controls.Add(Me.btnDel)
        Me.pnlList.Controls.Add(Me.btnMod)
        Me.pnlList.Controls.Add(Me.btnAdd)
        Me.pnlList.Location = New System.Drawing.Point(0, 92)
        Me.pnlList.Name = "pnlList"
        Me.pnlList.Size = New System.Drawing.Size(892, 481)
        Me.pnlList.TabIndex = 7
        '
        'btnEvolve
        '
        Me.btnEvolve.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnEvolve.Location = New System.Drawing.Point(809, 5)
        Me.btnEvolve.Name = "btnEvolve"
        Me.btnEvolve.Size = New System.Drawing.Size(75, 22)
        Me.btnEvolve.TabIndex = 5
        Me.btnEvolve.Text = "進化(&V)"
        Me.btnEvolve.UseVisualStyleBackColor = True
        '
        'lblList
        '
        Me.lblList.AutoSize = True
        Me.lblList.Location = New System.Drawing.Point(6, 12)
        Me.lblList.Name = "lblList"
        Me.lblList.Size = New System.Drawing.Size(43, 12)
        Me.lblList.TabIndex = 0
        Me.lblList.Text = "一覧(&L)"
        '
        'dgvList
        '
        Me.dgvList.AllowUserToAddRows = False
        Me.dgvList.AllowUserToDeleteRows = False
        Me.dgvList.AllowUserToResizeColumns = False
        Me.dgvList.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.Lavender
        Me.dgvList.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.dgvList.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvList.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.dgvcolAttribute, Me.dgvcolName, Me.dgvcolCategory, Me.dgvcolCost, Me.dgvcolLevel, Me.dgvcolHP, Me.dgvcolATK, Me.dgvcolEstimation, Me.dgvcolGrade, Me.dgvcolFinal, Me.dgvcolTarget, Me.dgvcolId, Me.dgvcolAttributeId, Me.dgvcolCurrentGrade, Me.dgvcolFinalGrade, Me.dgvcolTargetGrade, Me.dgvcolRemarks, Me.dgvcolHidden})
        Me.dgvList.Location = New System.Drawing.Point(7, 28)
        Me.dgvList.MultiSelect = False
        Me.dgvList.Name = "dgvList"
        Me.dgvList.ReadOnly = True
        Me.dgvList.RowHeadersVisible = False
        Me.dgvList.RowTemplate.Height = 21
        Me.dgvList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvList.ShowCellToolTips = False
        Me.dgvList.Size = New System.Drawing.Size(878, 453)
        Me.dgvList.StandardTab = True
        Me.dgvList.TabIndex = 1
        '
        'dgvcolAttribute
        '
        Me.dgvcolAttribute.DataPropertyName = "Attribute"
        Me.dgvcolAttribute.HeaderText = "属性"
        Me.dgvcolAttribute.Name = "dgvcolAttribute"
        Me.dgvcolAttribute.ReadOnly = True
        Me.dgvcolAttribute.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvcolAttribute.ToolTipText = "dgvcolAttribute"
        Me.dgvcolAttribute.Width = 60
        '
        'dgvcolName
        '
        Me.dgvcolName.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.dgvcolName.DataPropertyName = "Name"
        Me.dgvcolName.HeaderText = "名称"
        Me.dgvcolName.Name = "dgvcolName"
        Me.dgvcolName.ReadOnly = True
        Me.dgvcolName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        '
        'dgvcolCategory
        '
        Me.dgvcolCategory.DataPropertyName = "Category"
        Me.dgvcolCategory.HeaderText = "種族"
        Me.dgvcolCategory.Name = "dgvcolCategory"
        Me.dgvcolCategory.ReadOnly = True
        Me.dgvcolCategory.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvcolCategory.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.dgvcolCategory.Width = 60
        '
        'dgvcolCost
        '
        Me.dgvcolCost.DataPropertyName = "Cost"
        Me.dgvcolCost.HeaderText = "コスト"
        Me.dgvcolCost.MaxInputLength = 3
        Me.dgvcolCost.Name = "dgvcolCost"
        Me.dgvcolCost.ReadOnly = True
        Me.dgvcolCost.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvcolCost.Width = 70
        '
        'dgvcolLevel
        '
        Me.dgvcolLevel.DataPropertyName = "Level"
        Me.dgvcolLevel.HeaderText = "レベル"
        Me.dgvcolLevel.MaxInputLength = 3
        Me.dgvcolLevel.Name = "dgvcolLevel"
        Me.dgvcolLevel.ReadOnly = True
        Me.dgvcolLevel.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvcolLevel.Width = 70
        '
        'dgvcolHP
        '
        Me.dgvcolHP.DataPropertyName = "HP"
        Me.dgvcolHP.HeaderText = "HP"
        Me.dgvcolHP.MaxInputLength = 4
        Me.dgvcolHP.Name = "dgvcolHP"
        Me.dgvcolHP.ReadOnly = True
        Me.dgvcolHP.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvcolHP.Width = 70
        '
        'dgvcolATK
        '
        Me.dgvcolATK.DataPropertyName = "ATK"
        Me.dgvcolATK.HeaderText = "攻撃力"
        Me.dgvcolATK.MaxInputLength = 4
        Me.dgvcolATK.Name = "dgvcolATK"
        Me.dgvcolATK.ReadOnly = True
        Me.dgvcolATK.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvcolATK.Width = 70
        '
        'dgvcolEstimation
        '
        Me.dgvcolEstimation.DataPropertyName = "Estimation"
        Me.dgvcolEstimation.HeaderText = "評価"
        Me.dgvcolEstimation.MaxInputLength = 4
        Me.dgvcolEstimation.Name = "dgvcolEstimation"
        Me.dgvcolEstimation.ReadOnly = True
        Me.dgvcolEstimation.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvcolEstimation.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.Programmatic
        Me.dgvcolEstimation.Width = 60
        '
        'dgvcolGrade
        '
        Me.dgvcolGrade.DataPropertyName = "Grade"
        Me.dgvcolGrade.HeaderText = "グレード"
        Me.dgvcolGrade.Name = "dgvcolGrade"
        Me.dgvcolGrade.ReadOnly = True
        Me.dgvcolGrade.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvcolGrade.Width = 70
        '
        'dgvcolFinal
        '
        Me.dgvcolFinal.DataPropertyName = "Final"
        Me.dgvcolFinal.HeaderText = "最終"
        Me.dgvcolFinal.Name = "dgvcolFinal"
        Me.dgvcolFinal.ReadOnly = True
        Me.dgvcolFinal.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvcolFinal.Width = 70
        '
        'dgvcolTarget
        '
        Me.dgvcolTarget.DataPropertyName = "Target"
        Me.dgvcolTarget.HeaderText = "目標"
        Me.dgvcolTarget.Name = "dgvcolTarget"
        Me.dgvcolTarget.ReadOnly = True
        Me.dgvcolTarget.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvcolTarget.Width = 70
        '
        'dgvcolId
        '
        Me.dgvcolId.DataPropertyName = "Id"
        Me.dgvcolId.HeaderText = "dgvcolId"
        Me.dgvcolId.Name = "dgvcolId"
        Me.dgvcolId.ReadOnly = True
        Me.dgvcolId.Visible = False
        '
        'dgvcolAttributeId
        '
        Me.dgvcolAttributeId.DataPropertyName = "AttributeId"
        Me.dgvcolAttributeId.HeaderText = "dgvcolAttributeId"
        Me.dgvcolAttributeId.Name = "dgvcolAttributeId"
        Me.dgvcolAttributeId.ReadOnly = True
        Me.dgvcolAttributeId.Visible = False
        '
        'dgvcolCurrentGrade
        '
        Me.dgvcolCurrentGrade.DataPropertyName = "CurrentGrade"
        Me.dgvcolCurrentGrade.HeaderText = "dgvcolCurrentGrade"
        Me.dgvcolCurrentGrade.Name = "dgvcolCurrentGrade"
        Me.dgvcolCurrentGrade.ReadOnly = True
        Me.dgvcolCurrentGrade.Visible = False
        '
        'dgvcolFinalGrade
        '
        Me.dgvcolFinalGrade.DataPropertyName = "FinalGrade"
        Me.dgvcolFinalGrade.HeaderText = "dgvcolFinalGrade"
        Me.dgvcolFinalGrade.Name = "dgvcolFinalGrade"
        Me.dgvcolFinalGrade.ReadOnly = True
        Me.dgvcolFinalGrade.Visible = False
        '
        'dgvcolTargetGrade
        '
        Me.dgvcolTargetGrade.DataPropertyName = "TargetGrade"
        Me.dgvcolTargetGrade.HeaderText = "dgvcolTargetGrade"
        Me.dgvcolTargetGrade.Name = "dgvcolTargetGrade"
        Me.dgvcolTargetGrade.ReadOnly = True
        Me.dgvcolTargetGrade.Visible = False
        '
        'dgvcolRemarks
        '
        Me.dgvcolRemarks.DataPropertyName = "Remarks"
        Me.dgvcolRemarks.HeaderText = "dgvcolRemarks"
        Me.dgvcolRemarks.Name = "dgvcolRemarks"
        Me.dgvcolRemarks.ReadOnly = True
        Me.dgvcolRemarks.Visible = False
        '
        'dgvcolHidden
        '
        Me.dgvcolHidden.DataPropertyName = "Hidden"
        Me.dgvcolHidden.HeaderText = "dgvcolHidden"
        Me.dgvcolHidden.Name = "dgvcolHidden"
        Me.dgvcolHidden.ReadOnly = True
        Me.dgvcolHidden.Visible = False
        '
        'btnDel
        '
        Me.btnDel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnDel.Location = New System.Drawing.Point(709, 5)
        Me.btnDel.Name = "btnDel"
        Me.btnDel.Size = New System.Drawing.Size(75, 22)
        Me.btnDel.TabIndex = 4
        Me.btnDel.Text = "削除(&D)"
        Me.btnDel.UseVisualStyleBackColor = True
        '
        'btnMod
        '
        Me.btnMod.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnMod.Location = New System.Drawing.Point(628, 5)
        Me.btnMod.Name = "btnMod"
        Me.btnMod.Size = New System.Drawing.Size(75, 22)
        Me.btnMod.TabIndex = 3
        Me.btnMod.Text = "変更(&M)"
        Me.btnMod.UseVisualStyleBackColor = True
        '
        'btnAdd
        '
        Me.btnAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAdd.Location = New System.Drawing.Point(547, 5)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(75, 22)
        Me.btnAdd.TabIndex = 2
        Me.btnAdd.Text = "追加(&A)"
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'chkShowAll
        '
        Me.chkShowAll.AutoSize = True
        Me.chkShowAll.Location = New System.Drawing.Point(582, 12)
        Me.chkShowAll.Name = "chkShowAll"
        Me.chkShowAll.Size = New System.Drawing.Size(92, 16)
        Me.chkShowAll.TabIndex = 4
        Me.chkShowAll.Text = "すべて表示(&S)"
        '
        'chkOnlyIncompleted
        '
        Me.chkOnlyIncompleted.AutoSize = True
        Me.chkOnlyIncompleted.Location = New System.Drawing.Point(415, 12)
        Me.chkOnlyIncompleted.Name = "chkOnlyIncompleted"
        Me.chkOnlyIncompleted.Size = New System.Drawing.Size(115, 16)
        Me.chkOnlyIncompleted.TabIndex = 3
        Me.chkOnlyIncompleted.Text = "最終進化を除く(&O)"
        '
        'chkOnlyEvolution
        '
        Me.chkOnlyEvolution.AutoSize = True
        Me.chkOnlyEvolution.Location = New System.Drawing.Point(233, 12)
        Me.chkOnlyEvolution.Name = "chkOnlyEvolution"
        Me.chkOnlyEvolution.Size = New System.Drawing.Size(158, 16)
        Me.chkOnlyEvolution.TabIndex = 2
        Me.chkOnlyEvolution.Text = "進化予定カードだけ表示(&P)"
        '
        'cbAttribute1
        '
        Me.cbAttribute1.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbAttribute1.FormattingEnabled = True
        Me.cbAttribute1.Location = New System.Drawing.Point(57, 10)
        Me.cbAttribute1.Name = "cbAttribute1"
        Me.cbAttribute1.Size = New System.Drawing.Size(142, 20)
        Me.cbAttribute1.TabIndex = 1
        '
        'lblAttribute1
        '
        Me.lblAttribute1.AutoSize = True
        Me.lblAttribute1.Location = New System.Drawing.Point(6, 13)
        Me.lblAttribute1.Name = "lblAttribute1"
        Me.lblAttribute1.Size = New System.Drawing.Size(45, 12)
        Me.lblAttribute1.TabIndex = 0
        Me.lblAttribute1.Text = "属性(&R)"
        '
        'pnlSkillFilter
        '
        Me.pnlSkillFilter.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.pnlSkillFilter.Controls.Add(Me.chkSkill16)
        Me.pnlSkillFilter.Controls.Add(Me.chkSkill15)
        Me.pnlSkillFilter.Controls.Add(Me.chkSkill14)
        Me.pnlSkillFilter.Controls.Add(Me.chkSkill13)
        Me.pnlSkillFilter.Controls.Add(Me.chkSkill12)
        Me.pnlSkillFilter.Controls.Add(Me.chkSkill11)
        Me.pnlSkillFilter.Controls.Add(Me.chkSkill10)
        Me.pnlSkillFilter.Controls.Add(Me.chkSkill9)
        Me.pnlSkillFilter.Controls.Add(Me.chkSkill8)
        Me.pnlSkillFilter.Controls.Add(Me.chkSkill7)
        Me.pnlSkillFilter.Controls.Add(Me.chkSkill6)
        Me.pnlSkillFilter.Controls.Add(Me.chkSkill5)
        Me.pnlSkillFilter.Controls.Add(Me.chkSkill4)
        Me.pnlSkillFilter.Controls.Add(Me.chkSkill3)
        Me.pnlSkillFilter.Controls.Add(Me.chkSkill2)
        Me.pnlSkillFilter.Controls.Add(Me.chkSkill1)
        Me.pnlSkillFilter.Enabled = False
        Me.pnlSkillFilter.Location = New System.Drawing.Point(0, 36)
        Me.pnlSkillFilter.Name = "pnlSkillFilter"
        Me.pnlSkillFilter.Size = New System.Drawing.Size(891, 56)
        Me.pnlSkillFilter.TabIndex = 6
        '
        'chkSkill16
        '
        Me.chkSkill16.AutoSize = True
        Me.chkSkill16.Location = New System.Drawing.Point(810, 31)
        Me.chkSkill16.Name = "chkSkill16"
        Me.chkSkill16.Size = New System.Drawing.Size(72, 16)
        Me.chkSkill16.TabIndex = 15
        Me.chkSkill16.Text = "起死回生"
        Me.chkSkill16.UseVisualStyleBackColor = True
        '
        'chkSkill15
        '
        Me.chkSkill15.AutoSize = True
        Me.chkSkill15.Location = New System.Drawing.Point(683, 31)
        Me.chkSkill15.Name = "chkSkill15"
        Me.chkSkill15.Size = New System.Drawing.Size(94, 16)
        Me.chkSkill15.TabIndex = 14
        Me.chkSkill15.Text = "ステータスアップ"
        Me.chkSkill15.UseVisualStyleBackColor = True
        '
        'chkSkill14
        '
        Me.chkSkill14.AutoSize = True
        Me.chkSkill14.Location = New System.Drawing.Point(602, 31)
        Me.chkSkill14.Name = "chkSkill14"
        Me.chkSkill14.Size = New System.Drawing.Size(48, 16)
        Me.chkSkill14.TabIndex = 13
        Me.chkSkill14.Text = "短縮"
        Me.chkSkill14.UseVisualStyleBackColor = True
        '
        'chkSkill13
        '
        Me.chkSkill13.AutoSize = True
        Me.chkSkill13.Location = New System.Drawing.Point(503, 31)
        Me.chkSkill13.Name = "chkSkill13"
        Me.chkSkill13.Size = New System.Drawing.Size(66, 16)
        Me.chkSkill13.TabIndex = 12
        Me.chkSkill13.Text = "ＡＳ特攻"
        Me.chkSkill13.UseVisualStyleBackColor = True
        '
        'chkSkill12
        '
        Me.chkSkill12.AutoSize = True
        Me.chkSkill12.Location = New System.Drawing.Point(414, 31)
        Me.chkSkill12.Name = "chkSkill12"
        Me.chkSkill12.Size = New System.Drawing.Size(56, 16)
        Me.chkSkill12.TabIndex = 11
        Me.chkSkill12.Text = "見破り"
        Me.chkSkill12.UseVisualStyleBackColor = True
        '
        'chkSkill11
        '
        Me.chkSkill11.AutoSize = True
        Me.chkSkill11.Location = New System.Drawing.Point(315, 31)
        Me.chkSkill11.Name = "chkSkill11"
        Me.chkSkill11.Size = New System.Drawing.Size(66, 16)
        Me.chkSkill11.TabIndex = 10
        Me.chkSkill11.Text = "ＳＳ連撃"
        Me.chkSkill11.UseVisualStyleBackColor = True
        '
        'chkSkill10
        '
        Me.chkSkill10.AutoSize = True
        Me.chkSkill10.Location = New System.Drawing.Point(216, 31)
        Me.chkSkill10.Name = "chkSkill10"
        Me.chkSkill10.Size = New System.Drawing.Size(66, 16)
        Me.chkSkill10.TabIndex = 9
        Me.chkSkill10.Text = "ＡＳ連撃"
        Me.chkSkill10.UseVisualStyleBackColor = True
        '
        'chkSkill9
        '
        Me.chkSkill9.AutoSize = True
        Me.chkSkill9.Location = New System.Drawing.Point(147, 31)
        Me.chkSkill9.Name = "chkSkill9"
        Me.chkSkill9.Size = New System.Drawing.Size(36, 16)
        Me.chkSkill9.TabIndex = 8
        Me.chkSkill9.Text = "毒"
        Me.chkSkill9.UseVisualStyleBackColor = True
        '
        'chkSkill8
        '
        Me.chkSkill8.AutoSize = True
        Me.chkSkill8.Location = New System.Drawing.Point(8, 31)
        Me.chkSkill8.Name = "chkSkill8"
        Me.chkSkill8.Size = New System.Drawing.Size(106, 16)
        Me.chkSkill8.TabIndex = 7
        Me.chkSkill8.Text = "軽減（付与含む）"
        Me.chkSkill8.UseVisualStyleBackColor = True
        '
        'chkSkill7
        '
        Me.chkSkill7.AutoSize = True
        Me.chkSkill7.Location = New System.Drawing.Point(786, 9)
        Me.chkSkill7.Name = "chkSkill7"
        Me.chkSkill7.Size = New System.Drawing.Size(72, 16)
        Me.chkSkill7.TabIndex = 6
        Me.chkSkill7.Text = "戦後回復"
        Me.chkSkill7.UseVisualStyleBackColor = True
        '
        'chkSkill6
        '
        Me.chkSkill6.AutoSize = True
        Me.chkSkill6.Location = New System.Drawing.Point(623, 9)
        Me.chkSkill6.Name = "chkSkill6"
        Me.chkSkill6.Size = New System.Drawing.Size(120, 16)
        Me.chkSkill6.TabIndex = 5
        Me.chkSkill6.Text = "状態異常回復無効"
        Me.chkSkill6.UseVisualStyleBackColor = True
        '
        'chkSkill5
        '
        Me.chkSkill5.AutoSize = True
        Me.chkSkill5.Location = New System.Drawing.Point(438, 9)
        Me.chkSkill5.Name = "chkSkill5"
        Me.chkSkill5.Size = New System.Drawing.Size(142, 16)
        Me.chkSkill5.TabIndex = 4
        Me.chkSkill5.Text = "チェインプラス（付与含む）"
        Me.chkSkill5.UseVisualStyleBackColor = True
        '
        'chkSkill4
        '
        Me.chkSkill4.AutoSize = True
        Me.chkSkill4.Location = New System.Drawing.Point(317, 9)
        Me.chkSkill4.Name = "chkSkill4"
        Me.chkSkill4.Size = New System.Drawing.Size(78, 16)
        Me.chkSkill4.TabIndex = 3
        Me.chkSkill4.Text = "パネル変換"
        Me.chkSkill4.UseVisualStyleBackColor = True
        '
        'chkSkill3
        '
        Me.chkSkill3.AutoSize = True
        Me.chkSkill3.Location = New System.Drawing.Point(226, 9)
        Me.chkSkill3.Name = "chkSkill3"
        Me.chkSkill3.Size = New System.Drawing.Size(48, 16)
        Me.chkSkill3.TabIndex = 2
        Me.chkSkill3.Text = "遅延"
        Me.chkSkill3.UseVisualStyleBackColor = True
        '
        'chkSkill2
        '
        Me.chkSkill2.AutoSize = True
        Me.chkSkill2.Location = New System.Drawing.Point(117, 9)
        Me.chkSkill2.Name = "chkSkill2"
        Me.chkSkill2.Size = New System.Drawing.Size(66, 16)
        Me.chkSkill2.TabIndex = 1
        Me.chkSkill2.Text = "ＳＳ回復"
        Me.chkSkill2.UseVisualStyleBackColor = True
        '
        'chkSkill1
        '
        Me.chkSkill1.AutoSize = True
        Me.chkSkill1.Location = New System.Drawing.Point(8, 9)
        Me.chkSkill1.Name = "chkSkill1"
        Me.chkSkill1.Size = New System.Drawing.Size(66, 16)
        Me.chkSkill1.TabIndex = 0
        Me.chkSkill1.Text = "ＡＳ回復"
        Me.chkSkill1.UseVisualStyleBackColor = True
        '
        'lblSkillFilter
        '
        Me.lblSkillFilter.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblSkillFilter.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.lblSkillFilter.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblSkillFilter.Location = New System.Drawing.Point(737, 9)
        Me.lblSkillFilter.Name = "lblSkillFilter"
        Me.lblSkillFilter.Size = New System.Drawing.Size(146, 28)
        Me.lblSkillFilter.TabIndex = 5
        Me.lblSkillFilter.Text = "検索スキル設定を開く"
        Me.lblSkillFilter.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.tlpMaterials)
        Me.TabPage2.Controls.Add(Me.cbAttribute2)
        Me.TabPage2.Controls.Add(Me.lblAttribute2)
        Me.TabPage2.Location = New System.Drawing.Point(4, 23)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(892, 573)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "進化素材一覧"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'tlpMaterials
        '
        Me.tlpMaterials.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tlpMaterials.ColumnCount = 1
        Me.tlpMaterials.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpMaterials.Location = New System.Drawing.Point(3, 48)
        Me.tlpMaterials.Name = "tlpMaterials"
        Me.tlpMaterials.RowCount = 1
        Me.tlpMaterials.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpMaterials.Size = New System.Drawing.Size(886, 526)
        Me.tlpMaterials.TabIndex = 2
        '
        'cbAttribute2
        '
        Me.cbAttribute2.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbAttribute2.FormattingEnabled = True
        Me.cbAttribute2.Location = New System.Drawing.Point(57, 10)
        Me.cbAttribute2.Name = "cbAttribute2"
        Me.cbAttribute2.Size = New System.Drawing.Size(150, 20)
        Me.cbAttribute2.TabIndex = 1
        '
        'lblAttribute2
        '
        Me.lblAttribute2.AutoSize = True
        Me.lblAttribute2.Location = New System.Drawing.Point(6, 13)
        Me.lblAttribute2.Name = "lblAttribute2"
        Me.lblAttribute2.Size = New System.Drawing.Size(45, 12)
        Me.lblAttribute2.TabIndex = 0
        Me.lblAttribute2.Text = "属性(&R)"
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.cbAttribute3)
        Me.TabPage3.Controls.Add(Me.lblAttribute3)
        Me.TabPage3.Controls.Add(Me.tlpFullMaterials)
        Me.TabPage3.Location = New System.Drawing.Point(4, 23)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(892, 573)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "進化素材（最終）"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'cbAttribute3
        '
        Me.cbAttribute3.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbAttribute3.FormattingEnabled = True
        Me.cbAttribute3.Location = New System.Drawing.Point(57, 10)
        Me.cbAttribute3.Name = "cbAttribute3"
        Me.cbAttribute3.Size = New System.Drawing.Size(150, 20)
        Me.cbAttribute3.TabIndex = 5
        '
        'lblAttribute3
        '
        Me.lblAttribute3.AutoSize = True
        Me.lblAttribute3.Location = New System.Drawing.Point(6, 13)
        Me.lblAttribute3.Name = "lblAttribute3"
        Me.lblAttribute3.Size = New System.Drawing.Size(45, 12)
        Me.lblAttribute3.TabIndex = 4
        Me.lblAttribute3.Text = "属性(&R)"
        '
        'tlpFullMaterials
        '
        Me.tlpFullMaterials.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tlpFullMaterials.ColumnCount = 1
        Me.tlpFullMaterials.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpFullMaterials.Location = New System.Drawing.Point(3, 48)
        Me.tlpFullMaterials.Name = "tlpFullMaterials"
        Me.tlpFullMaterials.RowCount = 1
        Me.tlpFullMaterials.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tlpFullMaterials.Size = New System.Drawing.Size(886, 526)
        Me.tlpFullMaterials.TabIndex = 3
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.chkEditPresentBox)
        Me.TabPage4.Controls.Add(Me.chkShowAllPresents)
        Me.TabPage4.Controls.Add(Me.cbPresentAttribute)
        Me.TabPage4.Controls.Add(Me.lblPresentAttribute)
        Me.TabPage4.Controls.Add(Me.lblPresentBox)
        Me.TabPage4.Controls.Add(Me.dgvPresentBox)
        Me.TabPage4.Controls.Add(Me.cbPresentName)
        Me.TabPage4.Controls.Add(Me.lblPresentName)
        Me.TabPage4.Controls.Add(Me.cbPresentGrade)
        Me.TabPage4.Controls.Add(Me.lblPresentGrade)
        Me.TabPage4.Controls.Add(Me.cbPresentMaterial)
        Me.TabPage4.Controls.Add(Me.lblPresentMaterial)
        Me.TabPage4.Location = New System.Drawing.Point(4, 23)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Size = New System.Drawing.Size(892, 573)
        Me.TabPage4.TabIndex = 3
        Me.TabPage4.Text = "プレゼントボックス"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'chkEditPresentBox
        '
        Me.chkEditPresentBox.AutoSize = True
        Me.chkEditPresentBox.Location = New System.Drawing.Point(680, 36)
        Me.chkEditPresentBox.Name = "chkEditPresentBox"
        Me.chkEditPresentBox.Size = New System.Drawing.Size(91, 16)
        Me.chkEditPresentBox.TabIndex = 11
        Me.chkEditPresentBox.Text = "編集モード(&E)"
        '
        'chkShowAllPresents
        '
        Me.chkShowAllPresents.AutoSize = True
        Me.chkShowAllPresents.Location = New System.Drawing.Point(792, 36)
        Me.chkShowAllPresents.Name = "chkShowAllPresents"
        Me.chkShowAllPresents.Size = New System.Drawing.Size(92, 16)
        Me.chkShowAllPresents.TabIndex = 8
        Me.chkShowAllPresents.Text = "すべて表示(&S)"
        '
        'cbPresentAttribute
        '
        Me.cbPresentAttribute.FormattingEnabled = True
        Me.cbPresentAttribute.Location = New System.Drawing.Point(783, 10)
        Me.cbPresentAttribute.Name = "cbPresentAttribute"
        Me.cbPresentAttribute.Size = New System.Drawing.Size(101, 20)
        Me.cbPresentAttribute.TabIndex = 7
        '
        'lblPresentAttribute
        '
        Me.lblPresentAttribute.AutoSize = True
        Me.lblPresentAttribute.Location = New System.Drawing.Point(732, 13)
        Me.lblPresentAttribute.Name = "lblPresentAttribute"
        Me.lblPresentAttribute.Size = New System.Drawing.Size(45, 12)
        Me.lblPresentAttribute.TabIndex = 6
        Me.lblPresentAttribute.Text = "属性(&A)"
        '
        'lblPresentBox
        '
        Me.lblPresentBox.AutoSize = True
        Me.lblPresentBox.Location = New System.Drawing.Point(6, 39)
        Me.lblPresentBox.Name = "lblPresentBox"
        Me.lblPresentBox.Size = New System.Drawing.Size(43, 12)
        Me.lblPresentBox.TabIndex = 9
        Me.lblPresentBox.Text = "一覧(&L)"
        '
        'dgvPresentBox
        '
        Me.dgvPresentBox.AllowUserToResizeRows = False
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.Lavender
        Me.dgvPresentBox.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle2
        Me.dgvPresentBox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvPresentBox.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvPresentBox.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.pbcolPage, Me.pbcolName, Me.pbcolGrade, Me.pbcolAttribute, Me.pbcolId, Me.pbcolDeleted, Me.pbcolNumber})
        Me.dgvPresentBox.ContextMenuStrip = Me.cmsPresentBox
        Me.dgvPresentBox.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.dgvPresentBox.Location = New System.Drawing.Point(8, 55)
        Me.dgvPresentBox.MultiSelect = False
        Me.dgvPresentBox.Name = "dgvPresentBox"
        Me.dgvPresentBox.RowTemplate.Height = 21
        Me.dgvPresentBox.ShowCellToolTips = False
        Me.dgvPresentBox.Size = New System.Drawing.Size(878, 512)
        Me.dgvPresentBox.StandardTab = True
        Me.dgvPresentBox.TabIndex = 10
        '
        'pbcolPage
        '
        Me.pbcolPage.DataPropertyName = "Page"
        Me.pbcolPage.HeaderText = "ページ"
        Me.pbcolPage.Name = "pbcolPage"
        Me.pbcolPage.ReadOnly = True
        Me.pbcolPage.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.pbcolPage.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.pbcolPage.Width = 80
        '
        'pbcolName
        '
        Me.pbcolName.DataPropertyName = "Name"
        Me.pbcolName.HeaderText = "名称"
        Me.pbcolName.Name = "pbcolName"
        Me.pbcolName.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.pbcolName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.pbcolName.Width = 320
        '
        'pbcolGrade
        '
        Me.pbcolGrade.DataPropertyName = "Grade"
        Me.pbcolGrade.HeaderText = "グレード"
        Me.pbcolGrade.Name = "pbcolGrade"
        Me.pbcolGrade.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.pbcolGrade.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.pbcolGrade.Width = 80
        '
        'pbcolAttribute
        '
        Me.pbcolAttribute.DataPropertyName = "AttributeId"
        Me.pbcolAttribute.DisplayStyle = System.Windows.Forms.DataGridViewComboBoxDisplayStyle.Nothing
        Me.pbcolAttribute.HeaderText = "属性"
        Me.pbcolAttribute.Name = "pbcolAttribute"
        Me.pbcolAttribute.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.pbcolAttribute.Width = 80
        '
        'pbcolId
        '
        Me.pbcolId.DataPropertyName = "Id"
        Me.pbcolId.HeaderText = "Id"
        Me.pbcolId.Name = "pbcolId"
        Me.pbcolId.ReadOnly = True
        Me.pbcolId.Width = 50
        '
        'pbcolDeleted
        '
        Me.pbcolDeleted.DataPropertyName = "Deleted"
        Me.pbcolDeleted.HeaderText = "Deleted"
        Me.pbcolDeleted.Name = "pbcolDeleted"
        Me.pbcolDeleted.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.pbcolDeleted.Visible = False
        Me.pbcolDeleted.Width = 60
        '
        'pbcolNumber
        '
        Me.pbcolNumber.DataPropertyName = "Number"
        Me.pbcolNumber.HeaderText = "Number"
        Me.pbcolNumber.Name = "pbcolNumber"
        Me.pbcolNumber.ReadOnly = True
        Me.pbcolNumber.Visible = False
        Me.pbcolNumber.Width = 70
        '
        'cmsPresentBox
        '
        Me.cmsPresentBox.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmipbCleanUp})
        Me.cmsPresentBox.Name = "cmsPresentBox"
        Me.cmsPresentBox.Size = New System.Drawing.Size(204, 26)
        '
        'tsmipbCleanUp
        '
        Me.tsmipbCleanUp.Name = "tsmipbCleanUp"
        Me.tsmipbCleanUp.Size = New System.Drawing.Size(203, 22)
        Me.tsmipbCleanUp.Text = "削除された項目の整理(&D)"
        '
        'cbPresentName
        '
        Me.cbPresentName.FormattingEnabled = True
        Me.cbPresentName.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.cbPresentName.Location = New System.Drawing.Point(59, 10)
        Me.cbPresentName.Name = "cbPresentName"
        Me.cbPresentName.Size = New System.Drawing.Size(220, 20)
        Me.cbPresentName.TabIndex = 1
        '
        'lblPresentName
        '
        Me.lblPresentName.AutoSize = True
        Me.lblPresentName.Location = New System.Drawing.Point(8, 13)
        Me.lblPresentName.Name = "lblPresentName"
        Me.lblPresentName.Size = New System.Drawing.Size(45, 12)
        Me.lblPresentName.TabIndex = 0
        Me.lblPresentName.Text = "名称(&N)"
        '
        'cbPresentGrade
        '
        Me.cbPresentGrade.FormattingEnabled = True
        Me.cbPresentGrade.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.cbPresentGrade.Location = New System.Drawing.Point(605, 10)
        Me.cbPresentGrade.Name = "cbPresentGrade"
        Me.cbPresentGrade.Size = New System.Drawing.Size(101, 20)
        Me.cbPresentGrade.TabIndex = 5
        '
        'lblPresentGrade
        '
        Me.lblPresentGrade.AutoSize = True
        Me.lblPresentGrade.Location = New System.Drawing.Point(541, 13)
        Me.lblPresentGrade.Name = "lblPresentGrade"
        Me.lblPresentGrade.Size = New System.Drawing.Size(58, 12)
        Me.lblPresentGrade.TabIndex = 4
        Me.lblPresentGrade.Text = "グレード(&G)"
        '
        'cbPresentMaterial
        '
        Me.cbPresentMaterial.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbPresentMaterial.FormattingEnabled = True
        Me.cbPresentMaterial.Location = New System.Drawing.Point(394, 10)
        Me.cbPresentMaterial.Name = "cbPresentMaterial"
        Me.cbPresentMaterial.Size = New System.Drawing.Size(121, 20)
        Me.cbPresentMaterial.TabIndex = 3
        '
        'lblPresentMaterial
        '
        Me.lblPresentMaterial.AutoSize = True
        Me.lblPresentMaterial.Location = New System.Drawing.Point(314, 13)
        Me.lblPresentMaterial.Name = "lblPresentMaterial"
        Me.lblPresentMaterial.Size = New System.Drawing.Size(73, 12)
        Me.lblPresentMaterial.TabIndex = 2
        Me.lblPresentMaterial.Text = "進化カード(&V)"
        '
        'formMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(900, 600)
        Me.Controls.Add(Me.tabMain)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(908, 627)
        Me.Name = "formMain"
        Me.Text = "魔法使いと黒猫のウィズ - カード管理"
        Me.tabMain.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.pnlList.ResumeLayout(False)
        Me.pnlList.PerformLayout()
        CType(Me.dgvList, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlSkillFilter.ResumeLayout(False)
        Me.pnlSkillFilter.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.TabPage4.ResumeLayout(False)
        Me.TabPage4.PerformLayout()
        CType(Me.dgvPresentBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.cmsPresentBox.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents chkOnlyEvolution As System.Windows.Forms.CheckBox
    Private WithEvents cbAttribute1 As System.Windows.Forms.ComboBox
    Private WithEvents lblAttribute1 As System.Windows.Forms.Label
    Private WithEvents TabPage2 As System.Windows.Forms.TabPage
    Private WithEvents tabMain As System.Windows.Forms.TabControl
    Private WithEvents TabPage1 As System.Windows.Forms.TabPage
    Private WithEvents cbAttribute2 As System.Windows.Forms.ComboBox
    Private WithEvents lblAttribute2 As System.Windows.Forms.Label
    Private WithEvents tlpMaterials As System.Windows.Forms.TableLayoutPanel
    Private WithEvents chkOnlyIncompleted As System.Windows.Forms.CheckBox
    Private WithEvents TabPage3 As System.Windows.Forms.TabPage
    Private WithEvents cbAttribute3 As System.Windows.Forms.ComboBox
    Private WithEvents lblAttribute3 As System.Windows.Forms.Label
    Private WithEvents tlpFullMaterials As System.Windows.Forms.TableLayoutPanel
    Private WithEvents chkShowAll As System.Windows.Forms.CheckBox
    Private WithEvents ttList As System.Windows.Forms.ToolTip
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents cbPresentMaterial As System.Windows.Forms.ComboBox
    Friend WithEvents lblPresentMaterial As System.Windows.Forms.Label
    Friend WithEvents cbPresentGrade As System.Windows.Forms.ComboBox
    Friend WithEvents lblPresentGrade As System.Windows.Forms.Label
    Private WithEvents lblPresentBox As System.Windows.Forms.Label
    Private WithEvents dgvPresentBox As System.Windows.Forms.DataGridView
    Friend WithEvents cbPresentName As System.Windows.Forms.ComboBox
    Friend WithEvents lblPresentName As System.Windows.Forms.Label
    Friend WithEvents cbPresentAttribute As System.Windows.Forms.ComboBox
    Friend WithEvents lblPresentAttribute As System.Windows.Forms.Label
    Private WithEvents chkShowAllPresents As System.Windows.Forms.CheckBox
    Private WithEvents chkEditPresentBox As System.Windows.Forms.CheckBox
    Friend WithEvents pbcolPage As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents pbcolName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents pbcolGrade As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents pbcolAttribute As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents pbcolId As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents pbcolDeleted As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents pbcolNumber As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cmsPresentBox As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents tsmipbCleanUp As System.Windows.Forms.ToolStripMenuItem
    Private WithEvents btnEvolve As System.Windows.Forms.Button
    Private WithEvents lblList As System.Windows.Forms.Label
    Private WithEvents dgvList As System.Windows.Forms.DataGridView
    Private WithEvents btnDel As System.Windows.Forms.Button
    Private WithEvents btnMod As System.Windows.Forms.Button
    Private WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents pnlList As System.Windows.Forms.Panel
    Friend WithEvents pnlSkillFilter As System.Windows.Forms.Panel
    Friend WithEvents chkSkill16 As System.Windows.Forms.CheckBox
    Friend WithEvents chkSkill15 As System.Windows.Forms.CheckBox
    Friend WithEvents chkSkill14 As System.Windows.Forms.CheckBox
    Friend WithEvents chkSkill13 As System.Windows.Forms.CheckBox
    Friend WithEvents chkSkill12 As System.Windows.Forms.CheckBox
    Friend WithEvents chkSkill11 As System.Windows.Forms.CheckBox
    Friend WithEvents chkSkill10 As System.Windows.Forms.CheckBox
    Friend WithEvents chkSkill9 As System.Windows.Forms.CheckBox
    Friend WithEvents chkSkill8 As System.Windows.Forms.CheckBox
    Friend WithEvents chkSkill7 As System.Windows.Forms.CheckBox
    Friend WithEvents chkSkill6 As System.Windows.Forms.CheckBox
    Friend WithEvents chkSkill5 As System.Windows.Forms.CheckBox
    Friend WithEvents chkSkill4 As System.Windows.Forms.CheckBox
    Friend WithEvents chkSkill3 As System.Windows.Forms.CheckBox
    Friend WithEvents chkSkill2 As System.Windows.Forms.CheckBox
    Friend WithEvents chkSkill1 As System.Windows.Forms.CheckBox
    Friend WithEvents lblSkillFilter As System.Windows.Forms.Label
    Friend WithEvents dgvcolAttribute As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgvcolName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgvcolCategory As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgvcolCost As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgvcolLevel As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgvcolHP As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgvcolATK As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgvcolEstimation As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgvcolGrade As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgvcolFinal As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgvcolTarget As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgvcolId As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgvcolAttributeId As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgvcolCurrentGrade As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgvcolFinalGrade As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgvcolTargetGrade As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgvcolRemarks As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgvcolHidden As System.Windows.Forms.DataGridViewTextBoxColumn

End Class
End Namespace
