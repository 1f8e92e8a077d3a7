''' <summary>
''' CSV読み込み用
''' </summary>
''' <remarks></remarks>
Public Class CsvReader
    Implements IDisposable

    'ファイル読み込み用StreamReader
    Private _Reader As System.IO.StreamReader
    '取得済み要素リスト
    Private _Elements As IList(Of String)
    '列数の限界指定
    Public Property ColumnLimit As Integer = 0

    ''' <summary>
    ''' Lines are decoded as code page 932 (Shift-JIS); the reader takes over the stream, and
    ''' Dispose closes both.
    ''' </summary>
    Public Sub New(stream As System.IO.Stream)
        _Reader = New System.IO.StreamReader(stream, System.Text.Encoding.GetEncoding(932))
    End Sub

    ''' <summary>
    ''' 次の行を読み込む
    ''' </summary>
    Public Function Read() As Boolean

        ' Empty lines are skipped, so a blank line never yields a row; at end of input the element
        ' list is emptied, so GetAt returns empty strings after Read returns False.
        Dim str As String = Nothing
        Do
            str = _Reader.ReadLine()
        Loop While str IsNot Nothing AndAlso str.Length <= 0

        If str Is Nothing Then
            _Elements = New String() {}
            Return False
        End If
        _Elements = SplitCSV(str, ColumnLimit)
        Return True

    End Function

    ''' <summary>
    ''' 要素を取得 (文字列)
    ''' </summary>
    Public Function GetAt(index As Integer) As String

        ' Read must run before any GetAt, because the element list starts as Nothing; an index
        ' past the last column gives an empty string.
        If index >= _Elements.Count Then
            Return ""
        End If
        Return _Elements(index)

    End Function

    ''' <summary>
    ''' 要素を取得 (型を指定)
    ''' </summary>
    Public Function GetAt(Of T)(index As Integer) As T

        If index >= _Elements.Count Then
            ' Past the last column this returns the default of T, which is 0 for numeric types.
            Return Nothing
        End If
        Return Convert.ChangeType(_Elements(index), GetType(T))

    End Function

    ''' <summary>
    ''' defaultval covers only a missing column; text that cannot be converted still makes
    ''' ChangeType throw.
    ''' </summary>
    Public Function GetAt(Of T)(index As Integer, defaultval As T) As T

        If index >= _Elements.Count Then
            Return defaultval
        End If
        Return Convert.ChangeType(_Elements(index), GetType(T))

    End Function

    ''' <summary>
    ''' Splits one line on commas outside double quotes; a field that both starts and ends with a
    ''' quote loses those two quotes, while doubled quotes inside it stay as written. When max is
    ''' above 0, splitting stops after max-1 fields, so "a,b,c,d" with max 3 gives a, b and "c,d".
    ''' </summary>
    Public Shared Function SplitCSV(input As String, Optional max As Integer = 0) As List(Of String)
        Dim startIndex As Integer, loadIndex As Integer, isQuoted As Boolean
        Dim elements As New List(Of String)

        If input Is Nothing Then Throw New ArgumentNullException("input")

        For index = 0 To input.Length - 1
            Select Case input.Chars(index)
                Case """"c
                    isQuoted = Not isQuoted
                Case ","c
                    If Not isQuoted Then
                        If input.Chars(loadIndex) = """"c AndAlso input.Chars(index - 1) = """"c Then
                            elements.Add(input.Substring(loadIndex + 1, index - loadIndex - 2))
                        Else
                            elements.Add(input.Substring(loadIndex, index - loadIndex))
                        End If
                        loadIndex = index + 1
                        If max > 0 AndAlso max <= elements.Count + 1 Then
                            index = input.Length
                        End If
                    End If
                Case Else
            End Select
            ' This is set on every pass, so after the loop it equals the line length for a
            ' non-empty line and stays 0 for an empty one.
            startIndex = input.Length
        Next
        ' At least one element is always returned: an empty line or a trailing comma adds an empty
        ' last field, so "a," gives a and an empty string.
        If loadIndex < startIndex Then
            If input.Chars(loadIndex) = """"c AndAlso input.Chars(startIndex - 1) = """"c Then
                elements.Add(input.Substring(loadIndex + 1, startIndex - loadIndex - 2))
            Else
                elements.Add(input.Substring(loadIndex, startIndex - loadIndex))
            End If
        Else
            elements.Add("")
        End If
        Return elements

    End Function

    ''' <summary>
    ''' Guards Dispose so that repeated calls close the reader only once.
    ''' </summary>
    Private disposedValue As Boolean

    ''' <summary> 
    ''' リソースを破棄します 
    ''' </summary> 
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' 既に破棄されている場合は、処理を行わない 
        If Not Me.disposedValue Then
            ' マネージ・アンマネージ リソースの破棄処理を行う旨のメッセージ 
            If disposing Then
                ' マネージ リソースの破棄処理を実行します 
                ' マネージ オブジェクトの Dispose() メソッドを呼び出します 
                _Reader.Close()
            End If
        End If
        ' 破棄処理が完了したことを表します 
        Me.disposedValue = True
    End Sub

    ''' <summary> 
    ''' リソースを破棄する 
    ''' </summary> 
    Public Sub Dispose() Implements IDisposable.Dispose
        ' リソースの破棄処理を行う旨のメッセージ 
        Dispose(True)
        ' ファイナライザ処理を無効とする 
        GC.SuppressFinalize(Me)
    End Sub

End Class
