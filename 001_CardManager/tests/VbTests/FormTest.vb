Imports System.IO
Imports Mono.Data.Sqlite

''' <summary>
''' Each test starts on a fresh Card.mdb made from Card.sql beside CardManager.exe, as the start
''' command does, and reaches the forms' controls by name. Modal dialogs that a test opens are
''' answered by the handlers it queues with OnDialog; any other one fails the test.
''' </summary>
<Collection("forms")>
Public MustInherit Class FormTest
    Implements IDisposable

    Protected ReadOnly DbPath As String = Path.Combine(Global.CardManager.Environment.ModuleDirectory, "Card.mdb")
    Private ReadOnly mDialogs As New Queue(Of Action(Of Form))
    Private ReadOnly mTimer As New Timer With {.Interval = 50}
    Private mMain As Global.CardManager.formMain
    Protected UnexpectedDialog As String
    ''' <summary>
    ''' A failed assertion of an answer, reported when the test ends.
    ''' </summary>
    Private Failure As Exception

    Protected Sub New()
        File.Delete(DbPath)
        Using Connection As New SqliteConnection("Data Source=" & DbPath)
            Connection.Open()
            Using Command = Connection.CreateCommand()
                Command.CommandText = File.ReadAllText(Path.Combine(Path.GetDirectoryName(DbPath), "Card.sql"))
                Command.ExecuteNonQuery()
            End Using
        End Using
        AddHandler mTimer.Tick, AddressOf AnswerDialog
        mTimer.Start()
    End Sub

    ''' <summary>
    ''' formMain, opened on the database as the program opens it.
    ''' </summary>
    Protected ReadOnly Property Main As Global.CardManager.formMain
        Get
            If mMain Is Nothing Then
                mMain = New Global.CardManager.formMain()
                mMain.Show()
                Application.DoEvents()
            End If
            Return mMain
        End Get
    End Property

    Protected Shared Function Ctl(Of T As Control)(ByVal Form As Form, ByVal Name As String) As T
        Return CType(Form.Controls.Find(Name, True)(0), T)
    End Function

    Protected Function Grid(ByVal Name As String) As DataGridView
        Return Ctl(Of DataGridView)(Main, Name)
    End Function

    ''' <summary>
    ''' Calls a protected On... method of a control, as Windows Forms does for a user's action.
    ''' </summary>
    Protected Shared Sub Raise(ByVal Target As Object, ByVal Method As String, ByVal ParamArray Args() As Object)
        Dim Info = Target.GetType().GetMethods(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
            First(Function(m) m.Name = Method AndAlso m.GetParameters().Length = Args.Length)
        Info.Invoke(Target, Args)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' The values of one column of a grid as shown, row by row, the new-row placeholder left out.
    ''' </summary>
    Protected Shared Function Column(ByVal View As DataGridView, ByVal Name As String) As String()
        Return View.Rows.Cast(Of DataGridViewRow).Where(Function(r) Not r.IsNewRow).
            Select(Function(r) CStr(r.Cells(Name).FormattedValue)).ToArray()
    End Function

    ''' <summary>
    ''' Sets a cell through its editing control, as typing or choosing from a list does. A row of
    ''' -1 is the new-row placeholder.
    ''' </summary>
    Protected Shared Sub EditCell(ByVal View As DataGridView, ByVal Row As Integer, ByVal ColumnName As String, ByVal Text As String)
        View.Focus()
        View.CurrentCell = View.Rows(If(Row < 0, View.NewRowIndex, Row)).Cells(ColumnName)
        View.BeginEdit(True)
        Dim List = TryCast(View.EditingControl, ComboBox)
        If List IsNot Nothing Then
            List.SelectedIndex = List.FindStringExact(Text)
        Else
            View.EditingControl.Text = Text
        End If
        View.EndEdit()
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' The next modal dialog (formCardEditor, or the message box of MsgBox) is handed to Answer.
    ''' </summary>
    Protected Sub OnDialog(ByVal Answer As Action(Of Form))
        mDialogs.Enqueue(Answer)
    End Sub

    Private Sub AnswerDialog(ByVal sender As Object, ByVal e As EventArgs)
        For Each Form As Form In Application.OpenForms
            If Form IsNot mMain AndAlso Form.Visible AndAlso Form.Tag Is Nothing Then
                Form.Tag = "answered"
                If mDialogs.Count > 0 Then
                    ' Run from the message loop, not from this tick, so that the timer answers a
                    ' dialog that the answer opens.
                    Dim Answer = mDialogs.Dequeue()
                    Dim Dialog = Form
                    Form.BeginInvoke(New MethodInvoker(
                        Sub()
                            Try
                                Answer(Dialog)
                            Catch ex As Exception
                                Failure = ex
                                Dialog.Close()
                            End Try
                        End Sub))
                Else
                    UnexpectedDialog = String.Join(" ", Form.Controls.Cast(Of Control).Select(Function(c) c.Text))
                    Form.Close()
                End If
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clicks the button of a message box that shows Text.
    ''' </summary>
    Protected Shared Sub Press(ByVal Dialog As Form, ByVal Text As String)
        Dialog.Controls.OfType(Of Button).First(Function(b) b.Text.Replace("&", "") = Text).PerformClick()
    End Sub

    ''' <summary>
    ''' Clicks a button as a user does: the focus moves to it first, so the control it leaves is
    ''' validated and left.
    ''' </summary>
    Protected Shared Sub Click(ByVal Button As Button)
        Button.Focus()
        Application.DoEvents()
        Button.PerformClick()
    End Sub

    Protected Function Query(ByVal Sql As String) As Object
        Using Connection As New SqliteConnection("Data Source=" & DbPath)
            Connection.Open()
            Using Command = Connection.CreateCommand()
                Command.CommandText = Sql
                Return Command.ExecuteScalar()
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        mTimer.Dispose()
        If mMain IsNot Nothing Then mMain.Dispose()
        If Failure IsNot Nothing Then Throw New Exception("In a dialog: " & Failure.Message, Failure)
        Assert.Null(UnexpectedDialog)
    End Sub

End Class
