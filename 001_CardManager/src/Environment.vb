' Shared helpers for a WinForms app: version-scoped per-user registry settings and data folder
' paths, saving and restoring form bounds, foreground message boxes and key filtering for numeric
' input. BaseKey, CommonDataDirectory and LocalDataDirectory all add the executing assembly's
' major.minor version, so each such version gets its own settings and folders. StoreFormPosition
' writes a comma-separated record under the form's Name in that key, and InitializeFormPosition
' reads it back. The public CheckNumber overloads take text and selection from a control and pass
' them to one private routine that accepts or rejects a typed character.
Imports System.IO
Imports Microsoft.Win32
Imports System.Reflection
Imports System.ComponentModel
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Windows.Forms

Namespace CardManager
Public Class Environment
    Public Const ApplicationName As String = "CardManager"
    Public Const CompanyKey As String = "PrivaTra"
    Public Const ProductName As String = "Kwiz"
    Public Const ProductKey As String = "CardManager"
    ''' <summary>
    ''' KeyBase and DataDirectoryBase hold the same relative path, so registry settings and data
    ''' folders line up under the same names.
    ''' </summary>
    Public Const KeyBase As String = CompanyKey & "\" & ProductName & "\" & ProductKey
    Public Const DataDirectoryBase As String = CompanyKey & "\" & ProductName & "\" & ProductKey

    Public Shared Function MessageBox(Message As String, _
                                 Optional ByVal Buttons As MsgBoxStyle = MsgBoxStyle.Exclamation, _
                                 Optional ByVal Title As String = ApplicationName, _
                                 Optional ByVal NoForeground As Boolean = False) As MsgBoxResult
        ' The foreground flag is added unless the caller opts out, so the box is not left hidden
        ' behind other windows. The default style shows the exclamation icon with an OK button.
        If Not NoForeground Then Buttons = Buttons Or MsgBoxStyle.MsgBoxSetForeground
        Return MsgBox(Message, Buttons, Title)
    End Function

    Public Shared Function GetVersion() As Version
        Dim A As Assembly = Assembly.GetExecutingAssembly
        Return A.GetName.Version
    End Function

    Public Shared ReadOnly Property BaseKey As String
        Get
            Dim V As Version = GetVersion()
            ' Only major.minor is used, so builds that share them share the same settings. Version
            ' 2.1 gives "Software\PrivaTra\Kwiz\CardManager\2.1".
            Return "Software\" & KeyBase & "\" & V.Major & "." & V.Minor
        End Get
    End Property

    Public Shared ReadOnly Property CommonApplicationDataDirectory() As String
        Get
            Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData)
        End Get
    End Property

    Public Shared ReadOnly Property LocalApplicationDataDirectory() As String
        Get
            Return System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
        End Get
    End Property

    Public Shared ReadOnly Property CommonDataDirectory As String
        Get
            Dim RV As String
            Dim V As Version = GetVersion()
            ' Only composes the path, for example version 2.1 gives CommonApplicationData, then
            ' DataDirectoryBase, then "2.1"; nothing here creates the folder.
            RV = Path.Combine(Path.Combine(CommonApplicationDataDirectory, DataDirectoryBase), V.Major & "." & V.Minor)
            Return RV
        End Get
    End Property

    Public Shared ReadOnly Property LocalDataDirectory As String
        Get
            Dim RV As String
            Dim V As Version = GetVersion()
            ' Same layout as CommonDataDirectory but under the per-user local application data
            ' folder.
            RV = Path.Combine(Path.Combine(LocalApplicationDataDirectory, DataDirectoryBase), V.Major & "." & V.Minor)
            Return RV
        End Get

    End Property

    Public Shared ReadOnly Property ModuleDirectory() As String
        Get
            ' Uses the file that holds this class's module, so the result is that file's folder,
            ' not the process working directory.
            Dim M As [Module] = GetType(Environment).Module
            Return System.IO.Path.GetDirectoryName(M.FullyQualifiedName)
        End Get
    End Property

    ''' <summary>
    ''' The caller owns and must dispose the returned key. CreateSubKey creates any missing path;
    ''' OpenSubKey opens read-only and returns Nothing if the key does not exist yet.
    ''' </summary>
    Public Shared Function GetUserBaseKey(Optional ByVal Writable As Boolean = False) As RegistryKey
        If Writable Then
            Return Registry.CurrentUser.CreateSubKey(BaseKey)
        Else
            Return Registry.CurrentUser.OpenSubKey(BaseKey)
        End If
    End Function

    Public Shared Sub InitializeFormPosition(ByVal Form As System.Windows.Forms.Form)
        Using K As RegistryKey = GetUserBaseKey()
        If K IsNot Nothing Then
            ' The value is stored under Form.Name, so forms with the same Name share one record.
            Dim S As String = CStr(K.GetValue(Form.Name))
            If S IsNot Nothing Then
                Dim Data() As Integer
                Dim D() As String = S.Split(","c)
                ' Only records of 3 to 5 fields are used: Mode, Left, Top, then optional Width and
                ' Height. Any other count leaves the form unchanged.
                Select Case D.Length
                    Case Is < 3
                        Exit Sub
                    Case Is > 5
                        Exit Sub
                End Select
                ' Five slots are always allocated; fields missing from a shorter record stay 0.
                ReDim Data(4)
                For I As Integer = 0 To D.Length - 1
                    ' One non-integer field aborts the restore before any property is set, so a
                    ' bad record never half-moves the form.
                    If Integer.TryParse(D(I), Data(I)) = False Then Exit Sub
                Next I
                Form.Left = Data(1)
                Form.Top = Data(2)
                ' Example: "3,100,50,800,600" places the form at 100,50 and, since Mode bits 1 and
                ' 2 are both set, sizes it 800 by 600.
                If (Data(0) And &H1) Then Form.Width = Data(3)
                If (Data(0) And &H2) Then Form.Height = Data(4)
            End If
        End If
        End Using
    End Sub

    Public Shared Function StoreFormPosition(ByVal Form As System.Windows.Forms.Form, Mode As Integer) As Boolean
        Try
            Using K As RegistryKey = GetUserBaseKey(True)
            If K IsNot Nothing Then
                ' Record layout is Mode,Left,Top, then Width if Mode bit 1 is set and Height if
                ' bit 2 is set, matching what InitializeFormPosition parses.
                Dim Buf As New System.Text.StringBuilder(CStr(Mode))
                Buf.Append(",")
                Buf.Append(CStr(Form.Left))
                Buf.Append(",")
                Buf.Append(CStr(Form.Top))
                If (Mode And &H1) Then
                    Buf.Append(",")
                    Buf.Append(CStr(Form.Width))
                End If
                If (Mode And &H2) Then
                    Buf.Append(",")
                    Buf.Append(CStr(Form.Height))
                End If
                K.SetValue(Form.Name, Buf.ToString, RegistryValueKind.String)
                Return True
            End If
            End Using
        Catch ex As Exception

        End Try
        Return False
    End Function

    Public Shared Function StoreFormPosition(ByVal Form As System.Windows.Forms.Form, WithSize As Boolean) As Boolean
        Dim Mode As Integer = 0
        ' WithSize True maps to Mode 3 (width and height), False to Mode 0 (position only).
        If WithSize Then Mode = &H3
        Return StoreFormPosition(Form, Mode)
    End Function

    Private Shared Function CheckNumber(ByVal Text As String, _
                                  ByVal Start As Integer, _
                                  ByVal SelectedLength As Integer, _
                                  ByRef KeyChar As Char, _
                                  ByVal NumDecimalPlaces As Integer, _
                                  ByVal AllowMinus As Boolean) As Boolean
        ' Control characters such as Backspace are always accepted so editing keys keep working.
        ' Every False path in this routine also sets KeyChar to ChrW(0).
        If Char.IsControl(KeyChar) Then Return True
        Dim TotalLength As Integer
        Dim PointPos As Integer
        If NumDecimalPlaces Then
            ' Check for decimal places
            TotalLength = Text.Length
            PointPos = Text.IndexOf("."c)
            If PointPos < 0 Then
                ' With no point, PointPos is set past the end so the decimal-places test never
                ' fires and the later point test sees that none exists.
                PointPos = TotalLength + 1
            End If
            If NumDecimalPlaces > 0 Then
                ' TotalLength - PointPos counts the point plus the digits after it. Example: with
                ' 2 places, "12.3" gives 4 - 2 = 2 and the key is allowed, while "12.34" gives 3
                ' and typing after the point is refused.
                If Start > PointPos And (TotalLength - PointPos - SelectedLength) > NumDecimalPlaces Then
                    KeyChar = ChrW(0)
                    Return False
                End If
            End If
        End If
        If Char.IsNumber(KeyChar) Then Return True
        ' Decimal point
        If NumDecimalPlaces AndAlso (KeyChar = "."c) Then
            ' A point is accepted only if none exists yet or the selection spans the existing
            ' point, which the keystroke will replace.
            If (PointPos > TotalLength) Or (Start <= PointPos And (Start + SelectedLength) > PointPos) Then
                Return True
            End If
        End If
        ' Return True if minus sign at the start and no other minus sign or a selection.
        If AllowMinus AndAlso KeyChar = "-"c AndAlso Start = 0 Then
            ' PointPos is reused here to hold the position of an existing minus sign.
            PointPos = Text.IndexOf("-"c)
            If PointPos < 0 Or SelectedLength > 0 Then Return True
        End If
        KeyChar = ChrW(0)
        Return False
    End Function

    Public Shared Function CheckNumber(ByVal TextBox As TextBox, _
                                  ByRef KeyChar As Char, _
                                  Optional ByVal NumDecimalPlaces As Integer = 0, _
                                  Optional ByVal AllowMinus As Boolean = False) As Boolean
        Dim T As String = ""
        Dim S As Integer = 0
        Dim L As Integer = 0
        If TextBox IsNot Nothing Then
            ' With no control, empty text and a zero caret are passed, so only the character
            ' itself is judged.
            S = TextBox.SelectionStart
            L = TextBox.SelectionLength
            T = TextBox.Text
        End If
        Return CheckNumber(T, S, L, KeyChar, NumDecimalPlaces, AllowMinus)
    End Function

    Public Shared Function CheckNumber(ByVal ComboBox As ComboBox, _
                                  ByRef KeyChar As Char, _
                               Optional ByVal NumDecimalPlaces As Integer = 0, _
                               Optional ByVal AllowMinus As Boolean = False) As Boolean
        Dim T As String = ""
        Dim S As Integer = 0
        Dim L As Integer = 0
        If ComboBox IsNot Nothing Then
            S = ComboBox.SelectionStart
            L = ComboBox.SelectionLength
            T = ComboBox.Text
        End If
        Return CheckNumber(T, S, L, KeyChar, NumDecimalPlaces, AllowMinus)
    End Function

    Public Shared Function CheckNumber(ByVal Control As Control, _
                                       ByRef KeyChar As Char, _
                                       Optional ByVal NumDecimalPlaces As Integer = 0, _
                                       Optional ByVal AllowMinus As Boolean = False) As Boolean
        ' The type match is exact, so controls derived from TextBox or ComboBox, like any other
        ' control, return False with KeyChar unchanged.
        If Control.GetType Is GetType(TextBox) Then
            Return CheckNumber(DirectCast(Control, TextBox), KeyChar, NumDecimalPlaces, AllowMinus)
        ElseIf Control.GetType Is GetType(ComboBox) Then
            Return CheckNumber(DirectCast(Control, ComboBox), KeyChar, NumDecimalPlaces, AllowMinus)
        End If
        Return False
    End Function


End Class
End Namespace
