' Splits a text into comma-separated fields by means of a cursor. Setting Text resets the cursor
' to the start. Each GetField call returns the next field and moves past its comma, and IsEmpty
' reports when the cursor has reached the end. Buffer reads any character by position without
' moving the cursor.
Imports System.Text

Namespace CardManager
Public Class CsvText

  ''' <summary>
  ''' ソーステキストを生成する
  ''' </summary>
  Public Sub New()
    mSource = Nothing
  End Sub
  ''' <summary>
  ''' ソーステキストを生成する
  ''' </summary>
  Public Sub New(ByVal Source As String)
    Me.Text = Source
  End Sub
  ''' <summary>
  ''' ソーステキストからすべてのデータを取得したか。
  ''' </summary>
  Public ReadOnly Property IsEmpty() As Boolean
    Get
      Return mCurrent >= mSource.Length
    End Get
  End Property
  ''' <summary>
  ''' このCSVファイルのテキスト
  ''' </summary>
  ''' <remarks>
  ''' このプロパティを設定した場合、ソーステキストのカーソルは0になります。
  ''' このプロパティを取得した場合、ソーステキストのカーソルは変わりません。
  ''' </remarks>
  Public Property Text() As String
    Get
      Return New String(mSource)
    End Get
    Set(ByVal Value As String)
      mSource = Value.ToCharArray()
      mCurrent = 0
    End Set
  End Property
  ''' <summary>
  ''' 指定した位置のデータを取得する
  ''' </summary>
  Public Function Buffer(ByVal Index As Integer) As Char
    Return mSource(Index)
  End Function
  ''' <summary>
  ''' 一つの要素を取得する
  ''' </summary>
  Public Function GetField() As String
    ' Quotes toggle a quoted state anywhere in a field and are dropped, but each kind is kept
    ' inside the other. For a'b,c'd the field is ab,cd. Line breaks are ordinary characters, and
    ' an unclosed quote takes the rest of the text. After a trailing comma IsEmpty is already
    ' true, so the final empty field is never returned.
    Dim str As New StringBuilder(255)
    Dim single_quote As Boolean = False
    Dim double_quote As Boolean = False
    Dim backslash As Boolean = False
    While mCurrent < mSource.Length
      Dim current As Char = mSource(mCurrent)
      mCurrent = mCurrent + 1
      ' The character after a backslash is appended literally, even a quote, comma or backslash.
      If backslash Then
        str.Append(current)
        backslash = False
        Continue While
      End If
      Select Case current
        Case "\"c
          backslash = True
        Case """"c
          If single_quote Then
            str.Append(current)
          Else
            double_quote = Not double_quote
          End If
        Case "'"c
          If double_quote Then
            str.Append(current)
          Else
            single_quote = Not single_quote
          End If
        Case ","c
          If single_quote Or double_quote Then
            str.Append(current)
          Else
            Exit While
          End If
        Case Else
          str.Append(current)
      End Select
    End While
    ' A backslash at the very end has nothing to escape, so it is kept as itself.
    If backslash Then
      str.Append("\"c)
    End If
    Return str.ToString()
  End Function
  Private mSource As Char()
  Private mCurrent As Integer
End Class
End Namespace
