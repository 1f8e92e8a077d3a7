' Converts between a fixed-layout Shift_JIS message and its fields. The 31-character header holds
' the app code, terminal number, source IP, message ID and sequence number as decimal text, and
' the data length as four hex digits. The data bytes follow the header. Both directions log the
' raw text.
Imports System.IO
Imports System.Text
Public Class Packet

    Public Const DEFAULT_APPCODE As String = "20"

    ''' <summary>
    ''' アプリケーションコード
    ''' A+端末番号+M(20+1+0020)
    ''' </summary>
    Public AppCode As String = DEFAULT_APPCODE

    ''' <summary>
    ''' 端末番号
    ''' </summary>
    Public TerminalNo As Integer = 0

    ''' <summary>
    ''' 送信元IPアドレス
    ''' </summary>
    Public SourceIP As String

    ''' <summary>
    ''' 伝票ID
    ''' </summary>
    Public MessageID As Integer

    ''' <summary>
    ''' シーケンス番号
    ''' </summary>
    Public SequenceNo As Integer

    ''' <summary>
    ''' データ長
    ''' </summary>
    Public DataLength As Integer

    ''' <summary>
    ''' 実データ
    ''' </summary>
    Public Data As String

    Public Sub New()

    End Sub

    Public Sub New(ByVal buf() As Byte)
        ' 31 is the header size, 2+5+12+4+4+4; shorter input cannot hold a header.
        If buf.Length < 31 Then
            Throw New ArgumentException("buf")
        End If

        ' 既定のエンコーディングで一旦文字列に変換
        Logger.Write("RX:{0}", Encoding.Default.GetString(buf).TrimEnd(ChrW(0)))
        Using ms As New MemoryStream(buf), sr As New BinaryReader(ms, Encoding.GetEncoding(932))
            AppCode = New String(sr.ReadChars(2))
            ' Only code 20 is accepted; any other code throws before the rest is parsed.
            If Not AppCode = DEFAULT_APPCODE Then
                Throw New Exception("Unknown Packet")
            End If
            Try
                TerminalNo = Integer.Parse(New String(sr.ReadChars(5)))
                SourceIP = New String(sr.ReadChars(12))
                MessageID = Integer.Parse(New String(sr.ReadChars(4)))
                SequenceNo = Integer.Parse(New String(sr.ReadChars(4)))
                ' The length field is a byte count in hex: "001A" reads 26 bytes of data, which
                ' are decoded as code page 932.
                DataLength = Convert.ToInt32(New String(sr.ReadChars(4)), 16)
                Data = Encoding.GetEncoding(932).GetString(sr.ReadBytes(DataLength))
            Catch ex As Exception
                Throw
            End Try
        End Using
    End Sub

    Public Function ToByteArray() As Byte()
        Dim ms As New MemoryStream(31)
        Using sw As New StreamWriter(ms, Encoding.GetEncoding(932))
            sw.Write(AppCode)
            ' Zero-padded to the widths the constructor reads, for example TerminalNo 3 as 00003.
            sw.Write(TerminalNo.ToString("00000"))
            ' Written as it stands; the reader takes exactly 12 characters, so SourceIP must be 12
            ' characters long to keep the later fields aligned.
            sw.Write(SourceIP)
            sw.Write(MessageID.ToString("0000"))
            sw.Write(SequenceNo.ToString("0000"))
            sw.Write(Util.LenBSJIS(Data).ToString("X4"))
            sw.Write(Data)
        End Using
        ' ToArray still works after the writer has closed the stream.
        Dim result As Byte() = ms.ToArray()
        Logger.Write("TX:{0}", Encoding.Default.GetString(result))
        Return result
    End Function

End Class
