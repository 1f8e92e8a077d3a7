Imports System.Runtime.CompilerServices

''' <summary>
''' Lookups on string dictionaries, such as the Data map built from a result file; each returns
''' defaultval when the key is absent or, for the typed lookups, when the text does not parse.
''' </summary>
Friend Module Extensions
    <Extension>
    Public Function TryGetInt(dic As Dictionary(Of String, String), name As String, Optional defaultval As Integer = Nothing) As Integer
        ' A defaultval of Nothing means 0 here, so a missing key or text like "12a" yields 0.
        Dim r As Integer
        If dic.ContainsKey(name) AndAlso Integer.TryParse(dic(name), r) Then
            Return r
        Else
            Return defaultval
        End If
    End Function

    <Extension>
    Public Function TryGetBool(dic As Dictionary(Of String, String), name As String, Optional defaultval As Boolean = Nothing) As Boolean
        Dim r As Boolean
        ' Boolean.TryParse accepts True or False in any letter case; other text such as "1" falls
        ' back to defaultval, which is False by default.
        If dic.ContainsKey(name) AndAlso Boolean.TryParse(dic(name), r) Then
            Return r
        Else
            Return defaultval
        End If
    End Function

    <Extension>
    Public Function TryGetString(dic As Dictionary(Of String, String), name As String, Optional defaultval As String = Nothing) As String
        ' A present key returns its text unchanged, even when empty.
        If dic.ContainsKey(name) Then
            Return dic(name)
        Else
            Return defaultval
        End If
    End Function

    <Extension>
    Public Function TryGetDateTime(dic As Dictionary(Of String, String), name As String, format As String, Optional defaultval As Date = Nothing) As DateTime
        Dim r As Date
        ' The value must match format exactly; a null provider means the current culture, and
        ' AssumeLocal marks the result as local time.
        If dic.ContainsKey(name) AndAlso Date.TryParseExact(dic(name), format, Nothing, Globalization.DateTimeStyles.AssumeLocal, r) Then
            Return r
        Else
            Return defaultval
        End If
    End Function

End Module
