' Maps composite error codes to messages, details and guidance folders. The shared constructor
' reads ErrorCodes.txt and the guidance folder tree once, on first use of the class. The Get*Code
' builders form a code by putting one category digit in front of a zero-padded number. The lookups
' then try that code as given and, if it isn't found, retry with the characters turned into
' wildcards from the right.
Option Explicit On

Imports System.IO
Imports System.Text

Public Class ErrorCodeManager
    Private Const BASE_MONEYUNIT As String = "1"
    Private Const BASE_APPICATION As String = "0"
    Private Const BASE_CREDITREADER As String = "5"
    Private Const BASE_CREDITTERM As String = "6"
    Private Const BASE_CREDITCENTER As String = "7"
    Private Const BASE_QRREADER As String = "9"

    ' SSSCFromBaseエラーコード視点
    Public Const APPERR_MEMBER_USED As Integer = 20
    Public Const APPERR_MEMBER_EXPIRED As Integer = 21

    ' SSSCAppエラーコード視点
    Public Const APPERR_COMMUNICATION As Integer = 100

    Public Shared ErrorDic As Dictionary(Of String, String)
    Private Shared DetailDic As Dictionary(Of String, String)

    Private Shared GuidanceList As List(Of String)
    Private Shared FolderExist As Boolean

    Shared Sub New()
        Dim loadedErrorDic = New Dictionary(Of String, String)
        Dim loadedDetailDic = New Dictionary(Of String, String)

        Try
            ' Each line is "code,message[,detail]", split into at most three parts, so a detail
            ' may contain commas. A later line with the same code overwrites the earlier one.
            ' Reading stops at the first empty line or at end of file. A line with no comma
            ' throws, and that exception, like a missing file, is swallowed, keeping whatever
            ' entries were read before it.
            Using sr As New StreamReader(".\ErrorCodes.txt")
                Dim s As String = sr.ReadLine()
                While s <> ""
                    Dim element = s.Split(",".ToCharArray(), 3)
                    loadedErrorDic(element(0)) = element(1)
                    If element.Length = 3 Then
                        loadedDetailDic(element(0)) = element(2)
                    End If
                    s = sr.ReadLine()
                End While
            End Using
        Catch ex As System.Exception
            '無視する
        End Try

        ' Assigned after the Try, so both dictionaries are set even when loading fails.
        ErrorDic = loadedErrorDic
        DetailDic = loadedDetailDic

        If Directory.Exists(".\guidance\") Then
            ' Collects every subfolder at any depth as a path relative to the guidance folder, so
            ' ".\guidance\A\B" is stored as "A\B".
            Dim paths = System.IO.Directory.GetDirectories(".\guidance\", "*", System.IO.SearchOption.AllDirectories)
            Dim loadedGuidanceList = New List(Of String)

            For Each elem As String In paths
                loadedGuidanceList.Add(elem.Replace(".\guidance\", ""))
            Next

            GuidanceList = loadedGuidanceList
            FolderExist = True
        Else
            FolderExist = False
        End If
    End Sub

    ''' <summary>
    ''' For example, "12" gives "10012". An input of four or more characters is used as is, so
    ''' "12345" gives "112345".
    ''' </summary>
    Public Shared Function GetMoneyUnitCode(ByVal code As String) As String
        Return BASE_MONEYUNIT & ZeroFill(code)
    End Function

    Public Shared Function GetCreditReaderCode(ByVal code As String) As String
        Return BASE_CREDITREADER & ZeroFill(code)
    End Function

    Public Shared Function GetCreditTerminalCode(ByVal code As String) As String
        Return BASE_CREDITTERM & ZeroFill(code)
    End Function

    Public Shared Function GetCreditCenterCode(ByVal code As String) As String
        Return BASE_CREDITCENTER & ZeroFill(code)
    End Function

    ''' <summary>
    ''' "D4" already pads to four digits, so 7 gives "00007".
    ''' </summary>
    Public Shared Function GetAppErrorCode(ByVal code As Integer) As String
        Return BASE_APPICATION & ZeroFill(code.ToString("D4"))
    End Function

    ''' <summary>
    ''' For example, "23" gives "0123".
    ''' </summary>
    Public Shared Function GetPrinterErrorCode(ByVal code As String) As String
        'プリンタのエラーコードは端末アプリ側からみると同じ桁数なので、
        'ゼロフィルはしない。
        Return BASE_APPICATION & "1" & code
    End Function

    Public Shared Function GetErrorMessage(ByVal code As String) As String
        Return FindCode(ErrorDic, code)
    End Function

    Public Shared Function GetErrorDetail(ByVal code As String) As String
        Return FindCode(DetailDic, code)
    End Function

    ''' <summary>
    ''' Tries each form in turn and returns the first match. For "10012" the forms are "10012",
    ''' "1001*", "100**", "10***" and "1****". The all-"*" form is never tried, and when nothing
    ''' matches the result is "".
    ''' </summary>
    Private Shared Function FindCode(ByVal dic As Dictionary(Of String, String), ByVal code As String) As String
        If code = "" Then
            Return ""
        End If

        Dim builder As StringBuilder = New StringBuilder(code)

        For i As Integer = 0 To builder.Length - 1
            Dim c As String = builder.ToString()

            If dic.ContainsKey(c) Then
                Return dic(c)
            End If

            builder(builder.Length - i - 1) = "*"c
        Next

        Return ""
    End Function

    Private Shared Function ZeroFill(ByVal input As String) As String
        If input.Length < 4 Then
            Return New String("0"c, 4 - input.Length) & input
        End If

        Return input
    End Function

    ''' <summary>
    ''' Works like FindCode but uses "_" as the wildcard and returns the matching folder name. When
    ''' the guidance folder was absent, GuidanceList was never built, and the FolderExist check
    ''' returns before it is used.
    ''' </summary>
    Public Shared Function GetExistGuidance(ByVal code As String) As String
        If Not FolderExist OrElse code = "" Then
            Return ""
        End If

        Dim builder As StringBuilder = New StringBuilder(code)

        For i As Integer = 0 To builder.Length - 1
            Dim c As String = builder.ToString()

            If GuidanceList.Contains(c) Then
                Return c
            End If

            builder(builder.Length - i - 1) = "_"c
        Next

        Return ""
    End Function

End Class
