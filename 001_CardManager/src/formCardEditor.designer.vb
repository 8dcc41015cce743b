Namespace CardManager
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class formCardEditor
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
        Me.lblAttribute = New System.Windows.Forms.Label
        Me.txtName = New System.Windows.Forms.TextBox
        Me.lblName = New System.Windows.Forms.Label
        Me.txtEstimation = New System.Windows.Forms.TextBox
        Me.lblEstimation = New System.Windows.Forms.Label
        Me.txtLevel = New System.Windows.Forms.TextBox
        Me.lblLevel = New System.Windows.Forms.Label
        Me.txtHP = New System.Windows.Forms.TextBox
        Me.lblHP = New System.Windows.Forms.Label
        Me.txtATK = New System.Windows.Forms.TextBox
        Me.lblATK = New System.Windows.Forms.Label
        Me.cbAttribute = New System.Windows.Forms.ComboBox
        Me.dgvGradeList = New BoundDataGridView
        Me.dgvcolGradeId = New ValueMemberComboBoxColumn
        Me.dgvcolCardId = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.dgvcolIndex = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.dgvMaterials = New BoundDataGridView
        Me.matcolMaterialId = New ValueMemberComboBoxColumn
        Me.matcolGradeId = New ValueMemberComboBoxColumn
        Me.matcolCardId = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.matcolIndex = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.matcolCount = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.lblGradeList = New System.Windows.Forms.Label
        Me.lblMaterials = New System.Windows.Forms.Label
        Me.cbGrade = New System.Windows.Forms.ComboBox
        Me.lblGrade = New System.Windows.Forms.Label
        Me.cbTarget = New System.Windows.Forms.ComboBox
        Me.lblTarget = New System.Windows.Forms.Label
        Me.txtCost = New System.Windows.Forms.TextBox
        Me.lblCost = New System.Windows.Forms.Label
        Me.txtRemarks = New System.Windows.Forms.TextBox
        Me.lblRemarks = New System.Windows.Forms.Label
        Me.cbCategory = New System.Windows.Forms.ComboBox
        Me.lblCategory = New System.Windows.Forms.Label
        Me.chkHidden = New System.Windows.Forms.CheckBox
        Me.txtRuby = New System.Windows.Forms.TextBox
        Me.lblRuby = New System.Windows.Forms.Label
        Me.gbSkill = New System.Windows.Forms.GroupBox
        Me.chkSkill16 = New System.Windows.Forms.CheckBox
        Me.chkSkill15 = New System.Windows.Forms.CheckBox
        Me.chkSkill14 = New System.Windows.Forms.CheckBox
        Me.chkSkill13 = New System.Windows.Forms.CheckBox
        Me.chkSkill12 = New System.Windows.Forms.CheckBox
        Me.chkSkill11 = New System.Windows.Forms.CheckBox
        Me.chkSkill10 = New System.Windows.Forms.CheckBox
        Me.chkSkill9 = New System.Windows.Forms.CheckBox
        Me.chkSkill8 = New System.Windows.Forms.CheckBox
        Me.chkSkill7 = New System.Windows.Forms.CheckBox
        Me.chkSkill6 = New System.Windows.Forms.CheckBox
        Me.chkSkill5 = New System.Windows.Forms.CheckBox
        Me.chkSkill4 = New System.Windows.Forms.CheckBox
        Me.chkSkill3 = New System.Windows.Forms.CheckBox
        Me.chkSkill2 = New System.Windows.Forms.CheckBox
        Me.chkSkill1 = New System.Windows.Forms.CheckBox
        CType(Me.dgvGradeList, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgvMaterials, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.gbSkill.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblAttribute
        '
        Me.lblAttribute.AutoSize = True
        Me.lblAttribute.Location = New System.Drawing.Point(12, 15)
        Me.lblAttribute.Name = "lblAttribute"
        Me.lblAttribute.Size = New System.Drawing.Size(45, 12)
        Me.lblAttribute.TabIndex = 29
        Me.lblAttribute.Text = "属性(&A)"
        '
        'txtName
        '
        Me.txtName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtName.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.txtName.Location = New System.Drawing.Point(83, 35)
        Me.txtName.MaxLength = 32
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(398, 19)
        Me.txtName.TabIndex = 1
        '
        'lblName
        '
        Me.lblName.AutoSize = True
        Me.lblName.Location = New System.Drawing.Point(12, 38)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(45, 12)
        Me.lblName.TabIndex = 0
        Me.lblName.Text = "名称(&N)"
        '
        'txtEstimation
        '
        Me.txtEstimation.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtEstimation.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.txtEstimation.Location = New System.Drawing.Point(83, 104)
        Me.txtEstimation.MaxLength = 3
        Me.txtEstimation.Name = "txtEstimation"
        Me.txtEstimation.Size = New System.Drawing.Size(398, 19)
        Me.txtEstimation.TabIndex = 7
        '
        'lblEstimation
        '
        Me.lblEstimation.AutoSize = True
        Me.lblEstimation.Location = New System.Drawing.Point(12, 107)
        Me.lblEstimation.Name = "lblEstimation"
        Me.lblEstimation.Size = New System.Drawing.Size(44, 12)
        Me.lblEstimation.TabIndex = 6
        Me.lblEstimation.Text = "評価(&E)"
        '
        'txtLevel
        '
        Me.txtLevel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtLevel.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.txtLevel.Location = New System.Drawing.Point(83, 150)
        Me.txtLevel.MaxLength = 3
        Me.txtLevel.Name = "txtLevel"
        Me.txtLevel.Size = New System.Drawing.Size(398, 19)
        Me.txtLevel.TabIndex = 11
        '
        'lblLevel
        '
        Me.lblLevel.AutoSize = True
        Me.lblLevel.Location = New System.Drawing.Point(12, 153)
        Me.lblLevel.Name = "lblLevel"
        Me.lblLevel.Size = New System.Drawing.Size(48, 12)
        Me.lblLevel.TabIndex = 10
        Me.lblLevel.Text = "レベル(&L)"
        '
        'txtHP
        '
        Me.txtHP.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtHP.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.txtHP.Location = New System.Drawing.Point(83, 173)
        Me.txtHP.MaxLength = 4
        Me.txtHP.Name = "txtHP"
        Me.txtHP.Size = New System.Drawing.Size(398, 19)
        Me.txtHP.TabIndex = 13
        '
        'lblHP
        '
        Me.lblHP.AutoSize = True
        Me.lblHP.Location = New System.Drawing.Point(12, 176)
        Me.lblHP.Name = "lblHP"
        Me.lblHP.Size = New System.Drawing.Size(36, 12)
        Me.lblHP.TabIndex = 12
        Me.lblHP.Text = "HP(&H)"
        '
        'txtATK
        '
        Me.txtATK.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtATK.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.txtATK.Location = New System.Drawing.Point(83, 196)
        Me.txtATK.MaxLength = 4
        Me.txtATK.Name = "txtATK"
        Me.txtATK.Size = New System.Drawing.Size(398, 19)
        Me.txtATK.TabIndex = 15
        '
        'lblATK
        '
        Me.lblATK.AutoSize = True
        Me.lblATK.Location = New System.Drawing.Point(12, 199)
        Me.lblATK.Name = "lblATK"
        Me.lblATK.Size = New System.Drawing.Size(56, 12)
        Me.lblATK.TabIndex = 14
        Me.lblATK.Text = "攻撃力(&T)"
        '
        'cbAttribute
        '
        Me.cbAttribute.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbAttribute.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbAttribute.FormattingEnabled = True
        Me.cbAttribute.Location = New System.Drawing.Point(83, 11)
        Me.cbAttribute.Name = "cbAttribute"
        Me.cbAttribute.Size = New System.Drawing.Size(140, 20)
        Me.cbAttribute.TabIndex = 30
        '
        'dgvGradeList
        '
        Me.dgvGradeList.AllowUserToResizeColumns = False
        Me.dgvGradeList.AllowUserToResizeRows = False
        Me.dgvGradeList.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.dgvGradeList.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgvGradeList.ColumnHeadersVisible = False
        Me.dgvGradeList.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.dgvcolGradeId, Me.dgvcolCardId, Me.dgvcolIndex})
        Me.dgvGradeList.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.dgvGradeList.Location = New System.Drawing.Point(14, 434)
        Me.dgvGradeList.MultiSelect = False
        Me.dgvGradeList.Name = "dgvGradeList"
        Me.dgvGradeList.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.dgvGradeList.RowTemplate.Height = 21
        Me.dgvGradeList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.dgvGradeList.Size = New System.Drawing.Size(145, 192)
        Me.dgvGradeList.StandardTab = True
        Me.dgvGradeList.TabIndex = 24
        '
        'dgvcolGradeId
        '
        Me.dgvcolGradeId.DataPropertyName = "GradeId"
        Me.dgvcolGradeId.DisplayStyle = System.Windows.Forms.DataGridViewComboBoxDisplayStyle.Nothing
        Me.dgvcolGradeId.HeaderText = "GradeId"
        Me.dgvcolGradeId.MaxDropDownItems = 12
        Me.dgvcolGradeId.Name = "dgvcolGradeId"
        Me.dgvcolGradeId.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvcolGradeId.Width = 82
        '
        'dgvcolCardId
        '
        Me.dgvcolCardId.DataPropertyName = "CardId"
        Me.dgvcolCardId.HeaderText = "CardId"
        Me.dgvcolCardId.Name = "dgvcolCardId"
        Me.dgvcolCardId.ReadOnly = True
        Me.dgvcolCardId.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvcolCardId.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.dgvcolCardId.Visible = False
        '
        'dgvcolIndex
        '
        Me.dgvcolIndex.DataPropertyName = "Index"
        Me.dgvcolIndex.HeaderText = "Index"
        Me.dgvcolIndex.Name = "dgvcolIndex"
        Me.dgvcolIndex.ReadOnly = True
        Me.dgvcolIndex.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgvcolIndex.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.dgvcolIndex.Visible = False
        '
        'dgvMaterials
        '
        Me.dgvMaterials.AllowUserToAddRows = False
        Me.dgvMaterials.AllowUserToResizeColumns = False
        Me.dgvMaterials.AllowUserToResizeRows = False
        Me.dgvMaterials.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgvMaterials.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.dgvMaterials.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.matcolMaterialId, Me.matcolGradeId, Me.matcolCardId, Me.matcolIndex, Me.matcolCount})
        Me.dgvMaterials.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.dgvMaterials.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.dgvMaterials.Location = New System.Drawing.Point(165, 434)
        Me.dgvMaterials.MultiSelect = False
        Me.dgvMaterials.Name = "dgvMaterials"
        Me.dgvMaterials.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.dgvMaterials.RowTemplate.Height = 21
        Me.dgvMaterials.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.dgvMaterials.Size = New System.Drawing.Size(316, 192)
        Me.dgvMaterials.StandardTab = True
        Me.dgvMaterials.TabIndex = 26
        '
        'matcolMaterialId
        '
        Me.matcolMaterialId.DataPropertyName = "MaterialId"
        Me.matcolMaterialId.DisplayStyle = System.Windows.Forms.DataGridViewComboBoxDisplayStyle.Nothing
        Me.matcolMaterialId.HeaderText = "名称"
        Me.matcolMaterialId.Name = "matcolMaterialId"
        Me.matcolMaterialId.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        Me.matcolMaterialId.Width = 116
        '
        'matcolGradeId
        '
        Me.matcolGradeId.DataPropertyName = "GradeId"
        Me.matcolGradeId.DisplayStyle = System.Windows.Forms.DataGridViewComboBoxDisplayStyle.Nothing
        Me.matcolGradeId.HeaderText = "グレード"
        Me.matcolGradeId.MaxDropDownItems = 12
        Me.matcolGradeId.Name = "matcolGradeId"
        Me.matcolGradeId.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.matcolGradeId.Width = 76
        '
        'matcolCardId
        '
        Me.matcolCardId.DataPropertyName = "CardId"
        Me.matcolCardId.HeaderText = "CardId"
        Me.matcolCardId.Name = "matcolCardId"
        Me.matcolCardId.ReadOnly = True
        Me.matcolCardId.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.matcolCardId.Visible = False
        '
        'matcolIndex
        '
        Me.matcolIndex.DataPropertyName = "Index"
        Me.matcolIndex.HeaderText = "Index"
        Me.matcolIndex.Name = "matcolIndex"
        Me.matcolIndex.ReadOnly = True
        Me.matcolIndex.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.matcolIndex.Visible = False
        '
        'matcolCount
        '
        Me.matcolCount.DataPropertyName = "Count"
        Me.matcolCount.HeaderText = "枚数"
        Me.matcolCount.Name = "matcolCount"
        Me.matcolCount.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.matcolCount.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.matcolCount.Width = 60
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.btnOK, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.btnCancel, 1, 0)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(200, 642)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 1
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(282, 31)
        Me.TableLayoutPanel1.TabIndex = 28
        '
        'btnOK
        '
        Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnOK.Enabled = False
        Me.btnOK.Location = New System.Drawing.Point(25, 2)
        Me.btnOK.Margin = New System.Windows.Forms.Padding(2)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(114, 27)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "OK(&O)"
        '
        'btnCancel
        '
        Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(166, 2)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(2)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(114, 27)
        Me.btnCancel.TabIndex = 1
        Me.btnCancel.Text = "キャンセル"
        '
        'lblGradeList
        '
        Me.lblGradeList.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblGradeList.AutoSize = True
        Me.lblGradeList.Location = New System.Drawing.Point(12, 417)
        Me.lblGradeList.Name = "lblGradeList"
        Me.lblGradeList.Size = New System.Drawing.Size(82, 12)
        Me.lblGradeList.TabIndex = 23
        Me.lblGradeList.Text = "グレード一覧(&R)"
        '
        'lblMaterials
        '
        Me.lblMaterials.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.lblMaterials.AutoSize = True
        Me.lblMaterials.Location = New System.Drawing.Point(163, 417)
        Me.lblMaterials.Name = "lblMaterials"
        Me.lblMaterials.Size = New System.Drawing.Size(74, 12)
        Me.lblMaterials.TabIndex = 25
        Me.lblMaterials.Text = "進化カード(&M)"
        '
        'cbGrade
        '
        Me.cbGrade.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbGrade.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbGrade.FormattingEnabled = True
        Me.cbGrade.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.cbGrade.Location = New System.Drawing.Point(83, 219)
        Me.cbGrade.Name = "cbGrade"
        Me.cbGrade.Size = New System.Drawing.Size(139, 20)
        Me.cbGrade.TabIndex = 17
        '
        'lblGrade
        '
        Me.lblGrade.AutoSize = True
        Me.lblGrade.Location = New System.Drawing.Point(13, 223)
        Me.lblGrade.Name = "lblGrade"
        Me.lblGrade.Size = New System.Drawing.Size(58, 12)
        Me.lblGrade.TabIndex = 16
        Me.lblGrade.Text = "グレード(&G)"
        '
        'cbTarget
        '
        Me.cbTarget.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbTarget.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbTarget.FormattingEnabled = True
        Me.cbTarget.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.cbTarget.Location = New System.Drawing.Point(83, 243)
        Me.cbTarget.Name = "cbTarget"
        Me.cbTarget.Size = New System.Drawing.Size(139, 20)
        Me.cbTarget.TabIndex = 19
        '
        'lblTarget
        '
        Me.lblTarget.AutoSize = True
        Me.lblTarget.Location = New System.Drawing.Point(13, 247)
        Me.lblTarget.Name = "lblTarget"
        Me.lblTarget.Size = New System.Drawing.Size(44, 12)
        Me.lblTarget.TabIndex = 18
        Me.lblTarget.Text = "目標(&P)"
        '
        'txtCost
        '
        Me.txtCost.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCost.ImeMode = System.Windows.Forms.ImeMode.Disable
        Me.txtCost.Location = New System.Drawing.Point(83, 127)
        Me.txtCost.MaxLength = 3
        Me.txtCost.Name = "txtCost"
        Me.txtCost.Size = New System.Drawing.Size(398, 19)
        Me.txtCost.TabIndex = 9
        '
        'lblCost
        '
        Me.lblCost.AutoSize = True
        Me.lblCost.Location = New System.Drawing.Point(12, 130)
        Me.lblCost.Name = "lblCost"
        Me.lblCost.Size = New System.Drawing.Size(46, 12)
        Me.lblCost.TabIndex = 8
        Me.lblCost.Text = "コスト(&C)"
        '
        'txtRemarks
        '
        Me.txtRemarks.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtRemarks.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.txtRemarks.Location = New System.Drawing.Point(83, 267)
        Me.txtRemarks.MaxLength = 120
        Me.txtRemarks.Multiline = True
        Me.txtRemarks.Name = "txtRemarks"
        Me.txtRemarks.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtRemarks.Size = New System.Drawing.Size(399, 42)
        Me.txtRemarks.TabIndex = 21
        '
        'lblRemarks
        '
        Me.lblRemarks.AutoSize = True
        Me.lblRemarks.Location = New System.Drawing.Point(13, 270)
        Me.lblRemarks.Name = "lblRemarks"
        Me.lblRemarks.Size = New System.Drawing.Size(53, 12)
        Me.lblRemarks.TabIndex = 20
        Me.lblRemarks.Text = "コメント(&K)"
        '
        'cbCategory
        '
        Me.cbCategory.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cbCategory.FormattingEnabled = True
        Me.cbCategory.ImeMode = System.Windows.Forms.ImeMode.Hiragana
        Me.cbCategory.Location = New System.Drawing.Point(83, 80)
        Me.cbCategory.Name = "cbCategory"
        Me.cbCategory.Size = New System.Drawing.Size(139, 20)
        Me.cbCategory.TabIndex = 5
        '
        'lblCategory
        '
        Me.lblCategory.AutoSize = True
        Me.lblCategory.Location = New System.Drawing.Point(12, 84)
        Me.lblCategory.Name = "lblCategory"
        Me.lblCategory.Size = New System.Drawing.Size(44, 12)
        Me.lblCategory.TabIndex = 4
        Me.lblCategory.Text = "種族(&Y)"
        '
        'chkHidden
        '
        Me.chkHidden.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.chkHidden.AutoSize = True
        Me.chkHidden.Location = New System.Drawing.Point(15, 642)
        Me.chkHidden.Name = "chkHidden"
        Me.chkHidden.Size = New System.Drawing.Size(112, 16)
        Me.chkHidden.TabIndex = 27
        Me.chkHidden.Text = "一覧表示しない(&I)"
        Me.chkHidden.UseVisualStyleBackColor = True
        '
        'txtRuby
        '
        Me.txtRuby.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtRuby.ImeMode = System.Windows.Forms.ImeMode.Katakana
        Me.txtRuby.Location = New System.Drawing.Point(83, 58)
        Me.txtRuby.MaxLength = 16
        Me.txtRuby.Name = "txtRuby"
        Me.txtRuby.Size = New System.Drawing.Size(398, 19)
        Me.txtRuby.TabIndex = 3
        '
        'lblRuby
        '
        Me.lblRuby.AutoSize = True
        Me.lblRuby.Location = New System.Drawing.Point(12, 61)
        Me.lblRuby.Name = "lblRuby"
        Me.lblRuby.Size = New System.Drawing.Size(59, 12)
        Me.lblRuby.TabIndex = 2
        Me.lblRuby.Text = "ふりがな(&U)"
        '
        'gbSkill
        '
        Me.gbSkill.Controls.Add(Me.chkSkill16)
        Me.gbSkill.Controls.Add(Me.chkSkill15)
        Me.gbSkill.Controls.Add(Me.chkSkill14)
        Me.gbSkill.Controls.Add(Me.chkSkill13)
        Me.gbSkill.Controls.Add(Me.chkSkill12)
        Me.gbSkill.Controls.Add(Me.chkSkill11)
        Me.gbSkill.Controls.Add(Me.chkSkill10)
        Me.gbSkill.Controls.Add(Me.chkSkill9)
        Me.gbSkill.Controls.Add(Me.chkSkill8)
        Me.gbSkill.Controls.Add(Me.chkSkill7)
        Me.gbSkill.Controls.Add(Me.chkSkill6)
        Me.gbSkill.Controls.Add(Me.chkSkill5)
        Me.gbSkill.Controls.Add(Me.chkSkill4)
        Me.gbSkill.Controls.Add(Me.chkSkill3)
        Me.gbSkill.Controls.Add(Me.chkSkill2)
        Me.gbSkill.Controls.Add(Me.chkSkill1)
        Me.gbSkill.Location = New System.Drawing.Point(12, 317)
        Me.gbSkill.Name = "gbSkill"
        Me.gbSkill.Size = New System.Drawing.Size(470, 87)
        Me.gbSkill.TabIndex = 22
        Me.gbSkill.TabStop = False
        Me.gbSkill.Text = "スキル"
        '
        'chkSkill16
        '
        Me.chkSkill16.AutoSize = True
        Me.chkSkill16.Location = New System.Drawing.Point(392, 64)
        Me.chkSkill16.Name = "chkSkill16"
        Me.chkSkill16.Size = New System.Drawing.Size(72, 16)
        Me.chkSkill16.TabIndex = 15
        Me.chkSkill16.Text = "起死回生"
        Me.chkSkill16.UseVisualStyleBackColor = True
        '
        'chkSkill15
        '
        Me.chkSkill15.AutoSize = True
        Me.chkSkill15.Location = New System.Drawing.Point(288, 64)
        Me.chkSkill15.Name = "chkSkill15"
        Me.chkSkill15.Size = New System.Drawing.Size(94, 16)
        Me.chkSkill15.TabIndex = 14
        Me.chkSkill15.Text = "ステータスアップ"
        Me.chkSkill15.UseVisualStyleBackColor = True
        '
        'chkSkill14
        '
        Me.chkSkill14.AutoSize = True
        Me.chkSkill14.Location = New System.Drawing.Point(230, 64)
        Me.chkSkill14.Name = "chkSkill14"
        Me.chkSkill14.Size = New System.Drawing.Size(48, 16)
        Me.chkSkill14.TabIndex = 13
        Me.chkSkill14.Text = "短縮"
        Me.chkSkill14.UseVisualStyleBackColor = True
        '
        'chkSkill13
        '
        Me.chkSkill13.AutoSize = True
        Me.chkSkill13.Location = New System.Drawing.Point(154, 64)
        Me.chkSkill13.Name = "chkSkill13"
        Me.chkSkill13.Size = New System.Drawing.Size(66, 16)
        Me.chkSkill13.TabIndex = 12
        Me.chkSkill13.Text = "ＡＳ特攻"
        Me.chkSkill13.UseVisualStyleBackColor = True
        '
        'chkSkill12
        '
        Me.chkSkill12.AutoSize = True
        Me.chkSkill12.Location = New System.Drawing.Point(88, 64)
        Me.chkSkill12.Name = "chkSkill12"
        Me.chkSkill12.Size = New System.Drawing.Size(56, 16)
        Me.chkSkill12.TabIndex = 11
        Me.chkSkill12.Text = "見破り"
        Me.chkSkill12.UseVisualStyleBackColor = True
        '
        'chkSkill11
        '
        Me.chkSkill11.AutoSize = True
        Me.chkSkill11.Location = New System.Drawing.Point(12, 64)
        Me.chkSkill11.Name = "chkSkill11"
        Me.chkSkill11.Size = New System.Drawing.Size(66, 16)
        Me.chkSkill11.TabIndex = 10
        Me.chkSkill11.Text = "ＳＳ連撃"
        Me.chkSkill11.UseVisualStyleBackColor = True
        '
        'chkSkill10
        '
        Me.chkSkill10.AutoSize = True
        Me.chkSkill10.Location = New System.Drawing.Point(398, 42)
        Me.chkSkill10.Name = "chkSkill10"
        Me.chkSkill10.Size = New System.Drawing.Size(66, 16)
        Me.chkSkill10.TabIndex = 9
        Me.chkSkill10.Text = "ＡＳ連撃"
        Me.chkSkill10.UseVisualStyleBackColor = True
        '
        'chkSkill9
        '
        Me.chkSkill9.AutoSize = True
        Me.chkSkill9.Location = New System.Drawing.Point(349, 42)
        Me.chkSkill9.Name = "chkSkill9"
        Me.chkSkill9.Size = New System.Drawing.Size(36, 16)
        Me.chkSkill9.TabIndex = 8
        Me.chkSkill9.Text = "毒"
        Me.chkSkill9.UseVisualStyleBackColor = True
        '
        'chkSkill8
        '
        Me.chkSkill8.AutoSize = True
        Me.chkSkill8.Location = New System.Drawing.Point(230, 42)
        Me.chkSkill8.Name = "chkSkill8"
        Me.chkSkill8.Size = New System.Drawing.Size(106, 16)
        Me.chkSkill8.TabIndex = 7
        Me.chkSkill8.Text = "軽減（付与含む）"
        Me.chkSkill8.UseVisualStyleBackColor = True
        '
        'chkSkill7
        '
        Me.chkSkill7.AutoSize = True
        Me.chkSkill7.Location = New System.Drawing.Point(145, 42)
        Me.chkSkill7.Name = "chkSkill7"
        Me.chkSkill7.Size = New System.Drawing.Size(72, 16)
        Me.chkSkill7.TabIndex = 6
        Me.chkSkill7.Text = "戦後回復"
        Me.chkSkill7.UseVisualStyleBackColor = True
        '
        'chkSkill6
        '
        Me.chkSkill6.AutoSize = True
        Me.chkSkill6.Location = New System.Drawing.Point(12, 42)
        Me.chkSkill6.Name = "chkSkill6"
        Me.chkSkill6.Size = New System.Drawing.Size(120, 16)
        Me.chkSkill6.TabIndex = 5
        Me.chkSkill6.Text = "状態異常回復無効"
        Me.chkSkill6.UseVisualStyleBackColor = True
        '
        'chkSkill5
        '
        Me.chkSkill5.AutoSize = True
        Me.chkSkill5.Location = New System.Drawing.Point(322, 20)
        Me.chkSkill5.Name = "chkSkill5"
        Me.chkSkill5.Size = New System.Drawing.Size(142, 16)
        Me.chkSkill5.TabIndex = 4
        Me.chkSkill5.Text = "チェインプラス（付与含む）"
        Me.chkSkill5.UseVisualStyleBackColor = True
        '
        'chkSkill4
        '
        Me.chkSkill4.AutoSize = True
        Me.chkSkill4.Location = New System.Drawing.Point(231, 20)
        Me.chkSkill4.Name = "chkSkill4"
        Me.chkSkill4.Size = New System.Drawing.Size(78, 16)
        Me.chkSkill4.TabIndex = 3
        Me.chkSkill4.Text = "パネル変換"
        Me.chkSkill4.UseVisualStyleBackColor = True
        '
        'chkSkill3
        '
        Me.chkSkill3.AutoSize = True
        Me.chkSkill3.Location = New System.Drawing.Point(170, 20)
        Me.chkSkill3.Name = "chkSkill3"
        Me.chkSkill3.Size = New System.Drawing.Size(48, 16)
        Me.chkSkill3.TabIndex = 2
        Me.chkSkill3.Text = "遅延"
        Me.chkSkill3.UseVisualStyleBackColor = True
        '
        'chkSkill2
        '
        Me.chkSkill2.AutoSize = True
        Me.chkSkill2.Location = New System.Drawing.Point(91, 20)
        Me.chkSkill2.Name = "chkSkill2"
        Me.chkSkill2.Size = New System.Drawing.Size(66, 16)
        Me.chkSkill2.TabIndex = 1
        Me.chkSkill2.Text = "ＳＳ回復"
        Me.chkSkill2.UseVisualStyleBackColor = True
        '
        'chkSkill1
        '
        Me.chkSkill1.AutoSize = True
        Me.chkSkill1.Location = New System.Drawing.Point(12, 20)
        Me.chkSkill1.Name = "chkSkill1"
        Me.chkSkill1.Size = New System.Drawing.Size(66, 16)
        Me.chkSkill1.TabIndex = 0
        Me.chkSkill1.Text = "ＡＳ回復"
        Me.chkSkill1.UseVisualStyleBackColor = True
        '
        'formCardEditor
        '
        Me.AcceptButton = Me.btnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(494, 676)
        Me.Controls.Add(Me.gbSkill)
        Me.Controls.Add(Me.txtRuby)
        Me.Controls.Add(Me.lblRuby)
        Me.Controls.Add(Me.chkHidden)
        Me.Controls.Add(Me.cbCategory)
        Me.Controls.Add(Me.lblCategory)
        Me.Controls.Add(Me.txtRemarks)
        Me.Controls.Add(Me.lblRemarks)
        Me.Controls.Add(Me.txtCost)
        Me.Controls.Add(Me.lblCost)
        Me.Controls.Add(Me.cbTarget)
        Me.Controls.Add(Me.lblTarget)
        Me.Controls.Add(Me.cbGrade)
        Me.Controls.Add(Me.lblGrade)
        Me.Controls.Add(Me.lblMaterials)
        Me.Controls.Add(Me.lblGradeList)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.dgvMaterials)
        Me.Controls.Add(Me.dgvGradeList)
        Me.Controls.Add(Me.cbAttribute)
        Me.Controls.Add(Me.txtATK)
        Me.Controls.Add(Me.lblATK)
        Me.Controls.Add(Me.txtHP)
        Me.Controls.Add(Me.lblHP)
        Me.Controls.Add(Me.txtLevel)
        Me.Controls.Add(Me.lblLevel)
        Me.Controls.Add(Me.txtEstimation)
        Me.Controls.Add(Me.lblEstimation)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.lblAttribute)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "formCardEditor"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "情報入力"
        CType(Me.dgvGradeList, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgvMaterials, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.gbSkill.ResumeLayout(False)
        Me.gbSkill.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Private WithEvents btnOK As System.Windows.Forms.Button
    Private WithEvents btnCancel As System.Windows.Forms.Button
    Private WithEvents dgvGradeList As System.Windows.Forms.DataGridView
    Private WithEvents dgvMaterials As System.Windows.Forms.DataGridView
    Private WithEvents lblAttribute As System.Windows.Forms.Label
    Private WithEvents txtName As System.Windows.Forms.TextBox
    Private WithEvents lblName As System.Windows.Forms.Label
    Private WithEvents txtEstimation As System.Windows.Forms.TextBox
    Private WithEvents lblEstimation As System.Windows.Forms.Label
    Private WithEvents txtLevel As System.Windows.Forms.TextBox
    Private WithEvents lblLevel As System.Windows.Forms.Label
    Private WithEvents txtHP As System.Windows.Forms.TextBox
    Private WithEvents lblHP As System.Windows.Forms.Label
    Private WithEvents txtATK As System.Windows.Forms.TextBox
    Private WithEvents lblATK As System.Windows.Forms.Label
    Private WithEvents cbAttribute As System.Windows.Forms.ComboBox
    Private WithEvents lblGradeList As System.Windows.Forms.Label
    Private WithEvents lblMaterials As System.Windows.Forms.Label
    Private WithEvents cbGrade As System.Windows.Forms.ComboBox
    Private WithEvents lblGrade As System.Windows.Forms.Label
    Private WithEvents cbTarget As System.Windows.Forms.ComboBox
    Private WithEvents lblTarget As System.Windows.Forms.Label
    Private WithEvents txtCost As System.Windows.Forms.TextBox
    Private WithEvents lblCost As System.Windows.Forms.Label
    Private WithEvents txtRemarks As System.Windows.Forms.TextBox
    Private WithEvents lblRemarks As System.Windows.Forms.Label
    Private WithEvents cbCategory As System.Windows.Forms.ComboBox
    Private WithEvents lblCategory As System.Windows.Forms.Label
    Private WithEvents chkHidden As System.Windows.Forms.CheckBox
    Private WithEvents txtRuby As System.Windows.Forms.TextBox
    Private WithEvents lblRuby As System.Windows.Forms.Label
    Friend WithEvents dgvcolGradeId As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents dgvcolCardId As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents dgvcolIndex As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents matcolMaterialId As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents matcolGradeId As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents matcolCardId As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents matcolIndex As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents matcolCount As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents gbSkill As System.Windows.Forms.GroupBox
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
    Friend WithEvents chkSkill16 As System.Windows.Forms.CheckBox
End Class
End Namespace
