Namespace CardManager
''' <summary>
''' formMain calls these members of Environment unqualified. A module of the containing namespace
''' is found before the imports, so MessageBox binds here rather than to the Windows Forms class.
''' </summary>
Friend Module EnvironmentMembers

    Public Function MessageBox(Message As String, _
                               Optional ByVal Buttons As MsgBoxStyle = MsgBoxStyle.Exclamation, _
                               Optional ByVal Title As String = Environment.ApplicationName, _
                               Optional ByVal NoForeground As Boolean = False) As MsgBoxResult
        Return Environment.MessageBox(Message, Buttons, Title, NoForeground)
    End Function

    ''' <summary>
    ''' Late bound, so the overload for the sender's own type (TextBox or ComboBox) is chosen.
    ''' </summary>
    Public Function CheckNumber(ByVal Control As Object, _
                                ByRef KeyChar As Char, _
                                Optional ByVal NumDecimalPlaces As Integer = 0, _
                                Optional ByVal AllowMinus As Boolean = False) As Boolean
        Return Environment.CheckNumber(Control, KeyChar, NumDecimalPlaces, AllowMinus)
    End Function

    Public ReadOnly Property ModuleDirectory() As String
        Get
            Return Environment.ModuleDirectory
        End Get
    End Property

    Public Sub InitializeFormPosition(ByVal Form As System.Windows.Forms.Form)
        Environment.InitializeFormPosition(Form)
    End Sub

    Public Function StoreFormPosition(ByVal Form As System.Windows.Forms.Form, WithSize As Boolean) As Boolean
        Return Environment.StoreFormPosition(Form, WithSize)
    End Function

End Module
End Namespace
