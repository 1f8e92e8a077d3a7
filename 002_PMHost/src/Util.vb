' Helpers for fixed-width Shift_JIS (code page 932) text measured in bytes, for the local IPv4
' address in display form, and for reading INI values through kernel32. SubStrSJIS and
' PadRightSJIS cut or pad by byte count without splitting a double-byte character.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class Util

    Private Declare Auto Function GetPrivateProfileString Lib "kernel32.dll" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Private Shared SJIS As Encoding = Encoding.GetEncoding(932)

    ''' <summary>
    ''' start and length are byte offsets. The loop walks from byte 0, taking two bytes at a lead
    ''' byte (129–159 or 224–252) and one otherwise, so i lands only on character starts. If a
    ''' character starts exactly at the window's last byte, that byte is blanked. Example: "あいう"
    ''' with (0,3) gives i = 2, a lead byte, so the result is "あ ".
    ''' </summary>
    Public Shared Function SubStrSJIS(ByVal input As String, ByVal start As Integer, ByVal length As Integer) As String
        Dim bytes As Byte() = SJIS.GetBytes(input)
        Dim i As Integer = 0
        Do While i < start + length - 1
            i += If((bytes(i) >= 129 AndAlso bytes(i) <= 159) OrElse (bytes(i) >= 224 AndAlso bytes(i) <= 252), 2, 1)
        Loop
        If i = start + length - 1 AndAlso ((bytes(start + length - 1) >= 129 AndAlso bytes(start + length - 1) <= 159) OrElse (bytes(start + length - 1) >= 224 And bytes(start + length - 1) <= 252)) Then
            bytes(start + length - 1) = 32
        End If
        Return SJIS.GetString(bytes, start, length)
    End Function

    ''' <summary>
    ''' Pads by bytes, not characters: "あ" to 4 gives "あ" plus two spaces.
    ''' </summary>
    Public Shared Function PadRightSJIS(ByVal input As String, ByVal length As Integer) As String
        Dim bytelen As Integer = LenBSJIS(input)
        If length < bytelen Then
            Return SubStrSJIS(input, 0, length)
        Else
            Return input & New String(" "c, length - bytelen)
        End If
    End Function

    Public Shared Function LenBSJIS(ByVal input As String) As Integer
        Return SJIS.GetByteCount(input)
    End Function

    ''' <summary>
    ''' Both branches are evaluated before the call, unlike the If operator.
    ''' </summary>
    Public Shared Function IIf(Of T)(ByVal exp As Boolean, ByVal truepart As T, ByVal falsepart As T) As T
        If exp Then
            Return truepart
        Else
            Return falsepart
        End If
    End Function

    Public Shared Function GetIPAddress() As IPAddress
        Dim addrs As IPAddress() = Dns.GetHostEntry(Dns.GetHostName()).AddressList
        For i As Integer = 0 To addrs.Length - 1
            If addrs(i).AddressFamily = AddressFamily.InterNetwork Then
                Return addrs(i)
            End If
        Next
        Return Nothing
    End Function

    Public Shared Function GetIPAddressString() As String
        Dim addr As IPAddress = GetIPAddress()
        If addr Is Nothing Then
            ' Twelve spaces keep the same width as the 12-digit form.
            Return New String(" "c, 12)
        Else
            Dim b As Byte() = addr.GetAddressBytes()
            Return String.Format("{0:000}{1:000}{2:000}{3:000}", b(0), b(1), b(2), b(3))
        End If
    End Function

    Public Shared Function GetINIValue(ByRef Section As String, ByRef KEY As String, ByRef ININame As String) As String
        Try
            ' Values are read into a 511-character buffer, so longer values are truncated. A
            ' missing key returns the default "Failure".
            Dim sb As StringBuilder = New StringBuilder(vbNullChar, 511)
            GetPrivateProfileString(Section, KEY, "Failure", sb, 511, ININame)
            Return sb.ToString()
        Catch ex As Exception
            Return "Failure"
        End Try
    End Function

End Class
