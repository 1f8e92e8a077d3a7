''' <summary>
''' Hosts an ActiveX payment-terminal control, AxEVRW1, inside a user control and exposes its
''' methods, properties and events, writing a trace-log line for nearly every call. Each method
''' passes its arguments straight to the control and returns the control's integer result code
''' unchanged. Each property reads or writes the control directly, so the container keeps no copy of
''' device state apart from _Amount. The control's three events are re-raised with this container as
''' sender, and error events are answered with the clear response before they are forwarded. No call
''' order is checked here, and the device is closed automatically when the window handle is
''' destroyed.
''' </summary>
Public Class J_MupsContainer

    ''' <summary>
    ''' Holds the last sales amount passed to AuthorizeSales, rounded to an Integer; the Amount
    ''' property does not read it but queries the control.
    ''' </summary>
    Private _Amount As Integer
    
    ''' <summary>
    ''' Response written back on every error event; under the OPOS error-event convention it tells
    ''' the service to clear the failed operation instead of retrying it.
    ''' </summary>
    Const OPOS_ER_CLEAR = 12            '暫定的な対応

    ''' <summary>
    ''' The three events mirror the control's events one-to-one and are raised synchronously from
    ''' the handlers further down.
    ''' </summary>
    Public Event ErrorEvent(ByVal sender As System.Object, ByVal e As AxJMUPS_EMV_EVRWCOLib._DEVRWEvents_ErrorEventEvent)
    Public Event OutputCompleteEvent(ByVal sender As System.Object, ByVal e As AxJMUPS_EMV_EVRWCOLib._DEVRWEvents_OutputCompleteEventEvent)
    Public Event DataEvent(ByVal sender As System.Object, ByVal e As AxJMUPS_EMV_EVRWCOLib._DEVRWEvents_DataEventEvent)

    Sub New()
        InitializeComponent()
    End Sub


    ''' <summary>
    ''' Closes the device while the control's handle still exists, before the base class tears it
    ''' down; the result code of Close is discarded, so a failed close does not stop handle
    ''' destruction.
    ''' </summary>
    Protected Overrides Sub DestroyHandle()

        Me.Close()
        MyBase.DestroyHandle()

    End Sub

    ''' <summary>
    ''' Like the methods after it, this logs a trace line and returns the control's result code, so
    ''' failures come back as codes rather than exceptions.
    ''' </summary>
    Public Function Open(ByVal deviceName As String) As Integer
        Logger.WriteTrace("J-Mups", "Open")
        Return AxEVRW1.Open(deviceName)
    End Function

    Public Function ClaimDevice(ByVal timeout As Integer) As Integer
        Logger.WriteTrace("J-Mups", "ClaimDevice")
        Return AxEVRW1.ClaimDevice(timeout)
    End Function

    Public Function ReleaseDevice() As Integer
        Logger.WriteTrace("J-Mups", "ReleaseDevice")
        Return AxEVRW1.ReleaseDevice()
    End Function

    Public Function Close() As Integer
        Logger.WriteTrace("J-Mups", "Close")
        Return AxEVRW1.Close()
    End Function

    Public Function StartService(ByVal timeout As Integer) As Integer
        Logger.WriteTrace("J-Mups", "StartService")
        Return AxEVRW1.StartService(timeout)
    End Function

    Public Function AuthorizeSales(ByVal sequenceNumber As Integer, ByVal amount As Decimal, _
                                   ByVal taxOthers As Decimal, ByVal timeout As Integer) As Integer
        ' Convert.ToInt32 rounds half to even, so 1234.5 becomes 1234 and 1235.5 becomes 1236; an
        ' amount outside the Integer range throws OverflowException here, before the control is
        ' ever called.
        _Amount = Convert.ToInt32(amount)
        Logger.WriteTrace("J-Mups", "AuthorizeSales")
        ' The full Decimal amount, not the rounded copy, is what reaches the control.
        Return AxEVRW1.AuthorizeSales(sequenceNumber, amount, taxOthers, timeout)
    End Function

    Public Function AuthorizeVoid(ByVal sequenceNumber As Integer, ByVal amount As Decimal, _
                                  ByVal taxOthers As Decimal, ByVal timeout As Integer) As Integer
        Logger.WriteTrace("J-Mups", "AuthorizeVoid")
        Return AxEVRW1.AuthorizeVoid(sequenceNumber, amount, taxOthers, timeout)
    End Function

    Public Function AuthorizeRefund(ByVal sequenceNumber As Integer, ByVal amount As Decimal, _
                                    ByVal taxOthers As Decimal, ByVal timeout As Integer) As Integer
        Logger.WriteTrace("J-Mups", "AuthorizeRefund")
        Return AxEVRW1.AuthorizeRefund(sequenceNumber, amount, taxOthers, timeout)
    End Function

    Public Function ReadValue(ByVal sequenceNumber As Integer, ByVal timeout As Integer) As Integer
        Logger.WriteTrace("J-Mups", "ReadValue")
        Return AxEVRW1.ReadValue(sequenceNumber, timeout)
    End Function

    Public Function SubtractValue(ByVal sequenceNumber As Integer, ByVal timeout As Integer) As Integer
        Logger.WriteTrace("J-Mups", "SubtractValue")
        Return AxEVRW1.SubtractValue(sequenceNumber, timeout)
    End Function

    Public Function CancelValue(ByVal sequenceNumber As Integer, ByVal timeout As Integer) As Integer
        Logger.WriteTrace("J-Mups", "CancelValue")
        Return AxEVRW1.CancelValue(sequenceNumber, timeout)
    End Function

    Public Function AccessDailyLog(ByVal sequenceNumber As Integer, ByVal type As Integer, ByVal timeout As Integer) As Integer
        Logger.WriteTrace("J-Mups", "AccessDailyLog")
        Return AxEVRW1.AccessDailyLog(sequenceNumber, type, timeout)
    End Function

    Public Function ClearOutput() As Integer
        Logger.WriteTrace("J-Mups", "ClearOutput")
        Return AxEVRW1.ClearOutput()
    End Function

    Public Function ClearInput() As Integer
        Logger.WriteTrace("J-Mups", "ClearInput")
        Return AxEVRW1.ClearInput()
    End Function

    ''' <summary>
    ''' pData is ByRef so a value the control writes back reaches the caller; unlike the other
    ''' methods this one writes no trace line.
    ''' </summary>
    Public Function DirectIO(ByVal command As Integer, ByRef pData As Integer, ByVal pString As String) As Integer
        'L100 戻り値も返すように修正
        Return AxEVRW1.DirectIO(command, pData, pString)
    End Function

    ''' <summary>
    ''' The argument object is the control's own, passed through rather than copied, so a subscriber
    ''' that changes pErrorResponse overrides the clear response before the control reads it back.
    ''' </summary>
    Private Sub AxEVRW1_ErrorEvent(ByVal sender As Object, ByVal e As AxJMUPS_EMV_EVRWCOLib._DEVRWEvents_ErrorEventEvent) Handles AxEVRW1.ErrorEvent
        Logger.WriteTrace("J-Mups", "ErrorEvent resultCode={0} resultCodeExtended={1}", e.resultCode, e.resultCodeExtended)
        ' Set before forwarding so the clear response is in place even when no subscriber handles
        ' ErrorEvent.
        e.pErrorResponse = OPOS_ER_CLEAR
        ' Subscribers see this container as sender, not the inner control.
        RaiseEvent ErrorEvent(Me, e)
    End Sub

    Private Sub AxEVRW1_OutputCompleteEvent(ByVal sender As Object, ByVal e As AxJMUPS_EMV_EVRWCOLib._DEVRWEvents_OutputCompleteEventEvent) Handles AxEVRW1.OutputCompleteEvent
        Logger.WriteTrace("J-Mups", "OutputCompleteEvent")
        RaiseEvent OutputCompleteEvent(Me, e)
    End Sub

    Private Sub AxEVRW1_DataEvent(ByVal sender As Object, ByVal e As AxJMUPS_EMV_EVRWCOLib._DEVRWEvents_DataEventEvent) Handles AxEVRW1.DataEvent
        Logger.WriteTrace("J-Mups", "DataEvent")
        RaiseEvent DataEvent(Me, e)
    End Sub

    ''' <summary>
    ''' Properties query the control on every access, so each value reflects its current state and
    ''' each read also writes a trace line.
    ''' </summary>
    Public ReadOnly Property Claimed() As Boolean
        Get
            Logger.WriteTrace("J-Mups", "Get Claimed = {0}", AxEVRW1.Claimed)
            Return AxEVRW1.Claimed
        End Get
    End Property

    Public Property DeviceEnabled() As Boolean
        Get
            Logger.WriteTrace("J-Mups", "Get DeviceEnabled = {0}", AxEVRW1.DeviceEnabled)
            Return AxEVRW1.DeviceEnabled
        End Get
        Set(ByVal value As Boolean)
            Logger.WriteTrace("J-Mups", "Set DeviceEnabled = {0}", value)
            AxEVRW1.DeviceEnabled = value
        End Set
    End Property

    Public ReadOnly Property ResultCode() As Integer
        Get
            Logger.WriteTrace("J-Mups", "Get ResultCode = {0}", AxEVRW1.ResultCode)
            Return AxEVRW1.ResultCode
        End Get
    End Property

    Public ReadOnly Property ResultCodeExtended() As Integer
        Get
            Logger.WriteTrace("J-Mups", "Get ResultCodeExtended = {0}", AxEVRW1.ResultCodeExtended)
            Return AxEVRW1.ResultCodeExtended
        End Get
    End Property

    Public ReadOnly Property SequenceNumber() As Integer
        Get
            Logger.WriteTrace("J-Mups", "Get SequenceNumber = {0}", AxEVRW1.SequenceNumber)
            Return AxEVRW1.SequenceNumber
        End Get
    End Property

    Public ReadOnly Property AccountNumber() As String
        Get
            ' Only the access is traced; the account value itself is kept out of the log.
            Logger.WriteTrace("J-Mups", "Get AccountNumber")
            Return AxEVRW1.AccountNumber
        End Get
    End Property

    Public ReadOnly Property SettledAmount() As Decimal
        Get
            Logger.WriteTrace("J-Mups", "Get SettledAmount = {0}", AxEVRW1.SettledAmount)
            Return AxEVRW1.SettledAmount
        End Get
    End Property

    Public ReadOnly Property ApprovalCode() As String
        Get
            Logger.WriteTrace("J-Mups", "Get ApprovalCode = {0}", AxEVRW1.ApprovalCode)
            Return AxEVRW1.ApprovalCode
        End Get
    End Property

    Public ReadOnly Property CardCompanyID() As String
        Get
            Logger.WriteTrace("J-Mups", "Get CardCompanyID = {0}", AxEVRW1.CardCompanyID)
            Return AxEVRW1.CardCompanyID
        End Get
    End Property

    Public ReadOnly Property CenterResultCode() As String
        Get
            Logger.WriteTrace("J-Mups", "Get CenterResultCode = {0}", AxEVRW1.CenterResultCode)
            Return AxEVRW1.CenterResultCode
        End Get
    End Property

    Public ReadOnly Property PaymentCondition() As Integer
        Get
            Logger.WriteTrace("J-Mups", "Get PaymentCondition = {0}", AxEVRW1.PaymentCondition)
            Return AxEVRW1.PaymentCondition
        End Get
    End Property

    Public ReadOnly Property SlipNumber() As String
        Get
            Logger.WriteTrace("J-Mups", "Get SlipNumber = {0}", AxEVRW1.SlipNumber)
            Return AxEVRW1.SlipNumber
        End Get
    End Property

    Public ReadOnly Property TransactionType() As Integer
        Get
            Logger.WriteTrace("J-Mups", "Get TransactionType = {0}", AxEVRW1.TransactionType)
            Return AxEVRW1.TransactionType
        End Get
    End Property

    ''' <summary>
    ''' Under OPOS semantics, when true the authorize and value methods return at once and their
    ''' outcome arrives later through OutputCompleteEvent or ErrorEvent.
    ''' </summary>
    Public Property AsyncMode() As Boolean
        Get
            Logger.WriteTrace("J-Mups", "Get AsyncMode = {0}", AxEVRW1.AsyncMode)
            Return AxEVRW1.AsyncMode
        End Get
        Set(ByVal value As Boolean)
            Logger.WriteTrace("J-Mups", "Set AsyncMode = {0}", value)
            AxEVRW1.AsyncMode = value
        End Set
    End Property

    Public Property TrainingMode() As Boolean
        Get
            Logger.WriteTrace("J-Mups", "Get TrainingMode = {0}", AxEVRW1.TrainingMode)
            Return AxEVRW1.TrainingMode
        End Get
        Set(ByVal value As Boolean)
            Logger.WriteTrace("J-Mups", "Set TrainingMode = {0}", value)
            AxEVRW1.TrainingMode = value
        End Set
    End Property

    Public Property CurrentService() As String
        Get
            Logger.WriteTrace("J-Mups", "Get CurrentService = {0}", AxEVRW1.CurrentService)
            Return AxEVRW1.CurrentService
        End Get
        Set(ByVal value As String)
            Logger.WriteTrace("J-Mups", "Set CurrentService = {0}", value)
            AxEVRW1.CurrentService = value
        End Set
    End Property

    ''' <summary>
    ''' Escaping applies to reads only: a control value a\b is returned as a\\b, while the setter
    ''' passes its value unchanged, so writing back a value taken from the getter gives the control
    ''' the doubled form; a Nothing from the control makes Replace throw.
    ''' </summary>
    Public Property AdditionalSecurityInformation() As String
        Get
            Logger.WriteTrace("J-Mups", "Get AdditionalSecurityInformation")
            ' 詳細仕様上ではシングルコーテーションで処理するとなっているが
            ' EveryMoneyオブジェクトがバックスラッシュを文字列の終端記号と誤解する為
            ' PHPのquote処理"\→\\"を行う必要がある
            ' (場合によってはバックスラッシュのエスケープ処理が行われていない場合もあり）
            Return AxEVRW1.AdditionalSecurityInformation.Replace("\", "\\")
        End Get
        Set(ByVal value As String)
            Logger.WriteTrace("J-Mups", "Set AdditionalSecurityInformation")
            AxEVRW1.AdditionalSecurityInformation = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the control's Amount, not the _Amount copy kept by AuthorizeSales.
    ''' </summary>
    Public Property Amount() As Decimal
        Get
            Logger.WriteTrace("J-Mups", "Get Amount = {0}", AxEVRW1.Amount)
            Return AxEVRW1.Amount
        End Get
        Set(ByVal value As Decimal)
            Logger.WriteTrace("J-Mups", "Set Amount = {0}", value)
            AxEVRW1.Amount = value
        End Set
    End Property

    ''' <summary>
    ''' Governs whether the control delivers DataEvent, which the handler above forwards to
    ''' subscribers.
    ''' </summary>
    Public Property DataEventEnabled() As Boolean
        Get
            Logger.WriteTrace("J-Mups", "Get DataEventEnabled = {0}", AxEVRW1.DataEventEnabled)
            Return AxEVRW1.DataEventEnabled
        End Get
        Set(ByVal value As Boolean)
            Logger.WriteTrace("J-Mups", "Set DataEventEnabled = {0}", value)
            AxEVRW1.DataEventEnabled = value
        End Set
    End Property

End Class
