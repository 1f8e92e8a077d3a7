Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' PC/SC (winscard.dll) 対応のICカードリーダー。カードが置かれるとUIDを読み、
''' ATRから種別 (NFCA / NFCF) を判定して CardRead を上げる。
''' ICReaderParams が空でなければ、その文字列を名前に含むリーダーを使う。
''' </summary>
Public Class WscICReader
    Inherits ICReader
    Implements IDisposable

    Private Const LOGNAME As String = "WSCIC"

    Private Const SCARD_S_SUCCESS As Integer = 0
    Private Const SCARD_SCOPE_USER As Integer = 0
    Private Const SCARD_SHARE_SHARED As Integer = 2
    Private Const SCARD_PROTOCOL_T0 As Integer = 1
    Private Const SCARD_PROTOCOL_T1 As Integer = 2
    Private Const SCARD_LEAVE_CARD As Integer = 0
    Private Const SCARD_STATE_UNAWARE As Integer = 0
    Private Const SCARD_STATE_CHANGED As Integer = &H2
    Private Const SCARD_STATE_PRESENT As Integer = &H20
    Private Const SCARD_E_TIMEOUT As Integer = &H8010000A

    ' PC/SC Part3 のATRで規格を表すバイトの位置と、FeliCaの値
    Private Const ATR_STANDARD_INDEX As Integer = 12
    Private Const ATR_STANDARD_FELICA As Byte = &H11

    ''' <summary>
    ''' CharSet.Unicode marshals szReader as a wide string, matching the W entry points chosen
    ''' below. rgbAtr is laid out inline as 36 bytes, and ThreadProc allocates exactly that many.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure SCARD_READERSTATE
        Public szReader As String
        Public pvUserData As IntPtr
        Public dwCurrentState As Integer
        Public dwEventState As Integer
        Public cbAtr As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=36)>
        Public rgbAtr() As Byte
    End Structure

    ''' <summary>
    ''' Two Integers make 8 bytes, the size ReadCard passes as cbPciLength.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure SCARD_IO_REQUEST
        Public dwProtocol As Integer
        Public cbPciLength As Integer
    End Structure

    <DllImport("winscard.dll")>
    Private Shared Function SCardEstablishContext(dwScope As Integer, pvReserved1 As IntPtr, pvReserved2 As IntPtr, ByRef phContext As IntPtr) As Integer
    End Function
    <DllImport("winscard.dll")>
    Private Shared Function SCardReleaseContext(hContext As IntPtr) As Integer
    End Function
    <DllImport("winscard.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function SCardListReaders(hContext As IntPtr, mszGroups As String, mszReaders As Char(), ByRef pcchReaders As Integer) As Integer
    End Function
    <DllImport("winscard.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function SCardGetStatusChange(hContext As IntPtr, dwTimeout As Integer, <[In], Out> rgReaderStates As SCARD_READERSTATE(), cReaders As Integer) As Integer
    End Function
    <DllImport("winscard.dll", CharSet:=CharSet.Unicode)>
    Private Shared Function SCardConnect(hContext As IntPtr, szReader As String, dwShareMode As Integer, dwPreferredProtocols As Integer, ByRef phCard As IntPtr, ByRef pdwActiveProtocol As Integer) As Integer
    End Function
    <DllImport("winscard.dll")>
    Private Shared Function SCardDisconnect(hCard As IntPtr, dwDisposition As Integer) As Integer
    End Function
    <DllImport("winscard.dll")>
    Private Shared Function SCardTransmit(hCard As IntPtr, ByRef pioSendPci As SCARD_IO_REQUEST, pbSendBuffer As Byte(), cbSendLength As Integer, pioRecvPci As IntPtr, pbRecvBuffer As Byte(), ByRef pcbRecvLength As Integer) As Integer
    End Function

    ''' <summary>
    ''' Created in Init and shared with the worker. It is released on each Init failure after it was
    ''' opened, and in Terminate only after the worker has been joined.
    ''' </summary>
    Private _Context As IntPtr
    Private _Reader As String
    Private _Initialized As Boolean
    ''' <summary>
    ''' Written by Start and Stop on the caller's thread and read by the worker. It only controls
    ''' reading: presence is tracked either way, so a card already lying on the reader when Start is
    ''' called is not read until it is lifted and placed again.
    ''' </summary>
    Private _Enabled As Boolean
    ''' <summary>
    ''' Checked once per status wait, so Terminate's Join can take up to about 500 ms, or about a
    ''' second while the worker sleeps after an error.
    ''' </summary>
    Private _Exit As Boolean
    Private _Worker As Thread

    Public Overrides ReadOnly Property SupportedCardTypes As String
        Get
            Return String.Join(",", {ICReader.TYPE_TypeA, ICReader.TYPE_Felica})
        End Get
    End Property

    Public Overrides Sub Init()
        If _Initialized Then
            Return
        End If
        Try
            Dim rc = SCardEstablishContext(SCARD_SCOPE_USER, IntPtr.Zero, IntPtr.Zero, _Context)
            If rc <> SCARD_S_SUCCESS Then
                Logger.WriteTrace(LOGNAME, "SCardEstablishContext={0:X8}", rc)
                Return
            End If

            Dim len As Integer = 0
            ' Two-call pattern: the first call, with no buffer, returns the needed length in
            ' characters, and the second fills the buffer. If the first call fails, the second is
            ' skipped and the failure is logged.
            rc = SCardListReaders(_Context, Nothing, Nothing, len)
            Dim buf(Math.Max(len, 1) - 1) As Char
            If rc = SCARD_S_SUCCESS Then rc = SCardListReaders(_Context, Nothing, buf, len)
            If rc <> SCARD_S_SUCCESS Then
                Logger.WriteTrace(LOGNAME, "SCardListReaders={0:X8}", rc)
                SCardReleaseContext(_Context)
                Return
            End If
            ' 名前の一覧は NUL 区切り
            Dim names = New String(buf, 0, len).Split(New Char() {ChrW(0)}, StringSplitOptions.RemoveEmptyEntries)
            ' A Nothing or empty ICReaderParams matches the first reader, since every string
            ' contains "". The match is case-sensitive.
            _Reader = names.FirstOrDefault(Function(n) n.Contains(If(My.Settings.ICReaderParams, "")))
            Logger.WriteTrace(LOGNAME, "Readers={0} Use={1}", String.Join("|", names), _Reader)
            If _Reader Is Nothing Then
                SCardReleaseContext(_Context)
                Return
            End If
        Catch ex As Exception When TypeOf ex Is DllNotFoundException OrElse TypeOf ex Is EntryPointNotFoundException
            Logger.WriteTrace(LOGNAME, ex.Message)
            Return
        End Try

        _Initialized = True
        _Exit = False
        _Worker = New Thread(AddressOf ThreadProc)
        _Worker.IsBackground = True
        _Worker.Start()
    End Sub

    Public Overrides Sub Terminate()
        If _Initialized Then
            _Exit = True
            _Worker.Join()
            SCardReleaseContext(_Context)
            _Initialized = False
        End If
    End Sub

    Public Overrides Sub Start()
        _Enabled = True
    End Sub

    Public Overrides Sub [Stop]()
        _Enabled = False
    End Sub

    ''' <summary>
    ''' 状態変化を待ち、カードが新しく置かれたとき (読取り許可中のみ) に読む。
    ''' </summary>
    Private Sub ThreadProc()
        ' The single entry starts in the UNAWARE state, so the first wait returns the current
        ' state at once, and a card already present is read straight away if reading is enabled.
        Dim states(0) As SCARD_READERSTATE
        states(0).szReader = _Reader
        states(0).dwCurrentState = SCARD_STATE_UNAWARE
        states(0).rgbAtr = New Byte(35) {}
        Dim present As Boolean = False

        While Not _Exit
            Dim rc = SCardGetStatusChange(_Context, 500, states, 1)
            If rc = SCARD_E_TIMEOUT Then
                Continue While
            ElseIf rc <> SCARD_S_SUCCESS Then
                Logger.WriteTrace(LOGNAME, "SCardGetStatusChange={0:X8}", rc)
                ' Other errors are logged and retried once a second, and the reader name is not
                ' looked up again.
                Thread.Sleep(1000)
                Continue While
            End If
            Dim nowPresent = (states(0).dwEventState And SCARD_STATE_PRESENT) <> 0
            ' Only a rising edge triggers a read: place a card and it is read; leave it there and
            ' nothing happens; lift it and place it again and it is read again.
            If nowPresent AndAlso Not present AndAlso _Enabled Then
                ReadCard(states(0).rgbAtr.Take(states(0).cbAtr).ToArray())
            End If
            present = nowPresent
            ' The event state, without the CHANGED bit, becomes the current state, so the next
            ' call blocks until the reader's state differs from it.
            states(0).dwCurrentState = states(0).dwEventState And Not SCARD_STATE_CHANGED
        End While
    End Sub

    Private Sub ReadCard(atr As Byte())
        Dim card As IntPtr
        Dim proto As Integer
        Dim rc = SCardConnect(_Context, _Reader, SCARD_SHARE_SHARED, SCARD_PROTOCOL_T0 Or SCARD_PROTOCOL_T1, card, proto)
        If rc <> SCARD_S_SUCCESS Then
            Logger.WriteTrace(LOGNAME, "SCardConnect={0:X8}", rc)
            Return
        End If
        Try
            ' GET DATA (UID / IDm)
            Dim cmd As Byte() = {&HFF, &HCA, 0, 0, 0}
            ' 258 bytes: up to 256 data bytes plus the two status bytes.
            Dim res(257) As Byte
            Dim reslen As Integer = res.Length
            Dim pci As New SCARD_IO_REQUEST With {.dwProtocol = proto, .cbPciLength = 8}
            rc = SCardTransmit(card, pci, cmd, cmd.Length, IntPtr.Zero, res, reslen)
            ' Success needs status bytes 90 00 at the end. Example: 04 A1 B2 C3 90 00 gives reslen
            ' 6 and a CardID of "04A1B2C3".
            If rc <> SCARD_S_SUCCESS OrElse reslen < 2 OrElse res(reslen - 2) <> &H90 OrElse res(reslen - 1) <> 0 Then
                Logger.WriteTrace(LOGNAME, "SCardTransmit={0:X8} len={1}", rc, reslen)
                Return
            End If
            Dim uid = BitConverter.ToString(res, 0, reslen - 2).Replace("-", "")
            ' An ATR shorter than 13 bytes, or one with another value at that index, is reported
            ' as TYPE_TypeA.
            Dim type = If(atr.Length > ATR_STANDARD_INDEX AndAlso atr(ATR_STANDARD_INDEX) = ATR_STANDARD_FELICA,
                          ICReader.TYPE_Felica, ICReader.TYPE_TypeA)
            Logger.WriteTrace(LOGNAME, "Card {0} {1}", type, uid)

            Dim e As New ICReader.CardReadEventArgs
            e.CardID = uid
            e.CardTypes = {type}
            e.CardData = {uid}
            ' Handlers run on the worker thread, and status polling waits until they return.
            RaiseCardRead(e)
        Finally
            ' Runs on every path after a successful connect and leaves the card as it is.
            SCardDisconnect(card, SCARD_LEAVE_CARD)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A second Dispose, or one after Terminate, does nothing because _Initialized is already
        ' False.
        Terminate()
    End Sub
End Class
