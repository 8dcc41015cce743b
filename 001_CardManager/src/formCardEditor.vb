' Provides a dialog that creates or edits one card, together with its ordered list of grade steps
' and the materials each step needs, all held in DataTables loaded over OLE DB. Both constructors
' run InitializeDataSources, which fills the card, step and material tables for mCardId and binds
' the master tables to the combos and grid columns. The editing constructor then copies the loaded
' card row into the controls. While editing, the current row of the step grid sets a RowFilter
' that limits the material grid to that step, and validating the step grid rebuilds the step list
' behind the grade combos. On OK, ApplySettings copies the controls into the card row, renumbers
' the steps, deletes materials of dropped steps, and then UpdateDatabase writes all three tables
' in one transaction.
Imports System.Data.OleDb

Namespace CardManager
Public Class formCardEditor

#Region "構築・破棄"

    ''' <summary>
    ''' Constructor for a new card: mCardId keeps its field default of -1, so every load query in
    ''' InitializeDataSources filters on -1 and the attribute defaults to the parent form's current
    ''' attribute.
    ''' </summary>
    Public Sub New(ByVal Parent As formMain)

        ' この呼び出しはデザイナで必要です。

        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        mParentForm = Parent
        mConnectionString = Parent.ConnectionString

        ' The combos receive their DataSource here, so this call must come before any
        ' SelectedValue is assigned, or the assignment would have no list to match against.
        InitializeDataSources()

        cbAttribute.SelectedValue = Parent.AttributeId
        ' Binding a DataSource selects the first item, so the category is cleared afterwards to
        ' leave a new card without a category.
        cbCategory.SelectedIndex = -1

        chkSkill1.Checked = False
        chkSkill2.Checked = False
        chkSkill3.Checked = False
        chkSkill4.Checked = False
        chkSkill5.Checked = False
        chkSkill6.Checked = False
        chkSkill7.Checked = False
        chkSkill8.Checked = False
        chkSkill9.Checked = False
        chkSkill10.Checked = False
        chkSkill11.Checked = False
        chkSkill12.Checked = False
        chkSkill13.Checked = False
        chkSkill14.Checked = False
        chkSkill15.Checked = False

    End Sub

    ''' <summary>
    ''' Editing constructor: mCardId must be set before InitializeDataSources, because every load
    ''' query embeds it in its WHERE clause.
    ''' </summary>
    Public Sub New(ByVal Parent As formMain, ByVal CardId As Integer)

        ' この呼び出しはデザイナで必要です。

        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

        mParentForm = Parent
        mConnectionString = Parent.ConnectionString
        mCardId = CardId

        InitializeDataSources()

        ' The card query filters on Id, so the first row of the loaded card table is the card
        ' being edited.
        Dim Row As CardTableRow = mCardTable.ItemAt(0)

        cbAttribute.SelectedValue = Row.AttributeId
        txtName.Text = Row.CardName
        txtRuby.Text = Row.Phonetic
        cbCategory.Text = Row.Category

        Dim LocalEstimation As Single
        Dim LocalGradeIndex As Integer
        Dim SkillArray() As Boolean
        Dim ShortNumber As Int16
        Dim ControlValue As String = ""

        ' Zero counts as unset and is shown as an empty box; UpdateCardTable turns an empty box
        ' back into 0 because TryParse fails on "". For example, Cost 0 gives "", and saving that
        ' gives 0 again.
        LocalEstimation = Row.Estimation
        If LocalEstimation <> 0 Then
            ' The Single is turned into text by implicit conversion when it is assigned to the
            ' String.
            ControlValue = LocalEstimation
        End If
        txtEstimation.Text = ControlValue

        ControlValue = ""
        ShortNumber = Row.Cost
        If ShortNumber <> 0 Then
            ControlValue = ShortNumber
        End If
        txtCost.Text = ControlValue

        ControlValue = ""
        ShortNumber = Row.Level
        If ShortNumber <> 0 Then
            ControlValue = ShortNumber
        End If
        txtLevel.Text = ControlValue

        ControlValue = ""
        ShortNumber = Row.HP
        If ShortNumber <> 0 Then
            ControlValue = ShortNumber
        End If
        txtHP.Text = ControlValue

        ControlValue = ""
        ShortNumber = Row.ATK
        If ShortNumber <> 0 Then
            ControlValue = ShortNumber
        End If
        txtATK.Text = ControlValue

        LocalGradeIndex = Row.CurrentGrade
        ' A grade index of 0 counts as unset, so the combo keeps the item that binding selected
        ' instead of being moved.
        If LocalGradeIndex > 0 Then
            cbGrade.SelectedValue = LocalGradeIndex
        End If

        LocalGradeIndex = Row.TargetGrade
        If LocalGradeIndex > 0 Then
            cbTarget.SelectedValue = LocalGradeIndex
        End If

        txtRemarks.Text = Row.Remarks
        chkHidden.Checked = Row.Hidden

        ' The skill array is read at positions 0 to 15, which map to check boxes 1 to 16.
        ' UpdateCardTable writes the same sixteen positions back in the same order.
        SkillArray = Row.Skills
        chkSkill1.Checked = SkillArray(0)
        chkSkill2.Checked = SkillArray(1)
        chkSkill3.Checked = SkillArray(2)
        chkSkill4.Checked = SkillArray(3)
        chkSkill5.Checked = SkillArray(4)
        chkSkill6.Checked = SkillArray(5)
        chkSkill7.Checked = SkillArray(6)
        chkSkill8.Checked = SkillArray(7)
        chkSkill9.Checked = SkillArray(8)
        chkSkill10.Checked = SkillArray(9)
        chkSkill11.Checked = SkillArray(10)
        chkSkill12.Checked = SkillArray(11)
        chkSkill13.Checked = SkillArray(12)
        chkSkill14.Checked = SkillArray(13)
        chkSkill15.Checked = SkillArray(14)
        chkSkill16.Checked = SkillArray(15)

        ' The load left material adding switched off with a filter of -1; adding is turned back on
        ' when the card already has steps.
        If mGradeIndexTable.Rows.Count > 0 Then
            dgvMaterials.AllowUserToAddRows = True
        End If

    End Sub

    ''' <summary>
    ''' Loads every table over one connection, which closes at End Using, and then binds the results
    ''' to controls. The typed tables are filled first, so the step and material grids have their
    ''' rows when they are bound at the end.
    ''' </summary>
    Private Sub InitializeDataSources()

        Dim AttributeMaster As System.Data.DataTable
        Dim CategoryMaster As System.Data.DataTable
        Dim MaterialMaster As System.Data.DataTable

        Using Connection As New OleDbConnection(mConnectionString)
            Connection.Open()

            LoadCardTable(Connection)
            LoadGradeIndexTable(Connection)
            LoadMaterialTable(Connection)
            LoadMaterialGradeTable(Connection)

            mGradeMaster = LoadMaster(Connection, "GradeMaster")
            mGradeIndexList = LoadGradeIndexList(Connection)
            AttributeMaster = LoadMaster(Connection, "AttributeMaster")
            CategoryMaster = LoadMaster(Connection, "CategoryMaster")
            MaterialMaster = LoadMaster(Connection, "MaterialMaster")
        End Using

        ' The Id in the first row of the material master becomes the material assigned to each new
        ' material row.
        mMaterialDefaultId = MaterialMaster.Rows(0)("Id")

        With cbAttribute
            .DisplayMember = "Name"
            .ValueMember = "Id"
            .DataSource = AttributeMaster.DefaultView
        End With

        ' No ValueMember is set because the card stores the category as the combo's text, not as
        ' an id.
        With cbCategory
            .DisplayMember = "Name"
            .DataSource = CategoryMaster.DefaultView
        End With

        With cbGrade
            .DisplayMember = "Name"
            .ValueMember = "Index"
            .DataSource = mGradeIndexList.DefaultView
        End With

        ' cbTarget gets its own DataView over the same table. Binding it to the DefaultView used
        ' by cbGrade would give both combos one shared current position, so choosing one would
        ' move the other.
        With cbTarget
            .DisplayMember = "Name"
            .ValueMember = "Index"
            .DataSource = New DataView(mGradeIndexList)
        End With

        ' Grade cells in the step grid show every grade in the master; the grade cells in the
        ' material grid are narrowed per row while they are being edited.
        With dgvcolGradeId
            .DisplayMember = "Name"
            .ValueMember = "Id"
            .DataSource = mGradeMaster.DefaultView
        End With

        With matcolMaterialId
            .DisplayMember = "Name"
            .ValueMember = "Id"
            .DataSource = MaterialMaster
        End With

        With matcolGradeId
            .DisplayMember = "Name"
            .ValueMember = "Id"
            .DataSource = mGradeMaster.DefaultView
        End With

        ' Columns are not generated, so only the designer's columns appear and are bound to the
        ' table's fields.
        With dgvGradeList
            .AutoGenerateColumns = False '列を自動生成しない
            .DataSource = mGradeIndexTable
        End With

        With dgvMaterials
            .AutoGenerateColumns = False '列を自動生成しない
            .DataSource = mMaterialTable
        End With

    End Sub

    ''' <summary>
    ''' Fills the card table with the row whose Id is mCardId. The adapter only reads the command
    ''' when Fill runs, so the command text can be set after the adapter is created.
    ''' </summary>
    Private Sub LoadCardTable(ByVal Connection As OleDbConnection)

        Using Command As New OleDbCommand
            Command.Connection = Connection

            Using Adapter As New OleDbDataAdapter(Command)
                Command.CommandText = _
                  "SELECT * FROM " & mCardTable.TableName & _
                  " WHERE Id=" & mCardId & ";"
                Adapter.Fill(mCardTable)
            End Using
        End Using

    End Sub

    Private Sub LoadGradeIndexTable(ByVal Connection As OleDbConnection)

        Using Command As New OleDbCommand
            Command.Connection = Connection

            Using Adapter As New OleDbDataAdapter(Command)
                Command.CommandText = _
                  "SELECT * FROM " & mGradeIndexTable.TableName & _
                  " WHERE CardId=" & mCardId & " ORDER BY INDEX;"
                Adapter.Fill(mGradeIndexTable)
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Returns the Index and Name pairs for this card's steps. This table backs both grade combos
    ''' and is later kept in step by RefreshGradeIndexList.
    ''' </summary>
    Private Function LoadGradeIndexList(ByVal Connection As OleDbConnection) As System.Data.DataTable

        Dim Dest As New System.Data.DataTable()

        Using Command As New OleDbCommand
            Command.Connection = Connection

            Using Adapter As New OleDbDataAdapter(Command)
                Command.CommandText = _
                    "SELECT Index,Name FROM GradeIndexList" & _
                    " WHERE CardId=" & mCardId & ";"
                Adapter.Fill(Dest)
            End Using
        End Using

        Return Dest

    End Function

    ''' <summary>
    ''' Brings mGradeIndexList into line with the step rows that are not deleted, in table order.
    ''' List rows are reused by position, and OldIndex counts the live steps. For example, with
    ''' steps of Index 0, 1 and 2 and the middle one deleted, list positions 0 and 1 get Index 0 and
    ''' 2, and the third list row is removed. Index values are only renumbered later, by
    ''' UpdateGradeIndexTable.
    ''' </summary>
    Private Sub RefreshGradeIndexList()

        Dim NewRow As DataRow
        Dim GradeIndex As GradeIndexTableRow
        Dim GradeId As Integer
        Dim GradeName As String
        Dim OldIndex As Integer = 0
        Dim Index As Integer
        Dim Rows() As DataRow

        For Each GradeIndex In mGradeIndexTable.Rows

            If GradeIndex.RowState <> DataRowState.Deleted Then
                Index = GradeIndex.Index
                GradeId = GradeIndex.GradeId

                ' The grade name is looked up by id; an id with no match in the master is shown as
                ' "---".
                Rows = mGradeMaster.Select("Id=" & GradeId)

                If Not Rows Is Nothing AndAlso Rows.Length > 0 Then
                    GradeName = Rows(0)("Name")
                Else
                    GradeName = "---"
                End If

                ' An existing list row at this position is reused, and only the values that differ
                ' are written into it.
                If OldIndex < mGradeIndexList.Rows.Count Then
                    NewRow = mGradeIndexList.Rows(OldIndex)
                    If CInt(NewRow("Index")) <> Index Then
                        NewRow("Index") = Index
                    End If
                    If CStr(NewRow("Name")) <> GradeName Then
                        NewRow("Name") = GradeName
                    End If
                Else
                    NewRow = mGradeIndexList.NewRow
                    NewRow("Index") = Index
                    NewRow("Name") = GradeName
                    mGradeIndexList.Rows.Add(NewRow)
                End If
                OldIndex += 1
            End If
        Next

        ' Entries past the remaining steps belong to removed steps. Mono clears the combos' choices
        ' when an entry is removed, so a choice that remains is put back.
        Dim Grade As Object = cbGrade.SelectedValue
        Dim Target As Object = cbTarget.SelectedValue
        Do While mGradeIndexList.Rows.Count > OldIndex
            mGradeIndexList.Rows.RemoveAt(OldIndex)
        Loop
        If Grade IsNot Nothing Then cbGrade.SelectedValue = Grade
        If Target IsNot Nothing Then cbTarget.SelectedValue = Target

    End Sub

    ''' <summary>
    ''' Loads all material rows for the card, ordered by step and then by material. The filter of -1
    ''' hides them until a step is chosen, because steps are numbered from 0.
    ''' </summary>
    Private Sub LoadMaterialTable(ByVal Connection As OleDbConnection)

        Using Command As New OleDbCommand
            Command.Connection = Connection

            Using Adapter As New OleDbDataAdapter(Command)
                Command.CommandText = _
                  "SELECT * FROM " & mMaterialTable.TableName & _
                  " WHERE CardId=" & mCardId & " ORDER BY Index,MaterialId;"
                Adapter.Fill(mMaterialTable)
            End Using
        End Using

        UpdateMaterialListView(-1)

    End Sub

    ''' <summary>
    ''' Builds one row for each pairing of a grade with a material that the MaterialFilter table
    ''' allows. This table narrows the grade choices for a material and supplies its default grade.
    ''' </summary>
    Private Sub LoadMaterialGradeTable(ByVal Connection As OleDbConnection)

        Using Command As New OleDbCommand
            Command.Connection = Connection

            Using Adapter As New OleDbDataAdapter(Command)
                Command.CommandText = _
                  "SELECT GM.*,MF.MaterialId FROM GradeMaster AS GM" & _
                  " INNER JOIN MaterialFilter AS MF" & _
                  " ON GM.Id=MF.GradeId;"
                Adapter.Fill(mMaterialGradeTable)
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Reads a whole table by name into a new DataTable.
    ''' </summary>
    Private Function LoadMaster(ByVal Connection As OleDbConnection, ByVal TableName As String) As System.Data.DataTable

        Dim Master As New System.Data.DataTable

        Using Command As New OleDbCommand
            Command.Connection = Connection

            Using Adapter As New OleDbDataAdapter(Command)
                Command.CommandText = "SELECT * FROM " & TableName & ";"
                Adapter.Fill(Master)
            End Using
        End Using

        Return Master

    End Function

    ''' <summary>
    ''' Shows only the materials of the step at the given index. New rows are allowed only for a
    ''' real step, so each added row has a valid Index. For example, Index 2 sets the filter
    ''' "Index=2", while -1 shows nothing and blocks adding.
    ''' </summary>
    Private Sub UpdateMaterialListView(ByVal Index As Integer)

        mMaterialTable.DefaultView.RowFilter = "Index=" & Index
        dgvMaterials.AllowUserToAddRows = (Index >= 0)

    End Sub

    ''' <summary>
    ''' OK is enabled only while a name has been entered.
    ''' </summary>
    Private Sub ControlOk()

        btnOK.Enabled = (txtName.Text.Length > 0)

    End Sub

