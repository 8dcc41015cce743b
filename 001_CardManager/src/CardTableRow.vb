' Gives typed access to one card row: each property reads or writes one CardTable column through
' its column constant and converts the value. The nullable columns follow fixed mappings. Strings
' that are Nothing or empty, and numbers at or below zero, are stored as DBNull. DBNull reads back
' as Nothing, an empty string or zero, depending on the property. Id, the grade columns, Hidden
' and the skill columns are converted directly and so need a non-DBNull value. CardTable creates
' these rows in NewRowFromBuilder through the Protected Friend constructor.
Namespace CardManager
Public Class CardTableRow
  Inherits DataRow

  Protected Friend Sub New(ByVal Builder As DataRowBuilder)
    MyBase.New(Builder)

  End Sub

#Region "元データ"
  ''' <summary>
  ''' Read-only because CardTable makes this the auto-increment key; CInt throws if the column is
  ''' DBNull.
  ''' </summary>
  Public ReadOnly Property Id() As Int32
    Get
      Return CInt(Me(CardTable.cidId))
    End Get
  End Property
  Public Property CardName() As String
    Get
      Return CStr(Me.Item(CardTable.cidName))
    End Get
    Set(ByVal Value As String)
      Me.Item(CardTable.cidName) = Value
    End Set
  End Property
  ''' <summary>
  ''' Falls back to CardName when the column is DBNull or an empty string, so a card with no reading
  ''' returns its name. Setting an empty string therefore reads back as the name.
  ''' </summary>
  Public Property Phonetic() As String
    Get
      Dim value As Object = Me.Item(CardTable.cidPhonetic)
      If value Is DBNull.Value Then
        Return CardName
      End If
      Dim text As String = CStr(value)
      If text = "" Then
        Return CardName
      End If
      Return text
    End Get
    Set(ByVal Value As String)
      Me.Item(CardTable.cidPhonetic) = Value
    End Set
  End Property
  Public Property AttributeId() As Int32
    Get
      Return CInt(Me.Item(CardTable.cidAttributeId))
    End Get
    Set(ByVal Value As Int32)
      Me.Item(CardTable.cidAttributeId) = Value
    End Set
  End Property
  ''' <summary>
  ''' Nothing or an empty string is stored as DBNull and read back as Nothing, so setting an empty
  ''' string does not round-trip.
  ''' </summary>
  Public Property Category() As String
    Get
      Dim value As Object = Me.Item(CardTable.cidCategory)
      If value Is DBNull.Value Then
        Return Nothing
      Else
        Return CStr(value)
      End If
    End Get
    Set(ByVal Value As String)
      If String.IsNullOrEmpty(Value) Then
        Me.Item(CardTable.cidCategory) = DBNull.Value
      Else
        Me.Item(CardTable.cidCategory) = Value
      End If
    End Set
  End Property
  ''' <summary>
  ''' Zero and negative values are stored as DBNull and read back as 0.0, so setting -2.5 reads back
  ''' 0.
  ''' </summary>
  Public Property Estimation() As Single
    Get
      Dim value As Object = Me.Item(CardTable.cidEstimation)
      If value Is DBNull.Value Then
        Return 0.0F
      Else
        Return CSng(value)
      End If
    End Get
    Set(ByVal Value As Single)
      If Value <= 0 Then
        Me.Item(CardTable.cidEstimation) = DBNull.Value
      Else
        Me.Item(CardTable.cidEstimation) = Value
      End If
    End Set
  End Property
  ''' <summary>
  ''' Read with CShort and no DBNull check; the table's default of 0 keeps new rows readable, and
  ''' the same holds for FinalGrade and TargetGrade.
  ''' </summary>
  Public Property CurrentGrade() As Int16
    Get
      Return CShort(Me.Item(CardTable.cidCurrentGrade))
    End Get
    Set(ByVal Value As Int16)
      Me.Item(CardTable.cidCurrentGrade) = Value
    End Set
  End Property
  ''' <summary>
  ''' Same mapping as Estimation: values at or below 0 become DBNull and read back as 0, so 0 and
  ''' negative inputs cannot be told apart from unset.
  ''' </summary>
  Public Property Cost() As Int16
    Get
      Dim value As Object = Me.Item(CardTable.cidCost)
      If value Is DBNull.Value Then
        Return 0
      Else
        Return CShort(value)
      End If
    End Get
    Set(ByVal Value As Int16)
      If Value <= 0 Then
        Me.Item(CardTable.cidCost) = DBNull.Value
      Else
        Me.Item(CardTable.cidCost) = Value
      End If
    End Set
  End Property
  ''' <summary>
  ''' Same non-positive-to-DBNull mapping as Cost, and HP and ATK follow it too.
  ''' </summary>
  Public Property Level() As Int16
    Get
      Dim value As Object = Me.Item(CardTable.cidLevel)
      If value Is DBNull.Value Then
        Return 0
      Else
        Return CShort(value)
      End If
    End Get
    Set(ByVal Value As Int16)
      If Value <= 0 Then
        Me.Item(CardTable.cidLevel) = DBNull.Value
      Else
        Me.Item(CardTable.cidLevel) = Value
      End If
    End Set
  End Property
  Public Property HP() As Int16
    Get
      Dim value As Object = Me.Item(CardTable.cidHP)
      If value Is DBNull.Value Then
        Return 0
      Else
        Return CShort(value)
      End If
    End Get
    Set(ByVal Value As Int16)
      If Value <= 0 Then
        Me.Item(CardTable.cidHP) = DBNull.Value
      Else
        Me.Item(CardTable.cidHP) = Value
      End If
    End Set
  End Property
  Public Property ATK() As Int16
    Get
      Dim value As Object = Me.Item(CardTable.cidATK)
      If value Is DBNull.Value Then
        Return 0
      Else
        Return CShort(value)
      End If
    End Get
    Set(ByVal Value As Int16)
      If Value <= 0 Then
        Me.Item(CardTable.cidATK) = DBNull.Value
      Else
        Me.Item(CardTable.cidATK) = Value
      End If
    End Set
  End Property
  Public Property FinalGrade() As Int16
    Get
      Return CShort(Me.Item(CardTable.cidFinalGrade))
    End Get
    Set(ByVal Value As Int16)
      Me.Item(CardTable.cidFinalGrade) = Value
    End Set
  End Property
  Public Property TargetGrade() As Int16
    Get
      Return CShort(Me.Item(CardTable.cidTargetGrade))
    End Get
    Set(ByVal Value As Int16)
      Me.Item(CardTable.cidTargetGrade) = Value
    End Set
  End Property
  ''' <summary>
  ''' DBNull reads back as an empty string and an empty string is stored as DBNull, so both forms
  ''' read back as empty.
  ''' </summary>
  Public Property Remarks() As String
    Get
      Dim text As Object = Me.Item(CardTable.cidRemarks)
      If text Is DBNull.Value Then
        Return ""
      Else
        Return CStr(text)
      End If
    End Get
    Set(ByVal Value As String)
      If String.IsNullOrEmpty(Value) Then
        Me.Item(CardTable.cidRemarks) = DBNull.Value
      Else
        Me.Item(CardTable.cidRemarks) = Value
      End If
    End Set
  End Property
  ''' <summary>
  ''' Read with CBool and no DBNull check, so the column must hold a value before this is read.
  ''' </summary>
  Public Property Hidden() As Boolean
    Get
      Return CBool(Me(CardTable.cidHidden))
    End Get
    Set(ByVal Value As Boolean)
      Me(CardTable.cidHidden) = Value
    End Set
  End Property
  ''' <summary>
  ''' Maps columns Skill1 to Skill16 onto indexes 0 to 15. The getter builds a new array on each
  ''' call, so changing an element does not touch the row; the array must be assigned back to store
  ''' changes. The setter needs at least 16 elements and ignores any beyond index 15.
  ''' </summary>
  Public Property Skills() As Boolean()
    Get
      Dim Value(15) As Boolean
      Value(0) = CBool(Me(CardTable.cidSkill1))
      Value(1) = CBool(Me(CardTable.cidSkill2))
      Value(2) = CBool(Me(CardTable.cidSkill3))
      Value(3) = CBool(Me(CardTable.cidSkill4))
      Value(4) = CBool(Me(CardTable.cidSkill5))
      Value(5) = CBool(Me(CardTable.cidSkill6))
      Value(6) = CBool(Me(CardTable.cidSkill7))
      Value(7) = CBool(Me(CardTable.cidSkill8))
      Value(8) = CBool(Me(CardTable.cidSkill9))
      Value(9) = CBool(Me(CardTable.cidSkill10))
      Value(10) = CBool(Me(CardTable.cidSkill11))
      Value(11) = CBool(Me(CardTable.cidSkill12))
      Value(12) = CBool(Me(CardTable.cidSkill13))
      Value(13) = CBool(Me(CardTable.cidSkill14))
      Value(14) = CBool(Me(CardTable.cidSkill15))
      Value(15) = CBool(Me(CardTable.cidSkill16))
      Return Value
    End Get
    Set(ByVal Value As Boolean())
      Me(CardTable.cidSkill1) = Value(0)
      Me(CardTable.cidSkill2) = Value(1)
      Me(CardTable.cidSkill3) = Value(2)
      Me(CardTable.cidSkill4) = Value(3)
      Me(CardTable.cidSkill5) = Value(4)
      Me(CardTable.cidSkill6) = Value(5)
      Me(CardTable.cidSkill7) = Value(6)
      Me(CardTable.cidSkill8) = Value(7)
      Me(CardTable.cidSkill9) = Value(8)
      Me(CardTable.cidSkill10) = Value(9)
      Me(CardTable.cidSkill11) = Value(10)
      Me(CardTable.cidSkill12) = Value(11)
      Me(CardTable.cidSkill13) = Value(12)
      Me(CardTable.cidSkill14) = Value(13)
      Me(CardTable.cidSkill15) = Value(14)
      Me(CardTable.cidSkill16) = Value(15)
    End Set
  End Property
#End Region

End Class
End Namespace
