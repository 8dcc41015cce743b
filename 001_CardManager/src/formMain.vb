' Main window of a card-collection manager backed by an Access (Jet) database file. At
' construction it loads the master tables and the card, material and present lists into
' DataTables, binds them to grids and combo boxes, and builds two pages of per-material grids
' (editable, then read-only) whose grid objects are kept in mMaterialViews. The card list is
' filtered by the chosen attribute, three checkboxes and the skill flags in mSkills, and is sorted
' through programmatic header clicks. The evolve button adds a card's material costs to the stock
' table and raises its grade. Stock edits are saved when tab 1 is left or the form closes.
' Present-box edits are flushed on filter changes, on leaving tab 3, on row deletion, on toggling
' show-all and on close; each successful flush rebinds the grid, so the filter must be reapplied
' afterwards.
Namespace CardManager
Public Class formMain

    ''' <summary>
    ''' Rows with Id and Name. The three attribute combos bind to this table directly; the
    ''' present-box combos and grid column bind to copies that have an extra blank first row.
    ''' </summary>
    Private mAttributeMaster As DataTable = Nothing
    ''' <summary>
    ''' The row count fixes how many material grids each page gets. The row order fixes the index of
    ''' each grid in mMaterialViews and the MaterialId that SetupRowFilter gives it.
    ''' </summary>
    Private mMaterialMaster As DataTable = Nothing
    ''' <summary>
    ''' Bound to dgvList through its DefaultView. LoadCardList refills this same instance, so the
    ''' binding and the view's filter and sort survive a reload.
    ''' </summary>
    Private mCardList As DataTable = Nothing
    ''' <summary>
    ''' Editable stock rows shown on the first material page. Rows whose state is Modified are
    ''' copied into the stock table by UpdateStockTable.
    ''' </summary>
    Private mMaterialList As DataTable = Nothing
    ''' <summary>
    ''' Read-only rows shown on the second material page. They are reloaded after stock edits are
    ''' saved.
    ''' </summary>
    Private mFullMaterialList As DataTable = Nothing
    ''' <summary>
    ''' One grid per material per page. Indices 0 to count-1 belong to the editable page and count
    ''' to 2*count-1 to the read-only page, in the order CreateMaterialListView hands them out.
    ''' </summary>
    Private mMaterialViews As DataGridView() = Nothing
    Private mConnectionString As String
    ''' <summary>
    ''' Set through ListItemChanged while the editor dialog is open. It is cleared again by
    ''' UpdateCardList.
    ''' </summary>
    Private mListChanged As Boolean
    Private mTargetCardId As Integer
    ''' <summary>
    ''' Row of dgvList under the mouse, used for the remarks tooltip. -1 means no row, for example
    ''' the header row.
    ''' </summary>
    Private mCurrentRow As Integer = -1
    Private mCurrentCol As Integer = 0
    ''' <summary>
    ''' DataPropertyName of the column sorted last. A second click on the same column reverses its
    ''' order; a click on a non-programmatic column clears this.
    ''' </summary>
    Private mCardListSortedProperty As String = Nothing
    ''' <summary>
    ''' Direction of the last sort by Name. SetupRowFilter reapplies it to the Name header glyph
    ''' after the filter changes; any other sort resets it to None.
    ''' </summary>
    Private mNameOrder As SortOrder = SortOrder.None
    Private mPresentBoxList As DataTable = Nothing
    ''' <summary>
    ''' Grid index of the present-box row being deleted, set in UserDeletingRow and consumed and
    ''' reset to -1 in UserDeletedRow.
    ''' </summary>
    Private mDeletedPresentBoxRow As Integer = -1
    ''' <summary>
    ''' One flag per skill checkbox, at index checkbox number minus 1. Any set flag adds an OR group
    ''' of SkillN&lt;&gt;0 tests to the card filter.
    ''' </summary>
    Private mSkills As Boolean() = New Boolean(15) {}

    ''' <summary>
    ''' Loads all the data over a single connection, then binds the grids and combos. Any database
    ''' error here propagates out of the constructor.
    ''' </summary>
    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナーで必要です。
        InitializeComponent()
        ' Collapsing first puts the list in its full-height layout. Show and Hide each move
        ' pnlList by the panel height, so they must alternate or the list height drifts;
        ' lblSkillFilter_Click uses pnlSkillFilter.Enabled to keep that order.
        HideSkillFilter()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        Dim PresentNames As New DataTable
        Dim Grades As New DataTable
        Dim Presents As DataTable
        mCardList = New DataTable
        mMaterialList = New DataTable
        mFullMaterialList = New DataTable
        ' The Jet OLE DB string points at Card.mdb under ModuleDirectory. It is kept in
        ' mConnectionString, and every later method opens its own short-lived connection with it.
        Dim cb As New OleDb.OleDbConnectionStringBuilder()
        cb.Add("Provider", "Microsoft.Jet.Oledb.4.0")
        cb.Add("Data Source", IO.Path.Combine(ModuleDirectory, "Card.mdb"))
        mConnectionString = cb.ConnectionString
        Using Connection As New OleDb.OleDbConnection(mConnectionString)
            Connection.Open()
            Using Command As New OleDb.OleDbCommand()
                Command.Connection = Connection
                ' One adapter serves several queries in turn by swapping the CommandText of its
                ' select command; LoadPresentList and LoadPresentNameList rely on this too.
                Using Adapter As New OleDb.OleDbDataAdapter(Command)
                    Command.CommandText = "SELECT * FROM AttributeMaster;"
                    mAttributeMaster = New DataTable()
                    Adapter.Fill(mAttributeMaster)
                    Command.CommandText = "SELECT * FROM MaterialMaster;"
                    mMaterialMaster = New DataTable()
                    Adapter.Fill(mMaterialMaster)
                    ' Two grids per material, one per page. For example, 5 materials give indices
                    ' 0 to 9.
                    ReDim mMaterialViews((mMaterialMaster.Rows.Count * 2) - 1)
                    Command.CommandText = "SELECT * FROM GradeMaster;"
                    Adapter.Fill(Grades)

                    ' LoadAll False keeps only rows with Deleted=0, so soft-deleted presents start
                    ' hidden.
                    Presents = LoadPresentList(Adapter, False)
                    PresentNames = LoadPresentNameList(Adapter)
                End Using
            End Using
            ' These run after the adapter block but on the same open connection.
            LoadCardList(Connection)
            LoadMaterialList(Connection)
            LoadFullMaterialList(Connection)
        End Using

        ' Columns come from the designer. Binding DefaultView gives SetupRowFilter and the header
        ' sort a DataView to work on.
        With dgvList
            .AutoGenerateColumns = False
            .DataSource = mCardList.DefaultView
        End With
        ' Index is passed ByRef. The first call leaves it at the material count, so the read-only
        ' grids continue numbering from there.
        Dim Index As Integer = 0
        CreateMaterialListView(Index, mMaterialList, tlpMaterials, False)
        CreateMaterialListView(Index, mFullMaterialList, tlpFullMaterials, True)
        With dgvPresentBox
            .AutoGenerateColumns = False
            .DataSource = Presents.DefaultView
        End With

        ' The three attribute combos bind the same table in the same BindingContext. They
        ' therefore share one currency manager and their selections move together.
        With cbAttribute1
            .DisplayMember = "Name"
            .ValueMember = "Id"
            .DataSource = mAttributeMaster
        End With
        With cbAttribute2
            .DisplayMember = "Name"
            .ValueMember = "Id"
            .DataSource = mAttributeMaster
        End With
        With cbAttribute3
            .DisplayMember = "Name"
            .ValueMember = "Id"
            .DataSource = mAttributeMaster
        End With

        Dim Table As DataTable
        Dim Row As DataRow

        ' A copy is used so the blank entry does not show up in the attribute combos bound to the
        ' master table. The blank first row gives the filter combo an empty text, which
        ' UpdatePresentListFilter treats as no condition.
        Table = mAttributeMaster.Copy()
        Row = Table.NewRow()
        Row("Name") = ""
        Table.Rows.InsertAt(Row, 0)
        With cbPresentAttribute
            .DisplayMember = "Name"
            .ValueMember = "Id"
            .DataSource = Table.DefaultView
        End With

        Table = mMaterialMaster.Copy()
        Row = Table.NewRow()
        Row("Name") = ""
        Table.Rows.InsertAt(Row, 0)
        With cbPresentMaterial
            .DisplayMember = "Name"
            .ValueMember = "Id"
            .DataSource = Table.DefaultView
        End With
        ' Grades is bound only here, so the blank row is inserted into it directly instead of into
        ' a copy.
        Row = Grades.NewRow()
        Row("Name") = ""
        Grades.Rows.InsertAt(Row, 0)
        With cbPresentGrade
            .DisplayMember = "Name"
            .ValueMember = "Id"
            .DataSource = Grades.DefaultView
        End With
        ' No ValueMember is set: only the text of this combo is used, as a substring match in
        ' UpdatePresentListFilter.
        With cbPresentName
            .DisplayMember = "Name"
            .DataSource = PresentNames.DefaultView
        End With

        ' Column combo for the present grid. The blank row leaves AttributeId DBNull, which
        ' UpdatePresentBox writes as NULL.
        Table = mAttributeMaster.Copy()
        Row = Table.NewRow()
        Row("Name") = " "
        Table.Rows.InsertAt(Row, 0)
        With pbcolAttribute
            .DisplayMember = "Name"
            .ValueMember = "Id"
            .DataSource = Table.DefaultView
        End With

    End Sub

    ''' <summary>
    ''' Shrinks pnlList by the filter panel's height and moves it just below the panel. Enabled
    ''' doubles as the open/closed state read by lblSkillFilter_Click.
    ''' </summary>
    Private Sub ShowSkillFilter()

        lblSkillFilter.Text = "検索スキル設定"
        pnlSkillFilter.Visible = True
        pnlList.Height -= pnlSkillFilter.Height
        pnlList.Top = pnlSkillFilter.Top + pnlSkillFilter.Height
        pnlSkillFilter.Enabled = True

    End Sub

    ''' <summary>
    ''' Reverses ShowSkillFilter: pnlList grows back by the panel height and moves up over the
    ''' hidden panel's area.
    ''' </summary>
    Private Sub HideSkillFilter()

        pnlSkillFilter.Enabled = False
        lblSkillFilter.Text = "検索スキル設定を開く"
        pnlList.Height += pnlSkillFilter.Height
        pnlList.Top = pnlSkillFilter.Top + 1
        pnlSkillFilter.Visible = False

    End Sub

    Public ReadOnly Property ConnectionString As String
        Get
            Return mConnectionString
        End Get
    End Property

    ''' <summary>
    ''' The attribute chosen in cbAttribute1, converted implicitly to Integer.
    ''' </summary>
    Public ReadOnly Property AttributeId As Integer
        Get
            Return cbAttribute1.SelectedValue()
        End Get
    End Property

    ''' <summary>
    ''' Marks the card list for reload and records which card to select afterwards. ModifyItem and
    ''' AppendItem check mListChanged after the dialog closes, and UpdateCardList clears it.
    ''' </summary>
    Public Sub ListItemChanged(ByVal CardId As Integer)
        mListChanged = True
        mTargetCardId = CardId
    End Sub

    ''' <summary>
    ''' Lays PagePanel out as two 50% columns with enough equal rows for every material. RowCount is
    ''' ((n-1)\2)+1: 5 materials give 4\2+1 = 3 rows of 33.3%, and 6 give 5\2+1 = 3 as well. With no
    ''' materials, -1\2 truncates to 0, giving one empty row.
    ''' </summary>
    Private Sub CreateMaterialListView( _
        ByRef Index As Integer, _
        ByVal Source As DataTable, _
        ByVal PagePanel As TableLayoutPanel, _
        ByVal [ReadOnly] As Boolean _
    )
        Dim MaterialCount As Integer = mMaterialMaster.Rows.Count - 1
        Dim RowCount As Integer = (MaterialCount \ 2) + 1
        Dim RowHeight As Single = 100 / RowCount
        Dim MaterialName As String
        With PagePanel
            .ColumnCount = 2
            .ColumnStyles.Clear()
            .ColumnStyles.Add( _
                New ColumnStyle(SizeType.Percent, 50.0F) _
            )
            .ColumnStyles.Add( _
                New ColumnStyle(SizeType.Percent, 50.0F) _
            )
            .RowCount = RowCount
            .RowStyles.Clear()
            For n As Integer = 1 To RowCount
                .RowStyles.Add( _
                    New RowStyle(SizeType.Percent, RowHeight) _
                )
            Next
            ' Panels are added in master-row order, so the table fills left to right, then top to
            ' bottom. Index rises by one per material.
            For n As Integer = 0 To MaterialCount
                MaterialName = mMaterialMaster.Rows(n)("Name")
                .Controls.Add( _
                    CreateMaterialListPanel(Source, Index, [ReadOnly], MaterialName) _
                )
                Index += 1
            Next
        End With
    End Sub

    ''' <summary>
    ''' Builds one material's panel: a title label above a grid bound to its own DataView over
    ''' Source. Grade and Needs are always read-only. PresentBox, CardBox and Used follow the
    ''' ReadOnly flag. Three key columns are hidden, and Leftover is an unbound column computed by
    ''' the cell event handlers.
    ''' </summary>
    Private Function CreateMaterialListPanel( _
       ByVal Source As DataTable, _
       ByVal Index As Integer, _
       ByVal [ReadOnly] As Boolean, _
       ByVal MaterialName As String _
   ) As Panel
        Dim View As DataGridView
        Dim Columns As DataGridViewTextBoxColumn()
        ' Each grid gets a separate view over the shared table, so SetupRowFilter can narrow each
        ' one to a single material without affecting the others.
        Dim Filtered As New DataView(Source)
        Dim Title As Label
        Dim Col As Integer
        Dim Panel As New Panel

        With Panel
            .Dock = DockStyle.Fill
            .Location = New System.Drawing.Point(3, 3)
            .Name = "pnlMaterial_" & Index
            .TabIndex = 0

            Title = New Label
            With Title
                .AutoSize = True
                .Location = New System.Drawing.Point(0, 0)
                .Name = "lblMaterial_" & Index
                .TabIndex = 0
                .Text = MaterialName
            End With

            .Controls.Add(Title)

            ' Nine columns, filled by position through Col; their array order is the display
            ' order.
            Columns = New DataGridViewTextBoxColumn() { _
                New DataGridViewTextBoxColumn(), _
                New DataGridViewTextBoxColumn(), _
                New DataGridViewTextBoxColumn(), _
                New DataGridViewTextBoxColumn(), _
                New DataGridViewTextBoxColumn(), _
                New DataGridViewTextBoxColumn(), _
                New DataGridViewTextBoxColumn(), _
                New DataGridViewTextBoxColumn(), _
                New DataGridViewTextBoxColumn() _
            }
            Col = 0

            With Columns(Col)
                .DataPropertyName = "Grade"
                .Name = "Grade"
                .ReadOnly = True
                .Resizable = DataGridViewTriState.False
                .Width = 60
            End With
            Col += 1

            With Columns(Col)
                .DataPropertyName = "Needs"
                .HeaderText = "必要数"
                .Name = "Needs"
                .ReadOnly = True
                .Resizable = DataGridViewTriState.False
                .Width = 90
            End With
            Col += 1

            With Columns(Col)
                .DataPropertyName = "PresentBox"
                .HeaderText = "PB"
                ' Three characters at most, so an entry is at most 999. Keystrokes are filtered
                ' further by IntValueBox_KeyPress.
                .MaxInputLength = 3
                .Name = "PresentBox"
                .ReadOnly = [ReadOnly]
                .Resizable = DataGridViewTriState.False
                .Width = 80
            End With
            Col += 1

            With Columns(Col)
                .DataPropertyName = "CardBox"
                .HeaderText = "CB"
                .MaxInputLength = 3
                .Name = "CardBox"
                .ReadOnly = [ReadOnly]
                .Resizable = DataGridViewTriState.False
                .Width = 80
            End With
            Col += 1

            With Columns(Col)
                .DataPropertyName = "Used"
                .HeaderText = "Used"
                .MaxInputLength = 3
                .Name = "Used"
                .ReadOnly = [ReadOnly]
                .Resizable = DataGridViewTriState.False
                .Width = 80
            End With
            Col += 1

            ' Index
            With Columns(Col)
                ' The hidden key columns keep each row's identifiers bound in the grid without
                ' being shown.
                .DataPropertyName = "AttributeId"
                .Visible = False
            End With
            Col += 1

            With Columns(Col)
                .DataPropertyName = "MaterialId"
                .Visible = False
            End With
            Col += 1

            With Columns(Col)
                .DataPropertyName = "GradeId"
                .Visible = False
            End With
            Col += 1

            With Columns(Col)
                ' Leftover has no DataPropertyName, so it is unbound. Its value is set in
                ' CellFormatting and CellValueChanged, and that value is lost whenever the rows
                ' rebind.
                .Name = "Leftover"
                .Visible = False
            End With

            View = New BoundDataGridView()
            With View
                .AllowUserToAddRows = False
                .AllowUserToDeleteRows = False
                .AllowUserToResizeRows = False
                .Anchor = ((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                            Or System.Windows.Forms.AnchorStyles.Left) _
                            Or System.Windows.Forms.AnchorStyles.Right))
                .AutoGenerateColumns = False
                .ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
                .Columns.AddRange(Columns)
                .Location = New Point(0, 15)
                .Name = "dgvMaterial_" & Index
                .RowHeadersVisible = False
                .RowTemplate.Height = 21
                .SelectionMode = DataGridViewSelectionMode.CellSelect
                ' Sized from the panel before layout runs. Anchoring on all four sides then keeps
                ' the 15-pixel gap under the title as the docked panel resizes.
                .Size = New System.Drawing.Size(Panel.Width, Panel.Height - 15)
                .StandardTab = True
                .TabIndex = 1
                .DataSource = Filtered
            End With

            Panel.Controls.Add(View)

            ' Every material grid shares these three handlers; each one finds its grid through
            ' sender.
            AddHandler View.EditingControlShowing, AddressOf MaterialsView_EditingControlShowing
            AddHandler View.CellFormatting, AddressOf MaterialsView_CellFormatting
            AddHandler View.CellValueChanged, AddressOf MaterialsView_CellValueChanged

        End With

        ' Stored by Index so SetupRowFilter can reach this material's grid on both pages (n and
        ' n+count).
        mMaterialViews(Index) = View
        Return Panel

    End Function

    ''' <summary>
    ''' Clears and refills the existing mCardList instead of replacing it, so dgvList's binding to
    ''' its DefaultView stays valid.
    ''' </summary>
    Private Sub LoadCardList( _
        ByVal Connection As OleDb.OleDbConnection _
    )

        Using command As New OleDb.OleDbCommand()
            command.Connection = Connection
            Using adapter As New OleDb.OleDbDataAdapter(command)
                command.CommandText = "SELECT * FROM CardList;"
                mCardList.Clear()
                adapter.Fill(mCardList)
            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Shared loader for both material tables. TableName is concatenated straight into the SELECT,
    ''' and the target table is emptied before it is filled.
    ''' </summary>
    Private Sub LoadMaterialList( _
        ByVal Connection As OleDb.OleDbConnection, _
        ByVal TargetTable As DataTable, _
        ByVal TableName As String _
    )

        Using command As New OleDb.OleDbCommand()
            command.Connection = Connection
            Using adapter As New OleDb.OleDbDataAdapter(command)
                command.CommandText = "SELECT * FROM " & TableName & ";"
                TargetTable.Clear()
                adapter.Fill(TargetTable)
            End Using
        End Using

    End Sub

    Private Sub LoadMaterialList( _
        ByVal Connection As OleDb.OleDbConnection _
    )

        LoadMaterialList(Connection, mMaterialList, "MaterialList")

    End Sub

    Private Sub LoadFullMaterialList( _
        ByVal Connection As OleDb.OleDbConnection _
    )

        LoadMaterialList(Connection, mFullMaterialList, "FullMaterialList")

    End Sub

    ''' <summary>
    ''' Opens its own connection and reports errors in a message box instead of throwing, for use
    ''' from the tab-change handler.
    ''' </summary>
    Private Sub LoadFullMaterialList()

        Try
            Using Connection As New OleDb.OleDbConnection(mConnectionString)
                Connection.Open()
                LoadFullMaterialList(Connection)
            End Using
        Catch ex As Exception
            MessageBox(ex.Message, MsgBoxStyle.Exclamation, "CardManager", False)
        End Try

    End Sub

    ''' <summary>
    ''' Fills a typed table from the database table named by its TableName. FilterText is appended
    ''' verbatim and must start with a space: " WHERE Id=7" gives "SELECT * FROM &lt;TableName&gt;
    ''' WHERE Id=7;". The same instance that was passed in is returned.
    ''' </summary>
    Private Function LoadSpecifiedTable( _
        ByVal Connection As OleDb.OleDbConnection, _
        ByVal Table As TableBasedOnDataTable, _
        ByVal FilterText As String _
    ) As TableBasedOnDataTable
        Using command As New OleDb.OleDbCommand()
            command.Connection = Connection
            Using adapter As New OleDb.OleDbDataAdapter(command)
                command.CommandText = "SELECT * FROM " & Table.TableName & FilterText & ";"
                adapter.Fill(Table)
            End Using
        End Using
        Return Table
    End Function

    Private Function LoadStockTable( _
        ByVal Connection As OleDb.OleDbConnection _
    ) As StockTable
        ' An empty filter loads every stock row.
        Return LoadSpecifiedTable(Connection, New StockTable(), "")
    End Function

    Private Function LoadMaterialTable( _
        ByVal Connection As OleDb.OleDbConnection, _
        ByVal CardId As Integer, _
        ByVal Index As Short _
        ) As MaterialTable
        ' CardId 12 and Index 3 give " WHERE CardId=12 AND Index=3". btnEvolve_Click passes the
        ' card's current grade as Index, so this selects the materials for that one step.
        Dim filter As String = " WHERE CardId=" & CardId & " AND Index=" & Index
        Return LoadSpecifiedTable(Connection, New MaterialTable(), filter)
    End Function

    Private Function LoadCardTable( _
        ByVal Connection As OleDb.OleDbConnection, _
        ByVal Id As Integer _
        ) As CardTable
        Dim filter As String = " WHERE Id=" & Id
        Return LoadSpecifiedTable(Connection, New CardTable(), filter)
    End Function

    ''' <summary>
    ''' Reuses the caller's adapter and its connection by replacing the select text. With LoadAll
    ''' False, " WHERE Deleted=0" is appended so soft-deleted rows are left out. On error it shows
    ''' the message and returns Nothing.
    ''' </summary>
    Private Function LoadPresentList( _
        ByVal Adapter As OleDb.OleDbDataAdapter, _
        ByVal LoadAll As Boolean _
    ) As DataTable

        Dim CommandText As String
        Dim TargettedTable As New DataTable

        Try
            CommandText = "SELECT * FROM PresentList"
            If Not LoadAll Then
                CommandText &= " WHERE Deleted=0"
            End If
            Adapter.SelectCommand.CommandText = CommandText & ";"
            Adapter.Fill(TargettedTable)
            Return TargettedTable
        Catch ex As Exception
            MessageBox(ex.Message, MsgBoxStyle.Exclamation, "CardManager", False)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Wraps an open connection in a command and adapter for the adapter overload. Errors are
    ''' shown, and Nothing is returned.
    ''' </summary>
    Private Function LoadPresentList( _
        ByVal Connection As OleDb.OleDbConnection, _
        ByVal LoadAll As Boolean _
    ) As DataTable

        Try
            Using Command As New OleDb.OleDbCommand()
                Command.Connection = Connection
                Using Adapter As New OleDb.OleDbDataAdapter(Command)
                    Return LoadPresentList(Adapter, LoadAll)
                End Using
            End Using
        Catch ex As Exception
            MessageBox(ex.Message, MsgBoxStyle.Exclamation, "CardManager", False)
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Opens its own connection for the connection overload. Every level of this chain catches
    ''' errors and returns Nothing.
    ''' </summary>
    Private Function LoadPresentList( _
        ByVal LoadAll As Boolean _
    ) As DataTable

        Try
            Using Connection As New OleDb.OleDbConnection(mConnectionString)
                Connection.Open()
                Return LoadPresentList(Connection, LoadAll)
            End Using
        Catch ex As Exception
            MessageBox(ex.Message, MsgBoxStyle.Exclamation, "CardManager", False)
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Distinct names from PresentBox for the name filter combo. A blank first row is inserted
    ''' through index 0, since the query returns the single Name column, so the combo can be
    ''' cleared.
    ''' </summary>
    Private Function LoadPresentNameList( _
        ByVal Adapter As OleDb.OleDbDataAdapter _
    ) As DataTable
        Dim Table As New DataTable
        Adapter.SelectCommand.CommandText = "SELECT DISTINCT Name FROM PresentBox;"
        Adapter.Fill(Table)
        Dim Row As DataRow = Table.NewRow()
        Row(0) = ""
        Table.Rows.InsertAt(Row, 0)
        Return Table
    End Function

    Private Function LoadPresentNameList() As DataTable

        Try
            Using Connection As New OleDb.OleDbConnection(mConnectionString)
                Connection.Open()
                Using Command As New OleDb.OleDbCommand()
                    Command.Connection = Connection
                    Using Adapter As New OleDb.OleDbDataAdapter(Command)
                        Return LoadPresentNameList(Adapter)
                    End Using
                End Using
            End Using
        Catch ex As Exception
            MessageBox(ex.Message, MsgBoxStyle.Exclamation, "CardManager", False)
        End Try
        Return Nothing

    End Function

    ''' <summary>
    ''' Shows the Remarks of the row under the mouse as the grid's tooltip. DBNull.ToString gives an
    ''' empty string, so a missing remark also falls back to the placeholder text. If the remembered
    ''' row is beyond the current row count, for example after a reload shrank the list, both
    ''' positions reset to -1 and the tooltip is empty.
    ''' </summary>
    Private Sub SetTooltipText()
        Dim ToolTip As String = ""
        If (mCurrentRow >= 0 AndAlso mCurrentCol >= 0) Then
            If mCurrentRow < dgvList.RowCount Then
                ToolTip = dgvList("dgvcolRemarks", mCurrentRow).Value.ToString()
                If String.IsNullOrEmpty(ToolTip) Then
                    ToolTip = "特記事項無し"
                End If
            Else
                mCurrentRow = -1
                mCurrentCol = -1
            End If
        End If
        ' RemoveAll first, so only one tooltip text stays registered for dgvList.
        ttList.RemoveAll()
        ttList.SetToolTip(dgvList, ToolTip)
    End Sub

    ''' <summary>
    ''' Writes the card and stock changes in one transaction, so a raised grade and the consumed
    ''' materials are saved together or not at all. Returns False after rolling back and showing the
    ''' error.
    ''' </summary>
    Private Function Evolve( _
        ByVal Connection As OleDb.OleDbConnection, _
        ByVal CardTable As CardTable, _
        ByVal StockTable As StockTable _
    ) As Boolean

        Using transaction As OleDb.OleDbTransaction = Connection.BeginTransaction()
            Try
                CardTable.UpdateMdb(transaction)
                StockTable.UpdateMdb(transaction)
                transaction.Commit()
                Return True
            Catch ex As Exception
                transaction.Rollback()
                MessageBox(ex.Message, MsgBoxStyle.Exclamation, "CardManager", False)
            End Try
        End Using
        Return False
    End Function

    ''' <summary>
    ''' Copies PresentBox, CardBox and Used from every Modified row of mMaterialList into the stock
    ''' row with the same attribute, material and grade. It then writes the stock table in one
    ''' transaction, but only if something changed. Returns True when there was nothing to save, and
    ''' False after a rollback.
    ''' </summary>
    Private Function UpdateStockTable( _
        ByVal Connection As OleDb.OleDbConnection, _
        ByVal Stock As StockTable _
    ) As Boolean

        Dim StockChanged As Boolean = False
        Dim Row As StockTableRow = Nothing
        For Each MaterialRow As DataRow In mMaterialList.Rows()
            If MaterialRow.RowState = DataRowState.Modified Then
                StockChanged = True
                Dim AttributeId As Integer = MaterialRow.Item("AttributeId")
                Dim MaterialId As Integer = MaterialRow.Item("MaterialId")
                Dim GradeId As Integer = MaterialRow.Item("GradeId")
                ' The stock row is found by the same three keys the material row carries in its
                ' hidden columns.
                Row = Stock.Item(AttributeId, MaterialId, GradeId)
                Row.PresentBox = MaterialRow.Item("PresentBox")
                Row.CardBox = MaterialRow.Item("CardBox")
                Row.Used = MaterialRow.Item("Used")
            End If
        Next
        If StockChanged Then
            Using Transaction As OleDb.OleDbTransaction = Connection.BeginTransaction()
                Try
                    Stock.UpdateMdb(Transaction)
                    Transaction.Commit()
                Catch ex As Exception
                    Transaction.Rollback()
                    MessageBox(ex.Message, MsgBoxStyle.Exclamation, "CardManager", False)
                    Return False
                End Try
            End Using
        End If
        Return True

    End Function

    ''' <summary>
    ''' Loads a fresh stock table on the same connection, so only the copied values change.
    ''' </summary>
    Private Function UpdateStockTable( _
        ByVal Connection As OleDb.OleDbConnection _
    ) As Boolean
        Return UpdateStockTable(Connection, LoadStockTable(Connection))
    End Function

    ''' <summary>
    ''' Opens its own connection. Errors are shown in a message box and return False.
    ''' </summary>
    Private Function UpdateStockTable() As Boolean

        Try
            Using Connection As New OleDb.OleDbConnection(mConnectionString)
                Connection.Open()
                Return UpdateStockTable(Connection)
            End Using
        Catch ex As Exception
            MessageBox(ex.Message, MsgBoxStyle.Exclamation, "CardManager", False)
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Turns each changed row into a SQL statement. Modified rows become an UPDATE of every
    ''' editable field, Added rows an INSERT, and deleted rows a soft delete (Deleted=1) or, if the
    ''' row was already flagged, a hard DELETE. Statements run in table order in one transaction, so
    ''' one failure rolls back all of them. A Nothing table means nothing to save and counts as
    ''' success.
    ''' </summary>
    Private Function UpdatePresentBox( _
        ByVal Connection As OleDb.OleDbConnection, _
        ByVal Table As DataTable _
    ) As Boolean

        If Table Is Nothing Then
            Return True
        End If

        Using Transaction As OleDb.OleDbTransaction = Connection.BeginTransaction()
            Try
                Dim CommandText As String
                Using Command As New OleDb.OleDbCommand()
                    Command.Connection = Connection
                    Command.Transaction = Transaction
                    For Each Row As DataRow In Table.Rows()
                        CommandText = Nothing
                        Select Case Row.RowState
                            Case DataRowState.Modified 'UPDATE
                                Dim Id As String = Row("Id")
                                ' Defaults for DBNull values: an empty name, NULL grade and
                                ' attribute, and not deleted.
                                Dim Name As String = "''"
                                Dim Grade As String = "NULL"
                                Dim AttributeId As String = "NULL"
                                Dim Deleted As String = "'0'"
                                Dim tmp As Object

                                tmp = Row("Name")
                                If tmp IsNot DBNull.Value Then
                                    ' Text is wrapped in quotes with embedded apostrophes doubled:
                                    ' a name a'b becomes 'a''b'.
                                    Name = "'" & CStr(tmp).Replace("'", "''") & "'"
                                End If

                                tmp = Row("Grade")
                                If tmp IsNot DBNull.Value Then
                                    ' Grades are stored upper-cased: sr becomes 'SR'.
                                    ' GradeBox_KeyPress does the same while typing.
                                    Grade = "'" & CStr(tmp).ToUpper().Replace("'", "''") & "'"
                                End If

                                tmp = Row("AttributeId")
                                If tmp IsNot DBNull.Value Then
                                    AttributeId = CStr(tmp)
                                End If

                                tmp = Row("Deleted")
                                If tmp IsNot DBNull.Value Then
                                    ' CBool accepts either a boolean or a numeric column value; a
                                    ' true value stores '1'.
                                    If CBool(tmp) Then
                                        Deleted = "'1'"
                                    End If
                                End If

                                CommandText = "UPDATE PresentBox" & _
                                    " SET Name=" & Name & _
                                    ",Grade=" & Grade & _
                                    ",AttributeId=" & AttributeId & _
                                    ",Deleted=" & Deleted & _
                                    " WHERE Id=" & Id & ";"

                            Case DataRowState.Added 'INSERT
                                Dim Name As String = "''"
                                Dim Grade As String = "NULL"
                                Dim AttributeId As String = "NULL"
                                Dim tmp As Object

                                tmp = Row("Name")
                                If tmp IsNot DBNull.Value Then
                                    Name = "'" & tmp.ToString().Replace("'", "''") & "'"
                                End If

                                tmp = Row("Grade")
                                If tmp IsNot DBNull.Value Then
                                    Grade = "'" & CStr(tmp).ToUpper().Replace("'", "''") & "'"
                                End If

                                tmp = Row("AttributeId")
                                If tmp IsNot DBNull.Value Then
                                    AttributeId = CStr(tmp)
                                End If

                                CommandText = "INSERT INTO PresentBox (Name,Grade,AttributeId)" & _
                                    " VALUES(" & Name & "," & Grade & "," & AttributeId & ");"

                            Case DataRowState.Deleted
                                ' A deleted DataRow exposes only its Original version, so Id and
                                ' Deleted are read from it. A row not yet flagged is kept and
                                ' marked Deleted=1. A row already flagged, which is only visible
                                ' with chkShowAllPresents checked, is removed for good.
                                Dim Id As String = CStr(Row("Id", DataRowVersion.Original))
                                If CBool(Row("Deleted", DataRowVersion.Original)) Then
                                    CommandText = "DELETE FROM PresentBox WHERE Id=" & Id & ";"
                                Else
                                    CommandText = "UPDATE PresentBox SET Deleted=1 WHERE Id=" & Id & ";"
                                End If

                        End Select
                        ' Rows in any other state produce no statement and are skipped.
                        If CommandText IsNot Nothing Then
                            Command.CommandText = CommandText
                            Command.ExecuteNonQuery()
                        End If

                    Next
                End Using

                ' No AcceptChanges is called. FlushPresentBox instead replaces the bound table
                ' with a fresh load after success, so the same changes are not sent twice.
                Transaction.Commit()
                Return True

            Catch ex As Exception
                Transaction.Rollback()
                MessageBox(ex.Message, MsgBoxStyle.Exclamation, "CardManager", False)
            End Try
        End Using
        Return False

    End Function

    ''' <summary>
    ''' Saves the pending edits of the currently bound present table. GetChanges returns Nothing
    ''' when there are none.
    ''' </summary>
    Private Function UpdatePresentBox( _
        ByVal Connection As OleDb.OleDbConnection _
    ) As Boolean

        Dim View As DataView = dgvPresentBox.DataSource()
        Return UpdatePresentBox(Connection, View.Table().GetChanges())

    End Function

    ''' <summary>
    ''' Saves Table, then rebinds dgvPresentBox to a freshly loaded list, with or without
    ''' soft-deleted rows. The new DataView has no RowFilter, so callers reapply it with
    ''' UpdatePresentListFilter when this returns True. When the save fails it returns False without
    ''' rebinding.
    ''' </summary>
    Private Function FlushPresentBox( _
        ByVal Table As DataTable, _
        ByVal LoadAll As Boolean _
    ) As Boolean

        Try
            Using Connection As New OleDb.OleDbConnection(mConnectionString)
                Connection.Open()
                If Not UpdatePresentBox(Connection, Table) Then
                    Return False
                End If
                dgvPresentBox.DataSource = LoadPresentList(Connection, LoadAll).DefaultView()
            End Using
            Return True
        Catch ex As Exception
            MessageBox(ex.Message, MsgBoxStyle.Exclamation, "CardManager", False)
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Returns False when nothing has changed. The grid is then not rebound and keeps its current
    ''' filter, so callers skip reapplying it.
    ''' </summary>
    Private Function FlushPresentBox() As Boolean

        Try
            Dim View As DataView = dgvPresentBox.DataSource()
            Dim DataTable As DataTable = View.Table().GetChanges()
            If DataTable Is Nothing Then
                Return False
            End If
            Return FlushPresentBox(DataTable, chkShowAllPresents.Checked)
        Catch ex As Exception
            MessageBox(ex.Message, MsgBoxStyle.Exclamation, "CardManager", False)
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Clears mListChanged first, then reloads the cards and the editable material list on one
    ''' connection. There is no error handling here, so failures propagate to the caller.
    ''' </summary>
    Private Sub UpdateCardList()

        mListChanged = False
        Using Connection As New OleDb.OleDbConnection(mConnectionString)
            Connection.Open()
            LoadCardList(Connection)
            LoadMaterialList(Connection)
        End Using

    End Sub

    ''' <summary>
    ''' Clamps the index to the last row: with 10 rows, Index 10 becomes 9. DeleteItem relies on
    ''' this by passing Rows.Count. An empty grid gives -1, and nothing is selected. The evolve
    ''' button is refreshed in every case.
    ''' </summary>
    Private Sub SelectCardListItemByIndex(ByVal Index As Integer)

        Dim RowCount As Integer
        Dim Rows As DataGridViewRowCollection = dgvList.Rows()
        RowCount = Rows.Count - 1
        If Index > RowCount Then
            Index = RowCount
        End If
        If Index >= 0 Then
            dgvList.CurrentCell = Rows(Index).Cells("dgvcolAttribute")
        End If
        ControlEvolveButton()

    End Sub

    ''' <summary>
    ''' Selects the row whose hidden Id equals CardId. A First of 0 or more restores that scroll
    ''' position before selecting, and -1 leaves the scroll as it is. If no row carries CardId,
    ''' TargetRow stays 0 and the first row is selected.
    ''' </summary>
    Private Sub SelectCardListItemById( _
        ByVal CardId As Integer, _
        ByVal First As Integer _
    )

        If CardId >= 0 Then
            Dim Rows As DataGridViewRowCollection = dgvList.Rows()
            Dim TargetRow As Integer = 0
            Dim LastRow As Integer = Rows.Count - 1
            If LastRow > 0 Then
                For n As Integer = 0 To LastRow
                    If CardId = CInt(Rows(n).Cells("dgvcolId").Value) Then
                        TargetRow = n
                        Exit For
                    End If
                Next
                If TargetRow >= 0 Then
                    If First >= 0 Then
                        dgvList.FirstDisplayedScrollingRowIndex = First
                    End If
                    dgvList.CurrentCell = Rows(TargetRow).Cells("dgvcolAttribute")
                End If
            End If
        End If
        ControlEvolveButton()

    End Sub

    ''' <summary>
    ''' Evolution is allowed only while the current grade is below the target grade: grades 2 and 4
    ''' enable the button, 4 and 4 disable it. With no current row it stays disabled.
    ''' </summary>
    Private Sub ControlEvolveButton()
        Dim Enable As Boolean = False
        Dim row As DataGridViewRow = dgvList.CurrentRow
        If row IsNot Nothing Then
            Dim CurrentGrade As Short = row.Cells("dgvcolCurrentGrade").Value()
            Dim TargetGrade As Short = row.Cells("dgvcolTargetGrade").Value()
            Enable = (CurrentGrade < TargetGrade)
        End If
        btnEvolve.Enabled = Enable
    End Sub

    ''' <summary>
    ''' Opens the editor modally for card Id. The list is reloaded only after OK and only if the
    ''' editor reported a change. The first visible row is captured before the reload so the same
    ''' part of the list stays in view.
    ''' </summary>
    Private Sub ModifyItem(ByVal Id As Integer)
        Using dialog As New formCardEditor(Me, Id)
            If dialog.ShowDialog() = Windows.Forms.DialogResult.OK AndAlso
                    mListChanged Then
                Dim First As Integer = dgvList.FirstDisplayedScrollingRowIndex()
                UpdateCardList()
                SelectCardListItemById(mTargetCardId, First)
            End If
        End Using
    End Sub

    Private Sub ModifyItem()
        Dim row As DataGridViewRow = dgvList.CurrentRow
        If row IsNot Nothing Then
            ModifyItem(row.Cells("dgvcolId").Value)
        End If
    End Sub

    ''' <summary>
    ''' Like ModifyItem but for a new card. The scroll position is not restored, and the newly saved
    ''' card is selected.
    ''' </summary>
    Private Sub AppendItem()
        Using dialog As New formCardEditor(Me)
            If dialog.ShowDialog() = Windows.Forms.DialogResult.OK AndAlso
                    mListChanged Then
                UpdateCardList()
                SelectCardListItemById(mTargetCardId, -1)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' After confirmation, deletes the card and its rows in GradeIndexTable and MaterialTable in
    ''' one transaction. The list is reloaded and the last row selected whether or not the delete
    ''' succeeded.
    ''' </summary>
    Private Sub DeleteItem(ByVal Id As Integer)

        If MessageBox("本当に削除してよろしいですか？", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "CardManager", False) <> MsgBoxResult.Yes Then
            Return
        End If

        Using Connection As New OleDb.OleDbConnection(mConnectionString)
            Connection.Open()
            Using transaction As OleDb.OleDbTransaction = Connection.BeginTransaction()
                Try
                    Using command As New OleDb.OleDbCommand()
                        command.Connection = Connection
                        command.Transaction = transaction
                        command.CommandText = "DELETE FROM CardTable WHERE Id=" & Id & ";"
                        command.ExecuteNonQuery()
                        command.CommandText = "DELETE FROM GradeIndexTable WHERE CardId=" & Id & ";"
                        command.ExecuteNonQuery()
                        command.CommandText = "DELETE FROM MaterialTable WHERE CardId=" & Id & ";"
                        command.ExecuteNonQuery()
                    End Using
                    transaction.Commit()
                Catch ex As Exception
                    transaction.Rollback()
                    MessageBox(ex.Message, MsgBoxStyle.Exclamation, "CardManager", False)
                End Try
            End Using
        End Using
        UpdateCardList()
        SelectCardListItemByIndex(dgvList.Rows.Count())

    End Sub

    Private Sub DeleteItem()
        Dim row As DataGridViewRow = dgvList.CurrentRow
        If row IsNot Nothing Then
            DeleteItem(row.Cells("dgvcolId").Value)
        End If
    End Sub

    ''' <summary>
    ''' Filters each material grid on both pages to the chosen attribute and its material: attribute
    ''' 2 with material 5 gives "AttributeId=2 AND MaterialId=5". It then extends the attribute
    ''' condition with the checkbox conditions and the skill group and applies the result to the
    ''' card list.
    ''' </summary>
    Private Sub SetupRowFilter()

        Dim HeaderFilter As String = "AttributeId=" & CStr(cbAttribute1.SelectedValue())
        Dim RowView As DataView, MaterialId As String
        Dim MaterialCount As Integer = mMaterialMaster.Rows.Count()
        For n As Integer = 0 To MaterialCount - 1
            MaterialId = mMaterialMaster.Rows(n)("Id")
            RowView = mMaterialViews(n).DataSource()
            RowView.RowFilter = HeaderFilter & " AND MaterialId=" & MaterialId
            RowView = mMaterialViews(n + MaterialCount).DataSource()
            RowView.RowFilter = HeaderFilter & " AND MaterialId=" & MaterialId
        Next

        If chkOnlyEvolution.Checked Then
            HeaderFilter &= " AND CurrentGrade<>TargetGrade"
        End If

        If chkOnlyIncompleted.Checked Then
            HeaderFilter &= " AND CurrentGrade<>FinalGrade"
        End If

        If Not chkShowAll.Checked Then
            HeaderFilter &= " AND Hidden=0"
        End If

        Dim ExSkillFilter As String = ""
        Dim SkillIndex As Int32 = 0
        ' Finds the first selected skill, leaving 16 when none is set, in which case no skill
        ' clause is added.
        Do While SkillIndex < 16 AndAlso Not mSkills(SkillIndex)
            SkillIndex += 1
        Loop
        If SkillIndex < 16 Then
            ' The skill number is the index plus 1. With flags 2 and 5 set, the scan stops at 2
            ' and gives " AND (Skill3<>0"; the loop then checks indices 3 to 15 and adds " OR
            ' Skill6<>0" before the closing parenthesis.
            SkillIndex += 1
            ExSkillFilter = " AND (Skill" & SkillIndex & "<>0"
            For n As Int32 = SkillIndex To 15
                If mSkills(n) Then
                    ExSkillFilter &= " OR Skill" & (n + 1) & "<>0"
                End If
            Next
            ExSkillFilter &= ")"
        End If

        CType(dgvList.DataSource(), DataView).RowFilter = HeaderFilter & ExSkillFilter

        ' Reapplies the remembered Name sort glyph after the filter change.
        If mNameOrder <> Windows.Forms.SortOrder.None Then
            dgvcolName.HeaderCell.SortGlyphDirection = mNameOrder
        End If

    End Sub

    ''' <summary>
    ''' Permanently deletes every soft-deleted present from the database in one transaction. The
    ''' bound grid is not reloaded here.
    ''' </summary>
    Private Sub CleanUpPresentBox()

        Try
            Using Connection As New OleDb.OleDbConnection(mConnectionString)
                Connection.Open()
                Using transaction As OleDb.OleDbTransaction = Connection.BeginTransaction()
                    Try
                        Using Command As New OleDb.OleDbCommand()
                            Command.Connection = Connection
                            Command.Transaction = transaction
                            Command.CommandText = "DELETE FROM PresentBox WHERE Deleted<>0;"
                            Command.ExecuteNonQuery()
                        End Using
                        transaction.Commit()
                    Catch ex As Exception
                        transaction.Rollback()
                        MessageBox(ex.Message, MsgBoxStyle.Exclamation, "CardManager", False)
                    End Try
                End Using
            End Using
        Catch ex As Exception
            MessageBox(ex.Message, MsgBoxStyle.Exclamation, "CardManager", False)
        End Try

    End Sub

    ''' <summary>
    ''' Attached to the editing control of the material grids' number cells.
    ''' </summary>
    Private Sub IntValueBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        CheckNumber(sender, e.KeyChar, 0, False)
    End Sub

    ''' <summary>
    ''' The grid reuses its editing control, so the handler is removed before it is added; otherwise
    ''' each edit would attach it once more.
    ''' </summary>
    Private Sub MaterialsView_EditingControlShowing(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs)
        RemoveHandler e.Control.KeyPress, AddressOf IntValueBox_KeyPress
        AddHandler e.Control.KeyPress, AddressOf IntValueBox_KeyPress
    End Sub

    ''' <summary>
    ''' Returns 0 for an empty or DBNull cell. Any other value is converted to Short late-bound, so
    ''' text that is not a number raises an error.
    ''' </summary>
    Private Function GetShortFromCellValue( _
        ByVal Cell As DataGridViewCell _
    ) As Short

        Dim Value As Object = Cell.Value
        If Value IsNot Nothing AndAlso Value IsNot DBNull.Value Then
            Return Value
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Leftover is PresentBox + CardBox - Used - Needs, with empty cells counted as 0: 3 + 2 - 1 -
    ''' 5 = -1, a shortfall of one.
    ''' </summary>
    Private Function CalculateLeftover( _
        ByVal View As DataGridView, _
        ByVal RowIndex As Integer _
    ) As Short

        Dim PresentBox As Short = GetShortFromCellValue(View("PresentBox", RowIndex))
        Dim CardBox As Short = GetShortFromCellValue(View("CardBox", RowIndex))
        Dim Used As Short = GetShortFromCellValue(View("Used", RowIndex))
        Dim Needs As Short = GetShortFromCellValue(View("Needs", RowIndex))
        Return (PresentBox + CardBox - Used - Needs)

    End Function

    ''' <summary>
    ''' A negative leftover tints the whole row MistyRose. Color.Empty returns the row to the grid's
    ''' default background.
    ''' </summary>
    Private Sub SetupMaterialsRowBackgroundColor( _
        ByVal View As DataGridView, _
        ByVal RowIndex As Integer _
    )

        Dim RowStyle As DataGridViewCellStyle = View.Rows(RowIndex).DefaultCellStyle()
        If GetShortFromCellValue(View("Leftover", RowIndex)) < 0 Then
            RowStyle.BackColor = Color.MistyRose
        Else
            RowStyle.BackColor = Color.Empty
        End If

    End Sub

    ''' <summary>
    ''' Fills Leftover lazily, the first time a row is formatted after binding. Assigning the cell
    ''' raises CellValueChanged for Leftover, which sets the row color.
    ''' </summary>
    Private Sub MaterialsView_CellFormatting( _
        ByVal sender As Object, _
        ByVal e As System.Windows.Forms.DataGridViewCellFormattingEventArgs _
    )

        Dim View As DataGridView = sender
        Dim RowIndex As Integer = e.RowIndex
        Dim Cell As DataGridViewCell = View("Leftover", RowIndex)
        Dim Value As Object = Cell.Value()
        If Value Is Nothing OrElse Value Is DBNull.Value Then
            Cell.Value = CalculateLeftover(View, RowIndex)
        End If

    End Sub

    ''' <summary>
    ''' An edit to one of the three stock columns recomputes Leftover. Assigning it raises this
    ''' event again with the Leftover column, which then sets the row's background.
    ''' </summary>
    Private Sub MaterialsView_CellValueChanged( _
        ByVal sender As Object, _
        ByVal e As System.Windows.Forms.DataGridViewCellEventArgs _
    )

        Dim View As DataGridView = sender
        Select Case View.Columns(e.ColumnIndex).Name
            Case "PresentBox", "CardBox", "Used"
                Dim RowIndex As Integer = e.RowIndex
                Dim Leftover As Short = CalculateLeftover(View, RowIndex)
                View.Rows(RowIndex).Cells("Leftover").Value = Leftover
            Case "Leftover"
                SetupMaterialsRowBackgroundColor(View, e.RowIndex)
        End Select

    End Sub

    ''' <summary>
    ''' Refilters the cards and all material grids for the new attribute, then rebuilds the tooltip
    ''' because a different card may now be under the mouse.
    ''' </summary>
    Private Sub cbAttribute_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cbAttribute1.SelectedIndexChanged
        SetupRowFilter()
        SetTooltipText()
    End Sub

    ''' <summary>
    ''' Remembers the selected card's Id across the refilter. If that card is filtered out,
    ''' SelectCardListItemById falls back to the first row. With no selection the first row is
    ''' chosen.
    ''' </summary>
    Private Sub CardFilter_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkOnlyEvolution.CheckedChanged, chkOnlyIncompleted.CheckedChanged, chkShowAll.CheckedChanged
        Dim Row As DataGridViewRow = dgvList.CurrentRow
        Dim Id As Integer = -1
        If Row IsNot Nothing Then
            Id = Row.Cells("dgvcolId").Value()
        End If
        SetupRowFilter()
        If Id >= 0 Then
            SelectCardListItemById(Id, -1)
        Else
            SelectCardListItemByIndex(0)
        End If
    End Sub

    Private Sub btnMod_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMod.Click
        ModifyItem()
    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        AppendItem()
    End Sub

    Private Sub btnDel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDel.Click
        DeleteItem()
    End Sub

    ''' <summary>
    ''' Spends the materials for the selected card's current grade step and raises that grade by
    ''' one. Each material's Count is added to Used in the stock row for the selected attribute,
    ''' material and grade: Used 4 plus Count 3 becomes 7. A missing stock row is created with Used
    ''' equal to Count. Card and stock are then committed together by Evolve.
    ''' </summary>
    Private Sub btnEvolve_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnEvolve.Click
        Dim Attribute As Integer = cbAttribute1.SelectedValue()
        Dim Row As DataGridViewRow = dgvList.CurrentRow()
        Dim CardId As Integer = Row.Cells("dgvcolId").Value()
        ' The reload below takes the row out of the grid, so its position is kept here.
        Dim RowIndex As Integer = Row.Index
        Dim CurrentGrade As Short = Row.Cells("dgvcolCurrentGrade").Value()
        Try
            Using Connection As New OleDb.OleDbConnection(mConnectionString)
                Connection.Open()
                Dim StockTable As StockTable = LoadStockTable(Connection)
                Dim MaterialTable As MaterialTable = LoadMaterialTable(Connection, CardId, CurrentGrade)
                ' With no material rows for this step, the stock is left unchanged but the grade
                ' is still raised.
                If MaterialTable.Rows.Count > 0 Then
                    Dim Material As StockTableRow
                    For Each MaterialRow As MaterialTableRow In MaterialTable.Rows()
                        Material = StockTable.Find(Attribute, MaterialRow.MaterialId, MaterialRow.GradeId)
                        If Material Is Nothing Then
                            ' 該当の素材のレコードがない場合／作成
                            Material = StockTable.NewStockTableRow()
                            Material.AttributeId = Attribute
                            Material.MaterialId = MaterialRow.MaterialId
                            Material.GradeId = MaterialRow.GradeId
                            Material.Used = MaterialRow.Count
                            StockTable.Rows.Add(Material)
                        Else
                            ' 該当の素材のレコードがある場合／Usedに加算する
                            Material.Used += MaterialRow.Count
                        End If
                    Next
                End If
                Dim Card As CardTable = LoadCardTable(Connection, CardId)
                Dim CardRow As CardTableRow = Card.Rows(0)
                ' CurrentGradeを増やす
                CardRow.CurrentGrade += 1
                ' A failed commit has already been reported and rolled back, so the list is not
                ' reloaded.
                If Not Evolve(Connection, Card, StockTable) Then
                    Return
                End If
            End Using
        Catch ex As Exception
            MessageBox(ex.Message, MsgBoxStyle.Exclamation, "CardManager", False)
            Return
        End Try
        ' Selects by position: SelectCardListItemByIndex clamps RowIndex if the reloaded list is
        ' shorter.
        UpdateCardList()
        SelectCardListItemByIndex(RowIndex)
    End Sub

    ''' <summary>
    ''' The tooltip is rebuilt only when the mouse moves to another row. Entering a header cell
    ''' gives row -1, which clears the tooltip.
    ''' </summary>
    Private Sub dgvList_CellMouseEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgvList.CellMouseEnter
        mCurrentCol = e.ColumnIndex
        Dim Row As Integer = e.RowIndex
        If Row <> mCurrentRow Then
            mCurrentRow = Row
            SetTooltipText()
        End If
    End Sub

    Private Sub dgvList_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles dgvList.MouseDoubleClick
        ModifyItem()
    End Sub

    Private Sub dgvList_CurrentCellChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvList.CurrentCellChanged
        ControlEvolveButton()
    End Sub

    ''' <summary>
    ''' Sorts the card view by hand for programmatic columns, using the header glyph as the
    ''' remembered direction. Name sorts by Phonetic. Category and the grade columns break ties by
    ''' Estimation descending. Estimation starts descending, and the others start ascending.
    ''' </summary>
    Private Sub dgvList_ColumnHeaderMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dgvList.ColumnHeaderMouseClick
        If e.Button = Windows.Forms.MouseButtons.Left Then
            ' Reset on every left click, so only a Name sort is remembered for SetupRowFilter.
            mNameOrder = Windows.Forms.SortOrder.None
            Dim Column As DataGridViewColumn = dgvList.Columns.Item(e.ColumnIndex)
            If Column.SortMode = DataGridViewColumnSortMode.Programmatic Then
                Dim Order As SortOrder = SortOrder.None
                Dim PropertyName As String = Column.DataPropertyName
                ' The glyph is read only when the same column is clicked again. A new column
                ' starts from None, so its first click gives the default direction.
                If mCardListSortedProperty IsNot Nothing AndAlso (PropertyName = mCardListSortedProperty) Then
                    Order = Column.HeaderCell.SortGlyphDirection()
                End If
                Dim View As DataView = dgvList.DataSource
                mCardListSortedProperty = Column.DataPropertyName()
                Select Case mCardListSortedProperty
                    Case "Name"
                        If Order = SortOrder.Ascending Then
                            Order = SortOrder.Descending
                            View.Sort = "Phonetic desc"
                        Else
                            Order = SortOrder.Ascending
                            View.Sort = "Phonetic"
                        End If
                        mNameOrder = Order
                    Case "Category", "CurrentGrade", "FinalGrade", "TargetGrade"
                        If Order = SortOrder.Ascending Then
                            Order = SortOrder.Descending
                            View.Sort = mCardListSortedProperty & " desc,Estimation desc"
                        Else
                            Order = SortOrder.Ascending
                            View.Sort = mCardListSortedProperty & ",Estimation desc"
                        End If
                    ' First click: Order None gives "Estimation desc". Next click: the Descending
                    ' glyph switches to ascending.
                    Case "Estimation"
                        If Order = SortOrder.Descending Then
                            Order = SortOrder.Ascending
                            View.Sort = mCardListSortedProperty
                        Else
                            Order = SortOrder.Descending
                            View.Sort = mCardListSortedProperty & " desc"
                        End If
                End Select

                Column.HeaderCell.SortGlyphDirection = Order

            Else
                mCardListSortedProperty = Nothing
            End If

        End If
    End Sub

    ''' <summary>
    ''' Saves pending stock edits, then pending present edits, over one connection, each in its own
    ''' transaction, and then stores the window position.
    ''' </summary>
    Private Sub formMain_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            Using Connection As New OleDb.OleDbConnection(mConnectionString)
                Connection.Open()
                UpdateStockTable(Connection)
                UpdatePresentBox(Connection)
            End Using
        Catch ex As Exception
            MessageBox(ex.Message, MsgBoxStyle.Exclamation, "CardManager", False)
        End Try
        StoreFormPosition(Me, True)
    End Sub

    Private Sub formMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        InitializeFormPosition(Me)
    End Sub

    Private Sub formMain_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        cbAttribute1.Select()
    End Sub

    ''' <summary>
    ''' Leaving tab 1 saves the stock edits and reloads the read-only full list so it shows them.
    ''' Leaving tab 3 flushes the present edits, reapplies the filter if the grid was rebound, and
    ''' switches the grid back to non-editable mode.
    ''' </summary>
    Private Sub tabMain_Deselected(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TabControlEventArgs) Handles tabMain.Deselected
        Select Case e.TabPageIndex
            Case 1
                UpdateStockTable()
                LoadFullMaterialList()
            Case 3
                If FlushPresentBox() Then
                    UpdatePresentListFilter()
                End If
                chkEditPresentBox.Checked = False
        End Select
    End Sub

    ''' <summary>
    ''' Builds the present filter. The material name (exact) and the name text (contains) are ORed
    ''' in parentheses, then grade and attribute are ANDed: material X, name ab and grade R give
    ''' "(Name='X' OR Name LIKE '*ab*') AND Grade='R'". Apostrophes are doubled. The attribute uses
    ''' the combo's Id, not its text.
    ''' </summary>
    Private Sub UpdatePresentListFilter()

        Dim View As DataView = dgvPresentBox.DataSource()
        Dim Filter As String = ""

        Dim SearchWord As String = cbPresentMaterial.Text.Trim()
        If SearchWord <> "" Then
            Filter = "Name='" & SearchWord.Replace("'", "''") & "'"
        End If

        SearchWord = cbPresentName.Text.Trim()
        If SearchWord <> "" Then
            If Filter <> "" Then
                Filter &= " OR "
            End If
            Filter &= "Name LIKE '*" & SearchWord.Replace("'", "''") & "*'"
        End If

        If Filter <> "" Then
            Filter = "(" & Filter & ")"
        End If

        SearchWord = cbPresentGrade.Text.Trim()
        If SearchWord <> "" Then
            If Filter <> "" Then
                Filter &= " AND "
            End If
            Filter &= "Grade='" & SearchWord.Replace("'", "''") & "'"
        End If

        SearchWord = cbPresentAttribute.Text.Trim()
        If SearchWord <> "" Then
            If Filter <> "" Then
                Filter &= " AND "
            End If
            Filter &= "AttributeId=" & CInt(cbPresentAttribute.SelectedValue())
        End If

        View.RowFilter = Filter

    End Sub

    ''' <summary>
    ''' Flushes pending edits first. The filter is applied even when nothing was flushed.
    ''' </summary>
    Private Sub cbPresentMaterial_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbPresentMaterial.SelectedIndexChanged
        FlushPresentBox()
        UpdatePresentListFilter()
    End Sub

    Private Sub PresentBoxFilter_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbPresentName.TextChanged, cbPresentAttribute.TextChanged, cbPresentGrade.TextChanged
        FlushPresentBox()
        UpdatePresentListFilter()
    End Sub

    ''' <summary>
    ''' Upper-cases letters while they are typed in the grade column, matching the ToUpper used when
    ''' saving.
    ''' </summary>
    Private Sub GradeBox_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs)
        Dim KeyChar As Char = e.KeyChar
        If Char.IsLower(KeyChar) Then
            e.KeyChar = Char.ToUpper(KeyChar)
        End If
    End Sub

    ''' <summary>
    ''' The editing control is shared between columns, so the grade key handler is removed each time
    ''' and re-added only for the grade column. The IME is on for the name and attribute columns and
    ''' off for grades.
    ''' </summary>
    Private Sub dgvPresentBox_EditingControlShowing(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewEditingControlShowingEventArgs) Handles dgvPresentBox.EditingControlShowing
        RemoveHandler e.Control.KeyPress, AddressOf GradeBox_KeyPress
        Dim Column As DataGridViewColumn = dgvPresentBox.CurrentCell.OwningColumn
        If Column Is pbcolName Then
            e.Control.ImeMode = ImeMode.Hiragana
        ElseIf Column Is pbcolGrade Then
            e.Control.ImeMode = ImeMode.Disable
            AddHandler e.Control.KeyPress, AddressOf GradeBox_KeyPress
        ElseIf Column Is pbcolAttribute Then
            e.Control.ImeMode = ImeMode.Hiragana
        End If
    End Sub

    ''' <summary>
    ''' After a user deletion, flushes the change (a soft or hard delete, then a reload) and
    ''' reapplies the filter. It then restores the scroll and selects the row at the deleted
    ''' position, clamped to the row count measured before the flush: deleting index 4 with a count
    ''' of 4 selects index 3. The last row is then selected as well.
    ''' </summary>
    Private Sub dgvPresentBox_UserDeletedRow(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowEventArgs) Handles dgvPresentBox.UserDeletedRow

        Dim DeletedRow As Integer = mDeletedPresentBoxRow
        mDeletedPresentBoxRow = -1
        If DeletedRow >= 0 Then
            With dgvPresentBox
                Dim RowCount As Integer = .Rows.Count - 1
                Dim FirstRow As Integer = .FirstDisplayedScrollingRowIndex
                If RowCount >= 0 Then
                    If FlushPresentBox() Then
                        UpdatePresentListFilter()
                    End If
                    If RowCount > 0 Then
                        If DeletedRow >= RowCount Then
                            DeletedRow = RowCount - 1
                        End If
                        .FirstDisplayedScrollingRowIndex = FirstRow
                        .CurrentCell = .Item(0, DeletedRow)
                        .Rows(DeletedRow).Selected = True
                    End If
                End If
            End With
        End If

    End Sub

    ''' <summary>
    ''' The row index is captured here while the row is still in the grid.
    ''' </summary>
    Private Sub dgvPresentBox_UserDeletingRow(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowCancelEventArgs) Handles dgvPresentBox.UserDeletingRow
        mDeletedPresentBoxRow = e.Row.Index
    End Sub

    ''' <summary>
    ''' Shows or hides the Deleted column, then saves pending edits and reloads the list with or
    ''' without soft-deleted rows. If there are no edits, Table is Nothing, which UpdatePresentBox
    ''' treats as success, so the reload still happens.
    ''' </summary>
    Private Sub chkShowAllPresents_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowAllPresents.CheckedChanged

        Try
            Dim ShowAll As Boolean = chkShowAllPresents.Checked
            pbcolDeleted.Visible = ShowAll
            Dim View As DataView = dgvPresentBox.DataSource()
            Dim Table As DataTable = View.Table().GetChanges()
            If FlushPresentBox(Table, ShowAll) Then
                UpdatePresentListFilter()
            End If
        Catch ex As Exception
            MessageBox(ex.Message, MsgBoxStyle.Exclamation, "CardManager", False)
        End Try

    End Sub

    ''' <summary>
    ''' With the box unchecked the user cannot start editing cells. Leaving tab 3 unchecks it.
    ''' </summary>
    Private Sub chkEditPresentBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkEditPresentBox.CheckedChanged
        Dim Mode As DataGridViewEditMode = DataGridViewEditMode.EditProgrammatically
        If chkEditPresentBox.Checked Then
            Mode = DataGridViewEditMode.EditOnEnter
        End If
        dgvPresentBox.EditMode = Mode
    End Sub

    Private Sub tsmipbCleanUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tsmipbCleanUp.Click
        CleanUpPresentBox()
    End Sub

    ''' <summary>
    ''' The skill index comes from the checkbox name: "chkSkill12".Substring(8) is "12", giving
    ''' index 11. Every checkbox must therefore be named chkSkill followed by its number.
    ''' </summary>
    Private Sub chkSkills_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles _
        chkSkill1.CheckedChanged, _
        chkSkill2.CheckedChanged, _
        chkSkill3.CheckedChanged, _
        chkSkill4.CheckedChanged, _
        chkSkill5.CheckedChanged, _
        chkSkill6.CheckedChanged, _
        chkSkill7.CheckedChanged, _
        chkSkill8.CheckedChanged, _
        chkSkill9.CheckedChanged, _
        chkSkill10.CheckedChanged, _
        chkSkill11.CheckedChanged, _
        chkSkill12.CheckedChanged, _
        chkSkill13.CheckedChanged, _
        chkSkill14.CheckedChanged, _
        chkSkill15.CheckedChanged, _
        chkSkill16.CheckedChanged
        Dim ch As CheckBox = sender
        Dim Index As Int32 = CInt(ch.Name.Substring(8)) - 1
        mSkills(Index) = ch.Checked
        SetupRowFilter()
    End Sub

    ''' <summary>
    ''' Enabled serves as the open/closed state, so Show and Hide always alternate.
    ''' </summary>
    Private Sub lblSkillFilter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSkillFilter.Click
        If pnlSkillFilter.Enabled Then
            HideSkillFilter()
        Else
            ShowSkillFilter()
        End If
    End Sub

    ''' <summary>
    ''' Draws a one-pixel frame around the panel, using Width-1 and Height-1 as the last pixel. The
    ''' top edge between the label's left and right ends is drawn in the shadow color instead,
    ''' leaving a gap under the label.
    ''' </summary>
    Private Sub pnlSkillFilter_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlSkillFilter.Paint
        With pnlSkillFilter.Size()
            Dim Border As Int32 = .Width - 1
            Dim Bottom As Int32 = .Height - 1
            Dim Left As Int32 = lblSkillFilter.Left
            Dim Right As Int32 = Left + lblSkillFilter.Width - 1
            With e.Graphics
                Using BorderPen As New Pen(SystemColors.ControlText)
                .DrawLine(BorderPen, New Point(0, 0), New Point(Left, 0))
                .DrawLine(BorderPen, New Point(Right, 0), New Point(Border, 0))
                .DrawLine(BorderPen, New Point(Border, 0), New Point(Border, Bottom))
                .DrawLine(BorderPen, New Point(Border, Bottom), New Point(0, Bottom))
                .DrawLine(BorderPen, New Point(0, Bottom), New Point(0, 0))
                End Using
                Using GapPen As New Pen(SystemColors.ButtonShadow)
                .DrawLine(GapPen, New Point(Left, 0), New Point(Right, 0))
                End Using
            End With
        End With
    End Sub
End Class
End Namespace