#End Region

#Region "内容変更・反映"

    ''' <summary>
    ''' Copies the controls into the card row, creating a new row when the table is empty. The new
    ''' row is added to the table only at the end, after all its fields are set.
    ''' </summary>
    Private Sub UpdateCardTable()

        Dim Row As CardTableRow
        Dim LocalName As String
        Dim LocalRuby As String
        Dim LocalSingle As Single
        Dim LocalShort As Short
        Dim Last As Integer
        Dim Data As DataRowView

        If mCardTable.Rows.Count > 0 Then
            Row = mCardTable.ItemAt(0)
        Else
            Row = mCardTable.NewCardTableRow
        End If

        Row.AttributeId = cbAttribute.SelectedValue

        LocalName = txtName.Text
        Row.CardName = LocalName

        LocalRuby = txtRuby.Text
        ' An empty reading falls back to the card name.
        If LocalRuby = "" Then LocalRuby = LocalName
        Row.Phonetic = LocalRuby

        Row.Category = cbCategory.Text

        ' Text that is empty or does not parse is stored as 0, which matches the constructor
        ' showing 0 as an empty box.
        If (Single.TryParse(txtEstimation.Text, LocalSingle)) Then
            Row.Estimation = LocalSingle
        Else
            Row.Estimation = 0
        End If

        If (Int16.TryParse(txtCost.Text, LocalShort)) Then
            Row.Cost = LocalShort
        Else
            Row.Cost = 0
        End If

        If (Int16.TryParse(txtLevel.Text, LocalShort)) Then
            Row.Level = LocalShort
        Else
            Row.Level = 0
        End If

        If (Int16.TryParse(txtHP.Text, LocalShort)) Then
            Row.HP = LocalShort
        Else
            Row.HP = 0
        End If

        If (Int16.TryParse(txtATK.Text, LocalShort)) Then
            Row.ATK = LocalShort
        Else
            Row.ATK = 0
        End If

        With cbGrade
            ' A combo with no choice leaves the stored grade value unchanged rather than resetting
            ' it.
            If .SelectedIndex >= 0 Then
                Row.CurrentGrade = .SelectedValue
            End If
        End With

        With cbTarget
            If .SelectedIndex >= 0 Then
                Row.TargetGrade = .SelectedValue
            End If
        End With

        ' The target grade is never below the current one. For example, current 3 with target 1 is
        ' saved as target 3.
        If Row.TargetGrade < Row.CurrentGrade Then Row.TargetGrade = Row.CurrentGrade

        ' The final grade is the Index of the last entry in the grade combo, which is the card's
        ' last step. For example, entries with Index 0 to 4 give 4, and an empty list gives 0. The
        ' items are DataRowViews because the combo is bound to a DataView.
        With cbGrade
            Last = .Items.Count - 1
            If Last >= 0 Then
                Data = .Items(Last)
                Row.FinalGrade = Data("Index")
            Else
                Row.FinalGrade = 0
            End If
        End With

        Row.Remarks = txtRemarks.Text.Trim

        Row.Hidden = chkHidden.Checked

        Row.Skills = New Boolean() _
          {chkSkill1.Checked, chkSkill2.Checked, chkSkill3.Checked, chkSkill4.Checked, _
           chkSkill5.Checked, chkSkill6.Checked, chkSkill7.Checked, chkSkill8.Checked, _
           chkSkill9.Checked, chkSkill10.Checked, chkSkill11.Checked, chkSkill12.Checked, _
           chkSkill13.Checked, chkSkill14.Checked, chkSkill15.Checked, chkSkill16.Checked}

        If mCardTable.Rows.Count = 0 Then
            mCardTable.Rows.Add(Row)
        End If

    End Sub

    ''' <summary>
    ''' Renumbers the live steps 0, 1, 2 and so on in table order, then deletes each material row
    ''' whose Index is at or above the live step count. For example, with four steps and one
    ''' deleted, the steps become 0 to 2 and the material rows with Index 3 are deleted.
    ''' </summary>
    Private Sub UpdateGradeIndexTable()

        Dim Row As GradeIndexTableRow
        Dim NewIndex As Short = 0

        For i As Integer = 0 To mGradeIndexTable.Rows.Count - 1
            Row = mGradeIndexTable.ItemAt(i)
            If Row.RowState <> DataRowState.Deleted Then
                Row.Index = NewIndex
                NewIndex += 1
            End If
        Next

        Dim Rows() As MaterialTableRow = _
          mMaterialTable.Select("Index>=" & NewIndex)

        For Each MatRow As MaterialTableRow In Rows
            MatRow.Delete()
        Next

    End Sub

    ''' <summary>
    ''' Reads the identity value made by the card insert on the same connection and transaction. It
    ''' then stamps that value on every step and material row, so that their inserts refer to the
    ''' new card. It must run right after the card table is written and before the child tables.
    ''' </summary>
    Private Sub ResetCardId(ByVal Transaction As OleDbTransaction)

        Using NewId As New OleDbCommand("SELECT @@IDENTITY")
            NewId.Transaction = Transaction
            NewId.Connection = Transaction.Connection
            mCardId = CInt(NewId.ExecuteScalar)
        End Using

        For Each Row As GradeIndexTableRow In mGradeIndexTable.Rows
            Row.CardId = mCardId
        Next

        For Each Row As MaterialTableRow In mMaterialTable.Rows
            Row.CardId = mCardId
        Next

    End Sub

    ''' <summary>
    ''' The change flags are read before anything is written. When no table has changed, the method
    ''' returns True without opening a connection. The writes go card first, then steps, then
    ''' materials, inside one transaction. Any exception rolls the transaction back, shows its
    ''' message and returns False. Only after a commit is the parent form told which card changed.
    ''' </summary>
    Private Function UpdateDatabase() As Boolean

        Dim NeedUpdateCard As Boolean = mCardTable.Changed
        Dim NeedUpdateIndex As Boolean = mGradeIndexTable.Changed
        Dim NeedUpdateMaterial As Boolean = mMaterialTable.Changed

        If NeedUpdateCard = False AndAlso _
          NeedUpdateIndex = False AndAlso _
          NeedUpdateMaterial = False Then
            Return True
        End If

        Using Connection As New OleDbConnection(mConnectionString)
            Connection.Open()

            Using Transaction As OleDbTransaction = Connection.BeginTransaction
                Try
                    If NeedUpdateCard Then
                        mCardTable.UpdateMdb(Transaction)
                        If mCardId < 0 Then
                            ResetCardId(Transaction)
                        End If
                    End If

                    ' A card id that is still negative would leave the child rows without a valid
                    ' card, so everything is rolled back and the save stops.
                    If mCardId < 0 Then
                        Transaction.Rollback()
                        Environment.MessageBox("CardIdが不正です。", MsgBoxStyle.Exclamation, "CardManager", False)
                        Return False
                    End If

                    If NeedUpdateIndex Then
                        mGradeIndexTable.UpdateMdb(Transaction)
                    End If
                    If NeedUpdateMaterial Then
                        mMaterialTable.UpdateMdb(Transaction)
                    End If

                    Transaction.Commit()
                Catch ex As Exception
                    Transaction.Rollback()
                    Environment.MessageBox(ex.Message, MsgBoxStyle.Exclamation, "CardManager", False)
                    Return False
                End Try
            End Using
        End Using

        mParentForm.ListItemChanged(mCardId)

        Return True

    End Function

    ''' <summary>
    ''' The in-memory updates run before the database write, so an exception from either one is
    ''' reported the same way and the dialog stays open.
    ''' </summary>
    Private Function ApplySettings() As Boolean

        Try
            UpdateCardTable()
            UpdateGradeIndexTable()
            Return UpdateDatabase()
        Catch ex As Exception
            Environment.MessageBox(ex.Message, MsgBoxStyle.Exclamation, "CardManager", False)
            Return False
        End Try

    End Function

#End Region

#Region "イベントハンドラ"

    Private Sub Dialog_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Saves the dialog's position when it closes; Dialog_Load restores it through
        ' InitializeFormPosition.
        Environment.StoreFormPosition(Me, False)
    End Sub

    Private Sub Dialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Environment.InitializeFormPosition(Me)
    End Sub

    ''' <summary>
    ''' Moves the step grid to the card's current grade and shows that step's materials. The combo
    ''' position can be used as a grid row because both lists follow step order.
    ''' </summary>
    Private Sub formCardEditor_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        Dim Index As Integer

        Index = cbGrade.SelectedIndex
        If Index > 0 Then
            With dgvGradeList
                .CurrentCell = .Rows(Index).Cells("dgvcolGradeId")
            End With
            UpdateMaterialListView(Index)
        End If

    End Sub

    Private Sub AcceptEventHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' The dialog closes with OK only after a successful save; a failure keeps it open for
        ' correction.
        If ApplySettings() Then
            btnOK.Select()
            Me.DialogResult = Windows.Forms.DialogResult.OK
        End If
    End Sub

    Private Sub CancelEventHandler(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Selecting Cancel moves focus off the grids, which ends any cell edit that is in
        ' progress.
        btnCancel.Select()
    End Sub

    Private Sub btnCancel_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.MouseEnter
        ' While the pointer is over Cancel, dgvMaterials_DataError closes the dialog instead of
        ' reporting the error, so a pending bad edit cannot block cancelling.
        mCancelSelected = True
    End Sub

    Private Sub btnCancel_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.MouseLeave
        mCancelSelected = False
    End Sub

    ''' <summary>
    ''' Removes a material row from the grid. The bound table's primary key is taken off during the
    ''' removal and restored afterwards.
    ''' </summary>
    Private Sub RemoveMaterialRow(ByVal Row As DataGridViewRow)

        With dgvMaterials
            Dim Work = CType(.DataSource, System.Data.DataTable)
            Dim PrimaryKey = Work.PrimaryKey
            Work.PrimaryKey = Nothing
            .Rows.Remove(Row)
            Work.PrimaryKey = PrimaryKey
        End With

    End Sub

    Private Sub MaterialAmountBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        ' The count box uses Shift+Delete to remove the row, because a plain Delete has to edit
        ' the number's text.
        If e.KeyData = (Keys.Shift Or Keys.Delete) Then
            RemoveMaterialRow(dgvMaterials.CurrentRow)
        End If
    End Sub

    Private Sub MaterialBox_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.Delete Then
            RemoveMaterialRow(dgvMaterials.CurrentRow)
        End If
    End Sub

    Private Sub txtValue_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtName.TextChanged
        ControlOk()
    End Sub

    ''' <summary>
    ''' Also attached to the material count editor in dgvMaterials_EditingControlShowing, so counts
    ''' are filtered the same way as these boxes.
    ''' </summary>
    Private Sub IntValueBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtATK.KeyPress, txtCost.KeyPress, txtHP.KeyPress, txtLevel.KeyPress
        Environment.CheckNumber(CType(sender, TextBox), e.KeyChar, 0, False)
    End Sub

    Private Sub txtEstimation_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtEstimation.KeyPress
        Environment.CheckNumber(txtEstimation, e.KeyChar, 1, False)
    End Sub

    Private Sub txtValue_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles txtName.MouseDoubleClick, txtEstimation.MouseDoubleClick, txtLevel.MouseDoubleClick, txtHP.MouseDoubleClick, txtATK.MouseDoubleClick, txtCost.MouseDoubleClick
        CType(sender, TextBox).SelectAll()
    End Sub

    Private Sub LabelForControl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lblName.Click, lblEstimation.Click, lblLevel.Click, lblHP.Click, lblATK.Click, lblGrade.Click, lblTarget.Click, lblCost.Click, lblRemarks.Click, lblAttribute.Click
        ' Clicking a label focuses the next control in tab order and selects all its text when
        ' that control is a TextBox. The Select Case compares exact types, so TextBox subclasses
        ' are not matched.
        Dim Next_Control As Control = Me.GetNextControl(CType(sender, Label), True)
        Select Case Next_Control.GetType
            Case GetType(TextBox)
                CType(Next_Control, TextBox).SelectAll()
        End Select
        Next_Control.Focus()
    End Sub

    ''' <summary>
    ''' A new step row gets this card's id and its own grid position as its Index, which matches the
    ''' ORDER BY Index layout.
    ''' </summary>
    Private Sub dgvGradeList_DefaultValuesNeeded(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowEventArgs) Handles dgvGradeList.DefaultValuesNeeded
        With e.Row
            .Cells("dgvcolCardId").Value = mCardId
            .Cells("dgvcolIndex").Value = .Index
        End With
    End Sub

    Private Sub dgvGradeList_EditingControlShowing(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs) Handles dgvGradeList.EditingControlShowing
        With dgvGradeList
            Dim cbo As DataGridViewComboBoxEditingControl = TryCast(e.Control, DataGridViewComboBoxEditingControl)

            If cbo IsNot Nothing Then
                ' A new step row starts with no grade chosen instead of taking the first grade in
                ' the list.
                If .CurrentRow.IsNewRow Then cbo.SelectedIndex = -1
            End If
        End With
    End Sub

    Private Sub dgvGradeList_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles dgvGradeList.KeyDown
        With dgvGradeList
            ' Only the last real step can be removed, which keeps the step indexes contiguous;
            ' DefaultView.Count - 1 is the grid position of that last step.
            If e.KeyCode = Keys.Delete AndAlso _
              mGradeIndexTable.DefaultView.Count - 1 = .CurrentRow.Index AndAlso _
              Not (.CurrentRow.IsNewRow) Then
                .Rows.Remove(dgvGradeList.CurrentRow)
            End If
        End With
    End Sub

    ''' <summary>
    ''' When a row is added because the user started editing, the material view switches to that
    ''' step and the grid scrolls so the row stays visible. For example, with rows 5 to 14 shown and
    ''' row 16 added, the first shown row becomes 16 - 10 + 1 = 7.
    ''' </summary>
    Private Sub dgvGradeList_RowsAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowsAddedEventArgs) Handles dgvGradeList.RowsAdded

        With dgvGradeList
            Dim displayed_rows As Integer

            If .IsCurrentCellDirty Then
                UpdateMaterialListView(.CurrentRow.Index)
                displayed_rows = .DisplayedRowCount(False)
                If (.FirstDisplayedScrollingRowIndex + displayed_rows - 1) < e.RowIndex Then
                    .FirstDisplayedScrollingRowIndex = e.RowIndex - displayed_rows + 1
                End If
            End If
        End With

    End Sub

    ''' <summary>
    ''' Picks the step whose materials are shown. With no steps, or with the current row past the
    ''' table's rows (such as the blank new row), the index is -1 and the material grid shows
    ''' nothing. For example, with 3 step rows, GradeCount is 2, so row 3 gives -1.
    ''' </summary>
    Private Sub dgvGradeList_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvGradeList.SelectionChanged

        Dim GradeCount As Integer = mGradeIndexTable.Rows.Count - 1
        Dim Index As Integer = -1

        If GradeCount >= 0 Then
            Dim Row As DataGridViewRow = dgvGradeList.CurrentRow
            If Not (Row Is Nothing) Then
                Dim GradeIndex As Integer = Row.Index
                If GradeCount >= GradeIndex Then Index = GradeIndex
            End If
        End If

        UpdateMaterialListView(Index)

    End Sub

    Private Sub dgvGradeList_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvGradeList.Validated
        ' Step edits become visible in the grade combos only when the grid validates, which is
        ' typically when focus leaves it.
        RefreshGradeIndexList()
    End Sub

    ''' <summary>
    ''' Returns the first grade allowed for the material, or the first row of the whole pairing
    ''' table when the material has no entry.
    ''' </summary>
    Private Function GetDefaultGradeId(ByVal MaterialId As Integer)
        Dim Rows() As DataRow = mMaterialGradeTable.Select("MaterialId=" & MaterialId)
        If Rows.Count > 0 Then
            Return Rows(0)("Id")
        Else
            Return mMaterialGradeTable.Rows(0)("Id")
        End If
    End Function

    Private Sub dgvMaterials_CellValueChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvMaterials.CellValueChanged

        Dim Row As Integer = e.RowIndex

        If Row >= 0 Then
            Dim Column As Integer = e.ColumnIndex

            With dgvMaterials
                ' Choosing a material resets the row's grade to that material's default, so the
                ' row never keeps a grade that belongs to the material it had before.
                If .Columns(Column) Is matcolMaterialId Then
                    Dim DestRow As DataGridViewRow = .Rows(Row)
                    Dim MaterialId As Integer = DestRow.Cells(Column).Value
                    DestRow.Cells("matcolGradeId").Value = GetDefaultGradeId(MaterialId)
                End If
            End With
        End If

    End Sub

    Private Sub dgvMaterials_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvMaterials.CurrentCellDirtyStateChanged
        With dgvMaterials
            If .IsCurrentCellDirty Then
                ' The edit is committed as soon as a cell becomes dirty, so a combo choice raises
                ' CellValueChanged at once instead of waiting for the cell to lose focus.
                .CommitEdit(DataGridViewDataErrorContexts.Commit)
            End If
        End With
    End Sub

    Private Sub dgvMaterials_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dgvMaterials.DataError
        ' Errors are not reported while the pointer is on Cancel; the dialog closes with Cancel
        ' instead.
        If mCancelSelected Then
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Else
            If e.Context = DataGridViewDataErrorContexts.Commit Then
                Dim Row As Integer = e.RowIndex

                Dim SourceTable As System.Data.DataTable = dgvMaterials.DataSource
                ' The count comes from Select with the view's filter, so it is the number of table
                ' rows for the current step. For example, a step with 3 rows has grid rows 0 to 2,
                ' and a failed commit on row 3 removes that row.
                Dim SourceCount As Integer = SourceTable.Select(SourceTable.DefaultView.RowFilter).Length

                ' A failed commit on a row past the step's rows of the table belongs to the
                ' uncommitted new row, so that row is dropped without a message.
                If Row >= SourceCount Then
                    dgvMaterials.Rows.RemoveAt(Row)
                Else
                    Environment.MessageBox(e.Exception.Message, MsgBoxStyle.Exclamation, "CardManager", False)
                End If
            End If

            ' Cancelling the event stops the grid from raising its own error dialog.
            e.Cancel = True
        End If
    End Sub

    Private Sub dgvMaterials_DefaultValuesNeeded(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowEventArgs) Handles dgvMaterials.DefaultValuesNeeded
        ' A new material row belongs to the current step row, has a count of 1, and uses the
        ' default material with that material's default grade. If no step row is current, the
        ' cells are left empty.
        Dim GradeRow As DataGridViewRow = dgvGradeList.CurrentRow

        If Not (GradeRow Is Nothing) Then
            With e.Row
                .Cells("matcolCardId").Value = mCardId
                .Cells("matcolIndex").Value = GradeRow.Index
                .Cells("matcolCount").Value = 1
                .Cells("matcolMaterialId").Value = mMaterialDefaultId

                .Cells("matcolGradeId").Value = GetDefaultGradeId(mMaterialDefaultId)
            End With
        End If
    End Sub

    ''' <summary>
    ''' Editing controls are reused between cells, so each handler is removed before it is added to
    ''' avoid stacking duplicates. Combos get Delete-to-remove and, for the grade column, a list
    ''' narrowed to the row's material. The count box gets Shift+Delete, number filtering and IME
    ''' off.
    ''' </summary>
    Private Sub dgvMaterials_EditingControlShowing(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs) Handles dgvMaterials.EditingControlShowing

        With dgvMaterials
            RemoveHandler e.Control.KeyDown, AddressOf MaterialBox_KeyDown
            AddHandler e.Control.KeyDown, AddressOf MaterialBox_KeyDown

            Dim cbo As DataGridViewComboBoxEditingControl = TryCast(e.Control, DataGridViewComboBoxEditingControl)

            If Not (cbo Is Nothing) Then
                Dim NextImeMode As System.Windows.Forms.ImeMode = ImeMode.NoControl
                If .CurrentCell.OwningColumn Is matcolGradeId Then
                    NextImeMode = ImeMode.Disable
                    Dim MaterialId As String = .CurrentRow.Cells("matcolMaterialId").Value
                    Dim Savedata = cbo.SelectedValue
                    Dim SourceView = mMaterialGradeTable.DefaultView
                    ' This filter stays on the table's DefaultView; GetDefaultGradeId uses Select,
                    ' so it is not affected by the filter.
                    SourceView.RowFilter = "MaterialId=" & MaterialId
                    cbo.DataSource = SourceView
                    ' The grade value is restored after the source is swapped, because replacing
                    ' the DataSource changes the selection.
                    cbo.SelectedValue = Savedata
                End If
                cbo.ImeMode = NextImeMode

                Dim Value = .CurrentCell.Value

                ' On a new row or an empty cell the combo starts with no choice. A value that
                ' already exists is then re-selected, so it shows instead of the first list item.
                If .CurrentRow.IsNewRow OrElse System.DBNull.Value.Equals(Value) Then
                    cbo.SelectedIndex = -1

                    If Not (System.DBNull.Value.Equals(Value)) Then
                        cbo.SelectedValue = .CurrentCell.Value
                    End If
                End If
            Else
                ' Plain Delete edits the count's text, so the combos' row removal is taken off.
                RemoveHandler e.Control.KeyDown, AddressOf MaterialBox_KeyDown
                RemoveHandler e.Control.KeyDown, AddressOf MaterialAmountBox_KeyDown
                AddHandler e.Control.KeyDown, AddressOf MaterialAmountBox_KeyDown
                RemoveHandler e.Control.KeyPress, AddressOf IntValueBox_KeyPress
                AddHandler e.Control.KeyPress, AddressOf IntValueBox_KeyPress
                e.Control.ImeMode = System.Windows.Forms.ImeMode.Disable
            End If
        End With

    End Sub

    Private Sub dgvMaterials_RowsAdded(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowsAddedEventArgs) Handles dgvMaterials.RowsAdded

        With dgvMaterials
            Dim displayed_rows As Integer

            If .IsCurrentCellDirty Then
                displayed_rows = .DisplayedRowCount(False)
                If (.FirstDisplayedScrollingRowIndex + displayed_rows - 1) < e.RowIndex Then
                    .FirstDisplayedScrollingRowIndex = e.RowIndex - displayed_rows + 1
                End If
            End If
        End With

    End Sub

    Private Sub EditView_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvGradeList.Enter, dgvMaterials.Enter
        ' While a grid has focus, Escape goes to the grid instead of closing the dialog through
        ' the Cancel button.
        Me.CancelButton = Nothing
    End Sub

    Private Sub EditView_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvGradeList.Leave, dgvMaterials.Leave
        Me.CancelButton = btnCancel
    End Sub

    Private Sub txtRemarks_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRemarks.Enter
        ' While the remarks box has focus, Enter stays in the box instead of pressing OK.
        Me.AcceptButton = Nothing
    End Sub

    Private Sub txtRemarks_Leave(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRemarks.Leave
        Me.AcceptButton = btnOK
    End Sub

#End Region

#Region "フィールド"

    Private mParentForm As formMain = Nothing

    Private mConnectionString As String = Nothing

    ''' <summary>
    ''' A value of -1 marks a card not yet in the database. ResetCardId replaces it with the new
    ''' identity during the first save.
    ''' </summary>
    Private mCardId As Integer = -1

    Private mCardTable As New CardTable

    Private mGradeIndexTable As New GradeIndexTable

    Private mMaterialTable As New MaterialTable

    Private mGradeMaster As System.Data.DataTable

    ''' <summary>
    ''' Holds the Index and Name pairs shown in both grade combos. RefreshGradeIndexList keeps it in
    ''' step with the grid.
    ''' </summary>
    Private mGradeIndexList As System.Data.DataTable

    Private mMaterialDefaultId As Integer

    ''' <summary>
    ''' Holds the grade rows for each material, filled by LoadMaterialGradeTable. It is used for
    ''' default grades and for the narrowed grade list in the material grid.
    ''' </summary>
    Private mMaterialGradeTable As New System.Data.DataTable

    Private mStockWork As New StockTable

    ''' <summary>
    ''' Is True only while the pointer is over the Cancel button.
    ''' </summary>
    Private mCancelSelected As Boolean = False

#End Region

End Class
End Namespace
