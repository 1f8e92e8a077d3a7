''' <summary>
''' Drives a card payment terminal through an OPOS-style ActiveX control (_CAT), covering card
''' sales, e-money payments, balance reads, receipt reprints and daily sales reports. Each public
''' request sets AuthorizeMode, writes CurrentService and a JSON AdditionalSecurityInformation
''' string to the control, then starts an asynchronous call. The result returns later through
''' OutputCompleteEvent, DataEvent or ErrorEvent, which branch on that same AuthorizeMode and raise
''' the base class events. Receipt fields from a result are kept in _PrintData, and sometimes
''' _SaleHistories, and most read-only properties pull their values from there through
''' GetPrintValue. GetControl must create the control before InitMachine runs, and one request
''' should finish before the next overwrites the shared mode and print data.
''' </summary>
Public Class J_MupsDevice
    Inherits SELNOTIA.CatDevice

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below bind the control's OutputCompleteEvent,
    ''' DataEvent and ErrorEvent to this instance. Assigning a new container rebinds them.
    ''' </summary>
    Private WithEvents _CAT As J_MupsContainer
    ''' <summary>
    ''' Passed as the timeout to StartService and AccessDailyLog, so those calls wait without limit.
    ''' </summary>
    Private Const OPOS_FOREVER As Integer = -1
    ''' <summary>
    ''' DirectIO command number sent by RePrint.
    ''' </summary>
    Private Const G_DIOM_REPRINT_TRADE As Integer = 101
    ''' <summary>
    ''' Standard OPOS result codes. A call result or ErrorEvent code other than OPOS_SUCCESS is
    ''' handled as a failure, and OPOS_E_EXTENDED means the actual reason is in the extended code.
    ''' </summary>
    Private Const OPOS_SUCCESS As Integer = 0
    Private Const OPOS_E_NOSERVICE As Integer = 104
    Private Const OPOS_E_ILLEGAL As Integer = 106
    Private Const OPOS_E_FAILURE As Integer = 111
    Private Const OPOS_E_TIMEOUT As Integer = 112
    Private Const OPOS_E_BUSY As Integer = 113
    Private Const OPOS_E_EXTENDED As Integer = 114

    ''' <summary>
    ''' Extended codes checked in ErrorEvent when resultCode is OPOS_E_EXTENDED. Both cancel codes
    ''' give a plain cancel, the timeout codes CancelType.TimeOut, the server error
    ''' CancelType.ServerError, and the communication error a fatal error. E_EX_TIMEOUT is also the
    ''' cut-off in OposErrorMessage between plain and digit-pair decoding.
    ''' </summary>
    Private Const E_EX_COMMUNICATION_ERROR As Integer = 9
    Private Const E_EX_SERVER_ERROR As Integer = 10
    Private Const E_EX_PIN_TIMEOUT As Integer = 267
    Private Const E_EX_CANCEL_FROMSCO As Integer = 10000
    Private Const E_EX_CANCEL_FROMCAT As Integer = 10001
    Private Const E_EX_TIMEOUT As Integer = 140000

    ''' <summary>
    ''' Per-service extended codes that ErrorEvent, in sales modes, turns into a cancel with
    ''' Indicate set to False instead of an error.
    ''' </summary>
    Private Const Suica_Fusoku As Integer = 4301
    Private Const Edy_Fusoku As Integer = 67485355
    Private Const Edy_Fusoku2 As Integer = 67485450
    Private Const iD_Fusoku As Integer = 65485148
    Private Const WAON_Fusoku As Integer = 68485350
    Private Const nanaco_Fusoku As Integer = 69485054
    Private Const nanaco_Fusoku2 As Integer = 69485453

    ''' <summary>
    ''' Per-service timeout codes. In sales modes they share the silent cancel with the codes above,
    ''' and in ReadValue mode they give a ReadValue cancel with Indicate False.
    ''' </summary>
    Private Const QUICPay_Timeout As Integer = 66485153
    Private Const iD_Timeout As Integer = 65485157
    Private Const Suica_Timeout As Integer = 4034
    Private Const Edy_Timeout As Integer = 67485148
    Private Const WAON_Timeout As Integer = 68485556
    Private Const nanaco_Timeout As Integer = 69485055

    ''' <summary>
    ''' Per-service lists used by CheckEmoneyInvalidCard, each only when the current payment method
    ''' matches its service. A hit makes ErrorEvent raise a ShowError cancel and skip reading print
    ''' data.
    ''' </summary>
    Private ReadOnly QUICPay_Invalids As Integer() = {66485050, 66485051, 66485052, 66485053, 66485054, 66485056, 66485057, 66485148,
                                                      66485149, 66485150, 66485151, 66485152, 66485251, 66485252, 66485257, 66485349,
                                                      66485356, 66485357, 66485449, 66485450}

    Private ReadOnly iD_Invalids As Integer() = {65485053, 65485054, 65485055, 65485056, 65485057, 65485149, 65485150, 65485151,
                                                 65485154, 65485155, 65485255, 65485257, 65485355, 65485357, 65485448, 65485455,
                                                 65485456, 65485551}

    Private ReadOnly Suica_Invalids As Integer() = {4009, 4012, 4014, 4028, 4035}

    Private ReadOnly Edy_Invalids As Integer() = {67484857, 67484948, 67484951, 67484952, 67485051, 67485054,
                                                  67485055, 67485156, 67485250, 67485350, 67514849, 67514850}

    Private ReadOnly WAON_Invalids As Integer() = {68485049, 68485050, 68485051, 68485052, 68485053, 68485054, 68485055, 68485056,
                                                   68485057, 68485058, 68485059, 68485150, 68485151, 68485152, 68485153, 68485154,
                                                   68485155, 68485156, 68485250, 68485254, 68485349, 68485548, 68485551, 68485552,
                                                   68485554, 68485754, 68494849, 68494857, 68495052, 68495148}

    Private ReadOnly nanaco_Invalids As Integer() = {69484853, 69484950, 69484951, 69484952, 69484954, 69484955, 69484956,
                                                     69485049, 69485050, 69485053, 69485155, 69485256, 69485450, 69485251}

    ''' <summary>
    ''' Checked by CheckEmoneyInvalidCard before any per-service list, so a code here counts as an
    ''' invalid card for every payment method. It mixes OPOS result constants with extended codes,
    ''' but it is only ever compared with extended codes.
    ''' </summary>
    Private ReadOnly JMups_Invalids As Integer() = {23, 24, 110, OPOS_E_FAILURE, 141, 142, 201, 209, 237,
                                                    238, 240, 241, 257, 266, 274, 279, 280, 281, 282, 286, 287, 288, 289, 290, 292, 293,
                                                    294, 297, 298, 303, 307, 505273, 506557, 407, 410, 510, 602, 603, 604, 701, 702, 703,
                                                    704, 705, 706, 707, 708, 709, 710, 711, 712, 713, 9999, 200002, 1111, 1112, 1114,
                                                    1115, 1116, 2016, 2017, 2022, 2023, 2025, 2028, 2029, 2030, 2031, 2033, 2039, 2040,
                                                    2041, 2042, 2043, 2044, 2045, 2046, 2047, 2048, 2049, 2050, 2051, 2052, 2053, 2054,
                                                    2055, 2056, 2057, 2058, 2059, 2060, 2061, 2062, 2063, 2064, 2065, 2066, 2067, 2068,
                                                    2069, 2070, 2071, 2072, 2073, 2074, 2075, 2076, 2077, 2078, 2079, 2080, 2081, 2082,
                                                    2083, 2084, 2085, 2086, 2087, 2098, 2100, 2101, 2103, 2107, 2117, 2118, 2119, 2127, 2128,
                                                    2131, 2132, 2145, 2146, 2147, 2152, 3003, 3024, 3025, 3026, 3092, 3093, 3094, 3126, 3127,
                                                    72484950, 72484952, 72484953, 72484954, 72484955, 72484956, 72484957, 72485048,
                                                    72485049, 72485050, 72485051, 72485054, 72485055, 72485056, 7004, 7005, 7019, 7023,
                                                    7024, 7025, 8049, 8050, 71485049, 71485556, 71485557, 71485751, 71485753, 71485751,
                                                    110000, OPOS_E_NOSERVICE, 107, OPOS_E_TIMEOUT, OPOS_E_BUSY, OPOS_E_EXTENDED, 115, 120, 121,
                                                    122, 123, 134, 138, 139, 154, 155, 156, 157, 159, 226, 227, 228,
                                                    229, 230, 231, 232, 233, 234, 235, 258, 259, 260, 262, 271, 272, 273, 276,
                                                    504868, 504869, 504870, 506556, 339, 340, 343, 344, 345, 346, 347,
                                                    348, 349, 350, 351, 352, 353, 354, 356, 357, 358, 359, 360, 361, 370, 371, 372, 373,
                                                    375, 376, 402, 403, 404, 411, 412, 2002, 2003, 2004, 2005, 2007, 2008, 2009, 2012,
                                                    2014, 2024, 2034, 2035, 2036, 2037, 2038, 2111, 2112, 2113, 2114, 2115, 2116, 2121,
                                                    2122, 2123, 2124, 2129, 2130, 2133, 2134, 2135, 2136, 2137, 2138, 2139, 2140, 2142,
                                                    2143, 2144, 2153, 2154, 2185, 2186, 3002, 3004, 3005, 3006, 3007, 3008, 3009,
                                                    3010, 3011, 3012, 3013, 3014, 3015, 3016, 3017, 3018, 3019, 3032, 3124}

    ''' <summary>
    ''' Read only by GetContactHelpDesc, which tests membership. Duplicate entries do not change the
    ''' result.
    ''' </summary>
    Private ReadOnly ContactHelpDesk As Integer() = {2, 4, 202, 217, 218, 223, 225, 242, 243, 244, 245, 254, 255, 285, 296, 300, 302,
                                                     304, 305, 504866, 504867, 504872, 505277, 504885, 506567, 605, 606, 607, 608, 609,
                                                     610, 611, 616, 803, 3030, 200001, 200003, 1415, 1416, 1417, 2018, 2019, 2020, 2021,
                                                     2034, 2036, 2037, 2088, 2090, 2091, 2097, 2099, 2100, 2102, 2104, 2105, 2106, 2125,
                                                     3027, 3028, 3029, 3030, 3031, 7030, 7042, 7046, 7047, 71484849, 71484850, 71484851,
                                                     71484852, 71484853, 71484855, 71484857, 71484950, 71484951, 71484952, 71484954, 71484955,
                                                     71485050, 71485051, 71485052, 71485053, 71485054, 71485055, 71485056, 71485057, 71485148,
                                                     71485149, 71485150, 71485151, 71485152, 71485649, 71485654, 71514854, 71485755, 71485756,
                                                     4035, Suica_IncompleteP, Suica_IncompleteS, 4012, 4013, 4014, 4016, 4017, 4018, 4019,
                                                     4020, 4021, 4022, 4023, 4024, 4025, 4027, 4028, 4029, 4030, 4031, 65485156, 65485248, 65485249, 65485250,
                                                     65485251, 65485252, 65485253, 65485254, 65485256, 65485348, 65485349, 65485351, 65485352,
                                                     65485354, 65485355, 65485356, 65485452, 65485453, 65485557, 66485154, 66485155, 66485156,
                                                     66485157, 66485248, 66485249, 66485250, 66485252, 66485253, 66485254, 66485255, 66485256,
                                                     66485257, 66485348, 66485352, 66485353, 66485457, 67484954, 67484955, 67484957,
                                                     67485056, 67485057, 67485149, 67485150, 67485152, 67485153, 67485154, 67485155,
                                                     67485157, 67485248, 67485249, 67485250, 67485251, 67485254, 67485255, 67485256, 68485455,
                                                     68485654, 68485655, 68485656, 68485657, 68485748, 68485749, 68485750, 68485751, 68485753,
                                                     68485757, 68494850, 68494851, 68494853, 68494854, 68494855, 68494856, 68494857, 68494948,
                                                     68495055, 69484957, 69485051, 69485056, 69485057, 69485149, 69485150, 69485151, 69485152,
                                                     69485153, 69485154, 69485156, 69485157, 69485249, 69485250, 69485251, 69485252,
                                                     69485253, 69485254, 69485354, 69485355, 69485356, 69485357, 69485451, 99999, 100000,
                                                     101000, 102000, 129000, 130000, E_EX_TIMEOUT}

    ''' <summary>
    ''' Outside RePrint mode, IsProcessingIncomplete is true when resultCode is OPOS_E_EXTENDED and
    ''' the extended code is one of these.
    ''' </summary>
    Private Const iD_IncompleteP As Integer = 65485553
    Private Const Suica_IncompleteP As Integer = 4010
    Private Const Edy_IncompleteP As Integer = 67485351
    Private Const WAON_IncompleteP As Integer = 68495048
    Private Const nanaco_IncompleteP As Integer = 69485255
    ''' <summary>
    ''' In RePrint mode no extended code is available. IsProcessingIncomplete instead compares the
    ''' receipt's errorCode string with these values.
    ''' </summary>
    Private FelicaProcessingIncompleteP As String() = {"T_EC102", "T_EC103", "T_EC104", "T_EC106", "T_E4010", "T_EA075", "T_EC100", "T_ED120", "T_ED018", "T_EE034", "T_EE041"}

    ''' <summary>
    ''' Extended codes tested by IsSettlementIncomplete outside RePrint mode.
    ''' </summary>
    Private Const Suica_IncompleteS As Integer = 4011
    Private Const Edy_IncompleteS As Integer = 67485357
    Private Const iD_IncompleteS As Integer = 65485556
    Private Const QUICPay_IncompleteS As Integer = 66485456
    Private Const WAON_IncompleteS As Integer = 68485048
    Private Const Nanaco_IncompleteS As Integer = 69485452
    ''' <summary>
    ''' String codes matched against the receipt errorCode by IsSettlementIncomplete in RePrint
    ''' mode.
    ''' </summary>
    Private FelicaProcessingIncompleteS As String() = {"T_ED036", "T_ED036"}

    ''' <summary>
    ''' Stored in AuthorizeMode so the asynchronous handlers know which request a completion or
    ''' error belongs to.
    ''' </summary>
    Private Enum Mode
        StartService = 0
        Sales = 1
        [Void] = 2
        Refund = 3
        AccessDailyLog = 4

        ReadValue = 5
        RePrint = 6
    End Enum
    ''' <summary>
    ''' Number of one-second timer ticks after EjectCard before CardRemoved is raised.
    ''' </summary>
    Private Const TIMEOUT_THRESHOLD As Integer = 5
    ''' <summary>
    ''' Source name passed to every Logger.WriteTrace call in this class.
    ''' </summary>
    Private Const LOGNAME As String = "J-Mups"

    ''' <summary>
    ''' Maps each supported service to the name written to _CAT.CurrentService. InitLibrary drops
    ''' configured methods whose service has no entry. The event handlers also search this table by
    ''' value to turn the terminal's reported service name back into a service when the method is
    ''' MultiIF.
    ''' </summary>
    Private ReadOnly _ServicesTable As New Dictionary(Of PaymentService, String) From {
        {PaymentService.CreditCard, "Credit"},
        {PaymentService.DebitCard, "J-Debit"},
        {PaymentService.UnionPay, "UnionPay"},
        {PaymentService.Suica, "Suica"},
        {PaymentService.ID, "iD"},
        {PaymentService.QuicPay, "QUICPay"},
        {PaymentService.Edy, "Edy"},
        {PaymentService.Waon, "WAON"},
        {PaymentService.Nanaco, "nanaco"},
        {PaymentService.Emvcl, "EMVCL"},
        {PaymentService.MultiIF, "MultiIF"}}

    ''' <summary>
    ''' -1 means not open or not claimed. InitMachine and TerminateLibrary move these between -1 and
    ''' OPOS_SUCCESS, and each decides which device steps to run from them.
    ''' </summary>
    Private OpenResult As Integer = -1
    Private ClaimDeviceResult As Integer = -1

    ''' <summary>
    ''' Filled by InitLibrary and returned by GetSupportedPaymentMethods. ReadDailyLog also walks it
    ''' to build one report entry per method.
    ''' </summary>
    Private _Types As PaymentMethod() = New PaymentMethod() {}
    ''' <summary>
    ''' Holds a Mode value set at the start of every request. The event handlers and several
    ''' properties read it to decide where a value comes from.
    ''' </summary>
    Private AuthorizeMode As Integer
    ''' <summary>
    ''' SlipNumber, TransactionDateTime and TerminalID go into the refund JSON built by SendSales.
    ''' </summary>
    Private SlipNumber As Integer = 0
    Private TransactionDateTime As DateTime
    Private TerminalID As String = ""
    ''' <summary>
    ''' When False, SendSales adds the tax into the amount and sends zero tax.
    ''' </summary>
    Private _TaxRequired As Boolean
    ''' <summary>
    ''' Set while parsing credit completion data and reset to False at the start of each sale.
    ''' </summary>
    Private _SignRequired As Boolean

    ''' <summary>
    ''' Ticks once per second for the life of the object. It only acts while _TimeoutCount is not
    ''' negative.
    ''' </summary>
    Private _Timer As Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' -1 means the removal countdown is off. StartTimeout sets it to 0 and each tick counts up.
    ''' </summary>
    Private _TimeoutCount As Integer = -1

    ''' <summary>
    ''' Receipt fields of the latest result, read through GetPrintValue by nearly every property.
    ''' Each request resets it to Nothing, so properties return empty strings until an event fills
    ''' it again.
    ''' </summary>
    Private _PrintData As Dictionary(Of String, Object)
    ''' <summary>
    ''' A single sale history record for Edy, set only on error paths and read through
    ''' GetSaleHistoriesValue by MemberCode.
    ''' </summary>
    Private _SaleHistories As Dictionary(Of String, Object)
    ''' <summary>
    ''' Copied from the last ErrorEvent and cleared when a request starts. The resultCode properties
    ''' and both incomplete checks read them.
    ''' </summary>
    Private _resultCode As Integer
    Private _resultCodeExtended As Integer

    Public Overrides ReadOnly Property CapRePrint As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Derived afresh from CurrentPaymentMethod on each read, so it follows the handlers when they
    ''' resolve a MultiIF payment to the service actually used.
    ''' </summary>
    Private ReadOnly Property Service As PaymentService
        Get
            Return PaymentMethodUtil.GetService(CurrentPaymentMethod)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for a service missing from _ServicesTable, and that value is then written to
    ''' _CAT.CurrentService.
    ''' </summary>
    Private ReadOnly Property ServiceName As String
        Get
            Dim service = PaymentMethodUtil.GetService(CurrentPaymentMethod)
            If _ServicesTable.ContainsKey(service) Then
                Return _ServicesTable(service)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Creates and starts the removal timer with a one-second interval. DispatcherTimer raises Tick
    ''' on the dispatcher of the thread that constructs this object.
    ''' </summary>
    Public Sub New()
        _Timer = New Windows.Threading.DispatcherTimer
        _Timer.Interval = New TimeSpan(0, 0, 1)
        _Timer.Start()
        AddHandler _Timer.Tick, AddressOf TimerTick
    End Sub

    ''' <summary>
    ''' Creates the container on the first call and returns the same instance afterwards. It serves
    ''' as both the hosted control and the device object used by every other member.
    ''' </summary>
    Public Overrides Function GetControl() As Control
        If _CAT Is Nothing Then
            _CAT = New J_MupsContainer
        End If
        Return _CAT
    End Function

    ''' <summary>
    ''' Builds the supported method list from the comma-separated CATParams setting, parsed
    ''' case-insensitively. Entries that fail to parse, or whose service is not in _ServicesTable,
    ''' are logged and skipped. If nothing remains, CreditCard is used alone; for example,
    ''' "creditcard,foo" yields just CreditCard and logs foo as invalid.
    ''' </summary>
    Public Overrides Sub InitLibrary()
        Dim list As New List(Of PaymentMethod)

        Dim methods = My.Settings.CATParams.Split(",")
        For Each m In methods
            Try
                Dim t As PaymentMethod = [Enum].Parse(GetType(PaymentMethod), m, True)
                If _ServicesTable.ContainsKey(PaymentMethodUtil.GetService(t)) Then
                    list.Add(t)
                Else
                    Logger.WriteTrace(LOGNAME, "Unsupported payment method: {0}", m)
                End If
            Catch ex As ArgumentException
                Logger.WriteTrace(LOGNAME, "Invalid type name: {0}", m)
            End Try
        Next
        If (list.Count = 0) Then
            list.Add(PaymentMethod.CreditCard)
        End If

        _Types = list.ToArray
    End Sub

    ''' <summary>
    ''' Reopens the device from a clean state. TerminateLibrary first releases and closes any
    ''' earlier session, and Open runs only if the device is not already open. The device is then
    ''' claimed with a 1000 ms wait, enabled and switched to asynchronous mode, and StartService
    ''' starts with no time limit. Its outcome arrives later in OutputCompleteEvent (raising
    ''' Initialized) or ErrorEvent, and any exception here becomes a fatal INIT error.
    ''' </summary>
    Public Overrides Sub InitMachine()
        Try
            TerminateLibrary()
            If OpenResult <> OPOS_SUCCESS Then
                OpenResult = _CAT.Open("EMV")
                If OpenResult <> OPOS_SUCCESS Then
                    Throw New System.Exception("Open Ret:" & OpenResult.ToString())
                End If
            End If
            If OpenResult = OPOS_SUCCESS Then
                ' ClaimDevice has no extended code to report, so OposErrorMessage is given
                ' OPOS_SUCCESS in its place.
                ClaimDeviceResult = _CAT.ClaimDevice(1000)
                If ClaimDeviceResult <> OPOS_SUCCESS Then
                    Throw New System.Exception("ClaimDevice Res:" & OposErrorMessage(ClaimDeviceResult, OPOS_SUCCESS))
                End If
                _CAT.DeviceEnabled = True
                _CAT.AsyncMode = True
                ' Set before StartService so the completion or error event it fires is routed to
                ' the StartService branches.
                AuthorizeMode = Mode.StartService
                Dim resCode = _CAT.StartService(OPOS_FOREVER)
                If resCode <> OPOS_SUCCESS Then
                    Throw New System.Exception("StartService Res:" & OposErrorMessage(resCode, _CAT.ResultCodeExtended))
                End If
            End If
        Catch ex As System.Exception
            Logger.WriteTrace(LOGNAME, ex.Message)
            RaiseError(Me, New ErrorEventArgs With {
                       .Code = ErrorCodeManager.GetCreditTerminalCode("INIT"),
                       .IsFatal = True})
        End Try
    End Sub

    ''' <summary>
    ''' Undoes InitMachine in reverse order. ErrorCode starts as OpenResult, so Close is attempted
    ''' only when the device was opened, and, if it was claimed, only after ReleaseDevice succeeds.
    ''' Each state field returns to -1 only when its own step succeeds. A failed release therefore
    ''' leaves the device marked claimed and open, and the next InitMachine skips Open and claims
    ''' again.
    ''' </summary>
    Public Overrides Sub TerminateLibrary()
        Dim ErrorCode As Long = OpenResult
        If ClaimDeviceResult = OPOS_SUCCESS Then
            _CAT.DeviceEnabled = False
            ErrorCode = _CAT.ReleaseDevice
            If ErrorCode = OPOS_SUCCESS Then
                ClaimDeviceResult = -1
            End If
        End If
        If ErrorCode = OPOS_SUCCESS Then
            ErrorCode = _CAT.Close
            If ErrorCode = OPOS_SUCCESS Then
                OpenResult = -1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles successful asynchronous completion, with the default culture active for the whole
    ''' handler. StartService raises Initialized, and AccessDailyLog parses the log file the
    ''' terminal has just written. The transaction modes extract receipt data and raise either
    ''' SalesCompleted or a center error.
    ''' </summary>
    Private Sub _CAT_OutputCompleteEvent(sender As Object, e As AxJMUPS_EMV_EVRWCOLib._DEVRWEvents_OutputCompleteEventEvent) Handles _CAT.OutputCompleteEvent
        Using WindowController.EnsureDefaultCulture
            Dim json As New System.Web.Script.Serialization.JavaScriptSerializer
            Dim param As Dictionary(Of String, Object)

            Select Case AuthorizeMode
                Case Mode.StartService
                    RaiseInitialized(Me, EventArgs.Empty)
                    Exit Sub

                Case Mode.AccessDailyLog
                    ' The path must match the one ReportSales sent to the terminal, so both build
                    ' it from DailyLogDate.
                    RaiseReportCompleted(Me, New SELNOTIA.CatDevice.ReportEventArgs() With {
                                         .ReportData = ReadDailyLog(Util.AppPath & "CatDailyLog\DailyLog_" & DailyLogDate & ".json")})
                    Exit Sub

                Case Mode.Sales, Mode.Void, Mode.Refund, Mode.RePrint
                    ' For MultiIF the terminal chooses the service. Its CurrentService name is
                    ' looked up by value in _ServicesTable, and the matching enum name is parsed
                    ' as a PaymentMethod; "Credit" gives PaymentService.CreditCard, then the name
                    ' "CreditCard", then PaymentMethod.CreditCard. The parse works only because
                    ' the two enums share member names.
                    If CurrentPaymentMethod = PaymentMethod.MultiIF Then
                        Dim s As PaymentService = _ServicesTable.FirstOrDefault(Function(k) k.Value = _CAT.CurrentService).Key
                        Dim paymentStr As String = [Enum].GetName(GetType(PaymentService), s)
                        CurrentPaymentMethod = [Enum].Parse(GetType(PaymentMethod), paymentStr, True)
                    End If

                    Select Case Service
                        Case PaymentService.CreditCard, PaymentService.DebitCard, PaymentService.UnionPay, PaymentService.Emvcl
                            Try
                                ' The JSON holds parallel arrays under printInfo.device.value:
                                ' type(i) names a record kind and values(i) holds that record's
                                ' fields.
                                param = json.DeserializeObject(_CAT.AdditionalSecurityInformation)
                                Dim printInfo As Dictionary(Of String, Object) = param("printInfo")("device")("value")
                                Dim values As System.Array = CType(printInfo("values"), System.Array)
                                Dim types As System.Array = CType(printInfo("type"), System.Array)
                                ' A blank or three-space center result code means the host
                                ' accepted the transaction. Otherwise only the error slip record
                                ' kinds are searched.
                                If _CAT.CenterResultCode = "" OrElse _CAT.CenterResultCode = "   " Then
                                    ' Positions run from 1 and read index pos - 1. When several
                                    ' listed record kinds are present, the last one in the array
                                    ' wins, for both _SignRequired and _PrintData.
                                    For pos As Integer = 1 To types.Length
                                        If {"R005", "R025", "R086", "R110", "R405", "R425", "RA04", "RA14"}.Contains(types.GetValue(pos - 1).ToString) Then
                                            _SignRequired = CType(values.GetValue(pos - 1), Dictionary(Of String, Object)).ContainsKey("SIGN")
                                        End If
                                    Next
                                    For pos As Integer = 1 To types.Length
                                        If {"R001", "R002", "R021", "R022", "R083", "R107", "R401", "R402", "R421", "R422", "RA04", "RA14"}.Contains(types.GetValue(pos - 1).ToString) Then
                                            _PrintData = CType(values.GetValue(pos - 1), Dictionary(Of String, Object))
                                        End If
                                    Next
                                    ' UnionPay always requires a signature, whatever the records
                                    ' contain.
                                    If (Service = PaymentService.UnionPay) Then
                                        _SignRequired = True
                                    End If
                                Else
                                    For pos As Integer = 1 To types.Length
                                        If {"R263", "R288", "R265", "R289", "R267", "R290", "RA48", "RA49"}.Contains(types.GetValue(pos - 1).ToString) Then
                                            _PrintData = CType(values.GetValue(pos - 1), Dictionary(Of String, Object))
                                        End If
                                    Next
                                End If
                            Catch ex As System.Exception
                                ' A parse failure is only logged. The handler still raises its
                                ' result below, and _PrintData may still be Nothing.
                                Logger.WriteTrace(LOGNAME, "Error :{0}", ex.Message)
                            End Try
                        Case Else
                            Try
                                param = json.DeserializeObject(_CAT.AdditionalSecurityInformation)
                                ' Non-card services use printInfo itself as the flat field
                                ' dictionary.
                                _PrintData = param("printInfo")
                            Catch ex As System.Exception
                                Logger.WriteTrace(LOGNAME, "Error :{0}", ex.Message)
                            End Try
                    End Select
                    ' The same blank-center-code test decides the outcome for every service,
                    ' e-money included.
                    If _CAT.CenterResultCode = "" OrElse _CAT.CenterResultCode = "   " Then
                        RaiseSalesCompleted(Me, New SalesResultEventArgs With {.CancelRequested = False})
                    Else
                        ' The center code and its text from CenterErrorMessage go only to the log.
                        ' Listeners receive the fixed CreditCenterError code.
                        Logger.WriteTrace(LOGNAME, "センター側のエラーが発生しました....," & CenterErrorMessage(_CAT.CenterResultCode))
                        RaiseError(Me, New ErrorEventArgs With {.Code = "CreditCenterError"})
                    End If

                Case Else

            End Select
        End Using
    End Sub
    ''' <summary>
    ''' Used only in ReadValue mode, where a balance read delivers its result as a data event rather
    ''' than an output completion. printInfo becomes _PrintData, and SalesCompleted is raised even
    ''' if parsing failed.
    ''' </summary>
    Private Sub _CAT_DataEvent(sender As Object, e As AxJMUPS_EMV_EVRWCOLib._DEVRWEvents_DataEventEvent) Handles _CAT.DataEvent
        Dim json As New System.Web.Script.Serialization.JavaScriptSerializer
        Dim param As Dictionary(Of String, Object)
        Select Case AuthorizeMode
            Case Mode.ReadValue
                Try
                    param = json.DeserializeObject(_CAT.AdditionalSecurityInformation)
                    _PrintData = param("printInfo")
                Catch ex As System.Exception
                    Logger.WriteTrace(LOGNAME, "Error :{0}", ex.Message)
                End Try

                RaiseSalesCompleted(Me, New SalesResultEventArgs With {.CancelRequested = False})

            Case Else
        End Select

    End Sub

    ''' <summary>
    ''' Handles asynchronous failures for every mode. The codes are stored first, so listeners see
    ''' them through resultCode, resultCodeExtended and the incomplete checks. Only OPOS_E_EXTENDED
    ''' errors are examined in detail. The StartService and RePrint branches never mark an error
    ''' fatal, while the other modes treat most non-extended results as fatal.
    ''' </summary>
    Private Sub _CAT_ErrorEvent(sender As Object, e As AxJMUPS_EMV_EVRWCOLib._DEVRWEvents_ErrorEventEvent) Handles _CAT.ErrorEvent
        Dim json As New System.Web.Script.Serialization.JavaScriptSerializer

        _resultCode = e.resultCode
        _resultCodeExtended = e.resultCodeExtended
        Select Case AuthorizeMode
            Case Mode.StartService
                Logger.WriteTrace(LOGNAME, "StartService Res:" & OposErrorMessage(e.resultCode, e.resultCodeExtended))
                RaiseError(Me, New ErrorEventArgs With {.Code = ErrorCodeManager.GetCreditTerminalCode(e.resultCode.ToString)})

            Case Mode.AccessDailyLog
                Logger.WriteTrace(LOGNAME, "AccessDailyLog Res:" & OposErrorMessage(e.resultCode, e.resultCodeExtended))
                ' A cancel from either side becomes CancelCompleted. Other extended codes and
                ' OPOS_E_FAILURE are non-fatal errors, and any other result code is fatal.
                If e.resultCode = OPOS_E_EXTENDED Then
                    Select Case e.resultCodeExtended
                        Case E_EX_CANCEL_FROMSCO, E_EX_CANCEL_FROMCAT
                            RaiseCancelCompleted(Me, New CancelEventArgs)
                        Case Else
                            RaiseError(Me, New ErrorEventArgs With {.Code = ErrorCodeManager.GetCreditTerminalCode(e.resultCode.ToString), .CodeExt = e.resultCodeExtended.ToString})
                    End Select
                ElseIf e.resultCode = OPOS_E_FAILURE Then
                    RaiseError(Me, New ErrorEventArgs With {.Code = ErrorCodeManager.GetCreditTerminalCode(e.resultCode.ToString)})
                Else
                    RaiseError(Me, New ErrorEventArgs With {.Code = ErrorCodeManager.GetCreditTerminalCode(e.resultCode.ToString), .IsFatal = True})
                End If

            Case Mode.Sales, Mode.Void, Mode.Refund
                Logger.WriteTrace(LOGNAME, "Sales Res:" & OposErrorMessage(e.resultCode, e.resultCodeExtended))
                ' MultiIF is resolved before the checks below, because CheckEmoneyInvalidCard and
                ' the Edy history step depend on the concrete payment method.
                If CurrentPaymentMethod = PaymentMethod.MultiIF Then
                    Dim s As PaymentService = _ServicesTable.FirstOrDefault(Function(k) k.Value = _CAT.CurrentService).Key
                    Dim paymentStr As String = [Enum].GetName(GetType(PaymentService), s)
                    CurrentPaymentMethod = [Enum].Parse(GetType(PaymentMethod), paymentStr, True)
                End If

                If e.resultCode = OPOS_E_EXTENDED Then
                    Select Case e.resultCodeExtended
                        Case E_EX_CANCEL_FROMSCO, E_EX_CANCEL_FROMCAT
                            ' IsCredit is computed from Service, which by now reflects the
                            ' resolved method.
                            RaiseCancelCompleted(Me, New CancelEventArgs With {.IsCredit = (Service = PaymentService.CreditCard OrElse Service = PaymentService.MultiIF)})
                        ' Balance-shortage and per-service timeout codes end the sale as a cancel
                        ' with Indicate False instead of an error.
                        Case Edy_Fusoku, Suica_Fusoku, iD_Fusoku, iD_Timeout, QUICPay_Timeout, Edy_Timeout, Edy_Fusoku2,
                            WAON_Fusoku, WAON_Timeout, nanaco_Fusoku, nanaco_Fusoku2, nanaco_Timeout, Suica_Timeout
                            RaiseCancelCompleted(Me, New CancelEventArgs With {.IsCredit = False, .Indicate = False})
                        Case E_EX_PIN_TIMEOUT, E_EX_TIMEOUT
                            RaiseCancelCompleted(Me, New CancelEventArgs With {.IsCredit = False, .CancelType = CancelType.TimeOut})

                        Case E_EX_SERVER_ERROR
                            RaiseCancelCompleted(Me, New CancelEventArgs With {.IsCredit = False, .CancelType = CancelType.ServerError})
                        Case E_EX_COMMUNICATION_ERROR
                            RaiseError(Me, New ErrorEventArgs With {.Code = ErrorCodeManager.GetCreditTerminalCode(e.resultCode.ToString),
                                       .CodeExt = e.resultCodeExtended.ToString,
                                       .IsFatal = True, .DetailedInfo = OposErrorMessage(e.resultCode, e.resultCodeExtended)})
                        Case Else
                            ' Invalid-card codes cancel with ShowError and return before any print
                            ' data is read, so _PrintData stays Nothing for them.
                            If CheckEmoneyInvalidCard(CurrentPaymentMethod, e.resultCodeExtended) Then
                                ' Edy無効カード対応　START
                                RaiseCancelCompleted(Me, New CancelEventArgs With {.IsCredit = False, .Indicate = False, .CancelType = CancelType.ShowError})
                                Return
                                ' Edy無効カード対応　END
                            End If
                            Dim param As Dictionary(Of String, Object)
                            Try
                                Dim add = _CAT.AdditionalSecurityInformation
                                ' An empty AdditionalSecurityInformation is skipped, and the error
                                ' below is still raised without receipt data.
                                If add <> "" Then
                                    param = json.DeserializeObject(add)
                                    _PrintData = param("printInfo")
                                    ' For Edy only the first saleHistories element is kept.
                                    ' MemberCode reads it when the result is incomplete.
                                    If CurrentPaymentMethod = PaymentMethod.Edy Then
                                        For Each saleHistory In CType(param("saleHistories"), System.Array)
                                            _SaleHistories = saleHistory
                                            Exit For
                                        Next
                                    End If
                                End If
                            Catch ex As System.Exception
                                Logger.WriteTrace(LOGNAME, "Error :{0}", ex.Message)
                            End Try
                            ' Raised with the terminal code plus the extended code as text.
                            ' Listeners can still query IsProcessingIncomplete against the stored
                            ' codes.
                            RaiseError(Me, New ErrorEventArgs With {.Code = ErrorCodeManager.GetCreditTerminalCode(e.resultCode.ToString),
                                .CodeExt = e.resultCodeExtended.ToString})

                    End Select
                Else
                    RaiseError(Me, New ErrorEventArgs With {.Code = ErrorCodeManager.GetCreditTerminalCode(e.resultCode.ToString), .IsFatal = True})
                End If

            Case Mode.ReadValue
                Logger.WriteTrace(LOGNAME, "ReadValue Res:" & OposErrorMessage(e.resultCode, e.resultCodeExtended))
                If e.resultCode = OPOS_E_EXTENDED Then
                    Select Case e.resultCodeExtended
                        Case E_EX_CANCEL_FROMSCO, E_EX_CANCEL_FROMCAT
                            RaiseCancelCompleted(Me, New CancelEventArgs With {.ReadValue = True, .IsCredit = False})
                        ' Per-service timeouts give a ReadValue cancel with Indicate False.
                        ' 69485054 has the same value as nanaco_Fusoku, so that code takes this
                        ' path in this mode.
                        Case Suica_Timeout, iD_Timeout, QUICPay_Timeout, Edy_Timeout, WAON_Timeout, nanaco_Timeout, 69485054
                            ' ICカードライター　パミュ―統合のため30秒タイムアウト時の内部ダイログ非表示
                            RaiseCancelCompleted(Me, New CancelEventArgs With {.ReadValue = True, .IsCredit = False, .Indicate = False})
                        ' The generic device timeout becomes a TimeOut cancel, without the
                        ' ReadValue flag set by the branches above.
                        Case E_EX_TIMEOUT
                            RaiseCancelCompleted(Me, New CancelEventArgs With {.IsCredit = False, .CancelType = CancelType.TimeOut})

                        Case E_EX_SERVER_ERROR
                            RaiseCancelCompleted(Me, New CancelEventArgs With {.IsCredit = False, .CancelType = CancelType.ServerError})
                        Case E_EX_COMMUNICATION_ERROR
                            RaiseError(Me, New ErrorEventArgs With {.Code = ErrorCodeManager.GetCreditTerminalCode(e.resultCode.ToString),
                                       .CodeExt = e.resultCodeExtended.ToString,
                                       .IsFatal = True, .DetailedInfo = OposErrorMessage(e.resultCode, e.resultCodeExtended)})
                        Case Else
                            If CheckEmoneyInvalidCard(CurrentPaymentMethod, e.resultCodeExtended) Then
                                ' Edy無効カード対応　START
                                RaiseCancelCompleted(Me, New CancelEventArgs With {.IsCredit = False, .Indicate = False, .CancelType = CancelType.ShowError})
                                Return
                                ' Edy無効カード対応　END
                            End If
                            Dim param As Dictionary(Of String, Object)
                            Try
                                ' The JSON is parsed without checking for an empty string. Any
                                ' failure is logged, and the error below is raised regardless.
                                param = json.DeserializeObject(_CAT.AdditionalSecurityInformation)
                                _PrintData = param("printInfo")
                                If CurrentPaymentMethod = PaymentMethod.Edy Then
                                    _SaleHistories = param("saleHistories")
                                End If
                                ' A missing time field is filled with the current local time as
                                ' yy/MM/dd HH:mm:ss, giving TrnDate a value to parse.
                                If Not _PrintData.ContainsKey("time") Then
                                    _PrintData.Add("time", Date.Now.ToString("yy/MM/dd HH:mm:ss"))
                                End If
                            Catch ex As System.Exception
                                Logger.WriteTrace(LOGNAME, "Error :{0}", ex.Message)
                            End Try
                            RaiseError(Me, New ErrorEventArgs With {.Code = ErrorCodeManager.GetCreditTerminalCode(e.resultCode.ToString), .CodeExt = e.resultCodeExtended.ToString})
                    End Select
                Else
                    RaiseError(Me, New ErrorEventArgs With {.Code = ErrorCodeManager.GetCreditTerminalCode(e.resultCode.ToString), .IsFatal = True})
                End If
            ' Reprint errors are never fatal. A cancel from either side becomes CancelCompleted,
            ' and everything else is a plain error.
            Case Mode.RePrint
                Logger.WriteTrace(LOGNAME, "ReprintError :{0} {1}", e.resultCode, e.resultCodeExtended)
                If e.resultCode = OPOS_E_EXTENDED Then
                    Select Case e.resultCodeExtended
                        Case E_EX_CANCEL_FROMSCO, E_EX_CANCEL_FROMCAT
                            RaiseCancelCompleted(Me, New CancelEventArgs)
                        Case Else
                            RaiseError(Me, New ErrorEventArgs With {.Code = ErrorCodeManager.GetCreditTerminalCode(e.resultCode.ToString)})
                    End Select
                Else
                    RaiseError(Me, New ErrorEventArgs With {.Code = ErrorCodeManager.GetCreditTerminalCode(e.resultCode.ToString)})
                End If

            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Returns True when the extended code is in JMups_Invalids or in the list for the given
    ''' method. For example, 4009 with TransitIC is found in Suica_Invalids and returns True. The
    ''' same 4009 with Edy returns False, since it is in neither JMups_Invalids nor Edy_Invalids.
    ''' Methods without their own list, such as CreditCard, can match only the shared list.
    ''' </summary>
    Private Function CheckEmoneyInvalidCard(pm As PaymentMethod, code As Integer) As Boolean
        ' Edy無効カード対応　START
        If JMups_Invalids.Any(Function(x) x = code) Then
            Return True
        End If
        Select Case pm
            Case PaymentMethod.TransitIC
                If Suica_Invalids.Any(Function(x) x = code) Then
                    Return True
                End If
            Case PaymentMethod.Edy
                If Edy_Invalids.Any(Function(x) x = code) Then
                    Return True
                End If
            Case PaymentMethod.ID
                If iD_Invalids.Any(Function(x) x = code) Then
                    Return True
                End If
            Case PaymentMethod.QuicPay
                If QUICPay_Invalids.Any(Function(x) x = code) Then
                    Return True
                End If
            Case PaymentMethod.Waon
                If WAON_Invalids.Any(Function(x) x = code) Then
                    Return True
                End If
            Case PaymentMethod.Nanaco
                If nanaco_Invalids.Any(Function(x) x = code) Then
                    Return True
                End If
            Case Else
                Return False
        End Select
        Return False
        ' Edy無効カード対応　END
    End Function

    ''' <summary>
    ''' Starts an asynchronous sale, first clearing per-sale state so properties cannot show a
    ''' previous result. The amount depends on _TaxRequired: with it False, price 1000 and tax 80
    ''' are sent as amount 1080 with tax 0. Card services go through AuthorizeSales, and other
    ''' services set Amount and call SubtractValue. The result arrives in OutputCompleteEvent or
    ''' ErrorEvent, and only an immediate non-success return is reported here, as fatal.
    ''' </summary>
    Public Overrides Sub SendSales(price As Integer, tax As Integer)
        CardExist = True
        _SignRequired = False
        _PrintData = Nothing
        _SaleHistories = Nothing
        _resultCode = 0
        _resultCodeExtended = 0
        CanGetRecentPaymentMethod = True

        Dim p As Integer
        Dim t As Integer
        If _TaxRequired Then
            p = price
            t = tax
        Else
            p = price + tax
            t = 0
        End If

        Dim ret As Integer
        ' Must be set before the device calls, since the completion events read it to select the
        ' sales branch.
        AuthorizeMode = Mode.Sales
        _CAT.AsyncMode = True
        _CAT.TrainingMode = False


        Select Case Service
            Case PaymentService.CreditCard, PaymentService.DebitCard, PaymentService.UnionPay, PaymentService.Emvcl, PaymentService.MultiIF
                Select Case AuthorizeMode
                    Case Mode.Sales
                        Dim json As New System.Web.Script.Serialization.JavaScriptSerializer
                        Dim pa As New Dictionary(Of String, Object)
                        ' CreditItemCode is formatted as four digits, so 12 becomes "0012".
                        pa.Add("ProductCode", My.Settings.CreditItemCode.ToString("D4"))
                        pa.Add("PayWayDiv", "0")
                        _CAT.CurrentService = ServiceName
                        ' For debit the JSON is not written, and the control keeps its current
                        ' AdditionalSecurityInformation.
                        If Service <> PaymentService.DebitCard Then
                            _CAT.AdditionalSecurityInformation = json.Serialize(pa)
                        End If
                        ret = _CAT.AuthorizeSales(1, p, t, -1)

                    Case Mode.Void
                        _CAT.CurrentService = ServiceName
                        _CAT.AdditionalSecurityInformation = "{""Type"":""""}"
                        ret = _CAT.AuthorizeVoid(1, 0, 0, -1)

                    Case Mode.Refund
                        ' 2022/05/24 手動返金 返金機能にて連番削除等
                        Dim json As New System.Web.Script.Serialization.JavaScriptSerializer
                        Dim ma As New Dictionary(Of String, Object)
                        ma.Add("Type", "ManualRefund")
                        ma.Add("date", TransactionDateTime.ToString("yy/MM/dd HH:mm:ss"))
                        ' The slip number is zero-padded to five digits (42 becomes "00042"), and
                        ' the date uses yy/MM/dd HH:mm:ss.
                        ma.Add("SlipNumber", SlipNumber.ToString("D5"))
                        ma.Add("TerminalID", TerminalID)
                        _CAT.CurrentService = ServiceName
                        _CAT.AdditionalSecurityInformation = json.Serialize(ma)
                        ret = _CAT.AuthorizeRefund(1, p, 0, -1)
                    Case Else

                End Select
            Case Else
                Select Case AuthorizeMode
                    Case Mode.Sales
                        _CAT.CurrentService = ServiceName
                        ' E-money requests pass the amount through the Amount property, with an
                        ' empty JSON object as the extra data.
                        _CAT.Amount = p
                        _CAT.AdditionalSecurityInformation = "{}"
                        ret = _CAT.SubtractValue(1, -1)
                    Case Mode.Void
                        _CAT.CurrentService = ServiceName
                        _CAT.Amount = p
                        _CAT.AdditionalSecurityInformation = "{}"
                        ret = _CAT.CancelValue(1, -1)
                    Case Mode.Refund
                        _CAT.CurrentService = ServiceName
                        _CAT.Amount = p
                        _CAT.AdditionalSecurityInformation = "{}"
                        ret = _CAT.CancelValue(1, -1)
                    Case Else
                End Select
        End Select
        ' ret defaults to 0, which equals OPOS_SUCCESS, so nothing is reported if no branch
        ' assigned it.
        If ret <> OPOS_SUCCESS Then
            Logger.WriteTrace(LOGNAME, "Sales Res:" & OposErrorMessage(ret, OPOS_SUCCESS))
            RaiseError(Me, New ErrorEventArgs With {.Code = ErrorCodeManager.GetCreditTerminalCode(ret.ToString), .IsFatal = True})
        End If


    End Sub

    ''' <summary>
    ''' Starts an asynchronous balance read. DataEventEnabled lets the result arrive through
    ''' DataEvent, and failures arrive in ErrorEvent under ReadValue mode. Only an immediate
    ''' non-success return is reported here, as fatal.
    ''' </summary>
    Public Overrides Sub ReadValue()
        _PrintData = Nothing
        _SaleHistories = Nothing
        _resultCode = 0
        _resultCodeExtended = 0
        AuthorizeMode = Mode.ReadValue
        _CAT.AsyncMode = True
        _CAT.TrainingMode = False
        _CAT.DataEventEnabled = True
        _CAT.AdditionalSecurityInformation = "{""Type"": """"}"
        _CAT.CurrentService = ServiceName
        Dim ret As Integer = _CAT.ReadValue(1, -1)
        If ret <> OPOS_SUCCESS Then
            Logger.WriteTrace(LOGNAME, "ReadValue Res:" & OposErrorMessage(ret, OPOS_SUCCESS))
            RaiseError(Me, New ErrorEventArgs With {.Code = ErrorCodeManager.GetCreditTerminalCode(ret.ToString), .IsFatal = True})
        End If
    End Sub
    ''' <summary>
    ''' Uses ClearInput for a balance read, whose result arrives as input data, and ClearOutput for
    ''' all other requests. OPOS_SUCCESS and OPOS_E_ILLEGAL return quietly. Any other result is
    ''' logged and CancelCompleted is raised at once.
    ''' </summary>
    Public Overrides Sub AbortSales()
        Dim ret As Integer
        If (AuthorizeMode = Mode.ReadValue) Then
            ret = _CAT.ClearInput()
        Else
            ret = _CAT.ClearOutput()
        End If

        Select Case ret
            Case OPOS_SUCCESS
            Case OPOS_E_ILLEGAL
            Case Else
                Logger.WriteTrace(LOGNAME, "AbortSales Res:" & OposErrorMessage(ret, 0))
                RaiseCancelCompleted(Me, New CancelEventArgs With {.IsCredit = Service = PaymentService.CreditCard})
        End Select
    End Sub
    ''' <summary>
    ''' No separate insertion step: enabling reports the card as both enabled and set.
    ''' </summary>
    Public Overrides Sub EnableCard()
        RaiseCardEnabled(Me, EventArgs.Empty)
        RaiseCardSet(Me, EventArgs.Empty)
    End Sub
    Public Overrides Sub DisableCard()
        RaiseCardDisabled(Me, EventArgs.Empty)
    End Sub
    ''' <summary>
    ''' Always reports that no PIN entry is needed.
    ''' </summary>
    Public Overrides Sub CheckCard()
        RaiseCardInfo(Me, New CardInfoEventArgs With {.PinRequired = False})
    End Sub
    ''' <summary>
    ''' Raises CancelCompleted without any device call.
    ''' </summary>
    Public Overrides Sub AutoCancelSales()
        RaiseCancelCompleted(Me, New CancelEventArgs With {.IsCredit = Service = PaymentService.CreditCard})
    End Sub

    ''' <summary>
    ''' Raises CardEject and starts the countdown that later raises CardRemoved.
    ''' </summary>
    Public Overrides Sub EjectCard()
        RaiseCardEject(Me, EventArgs.Empty)
        StartTimeout()
    End Sub

    Private Sub StartTimeout()
        _TimeoutCount = 0
    End Sub

    Private Sub StopTimeout()
        _TimeoutCount = -1
    End Sub

    ''' <summary>
    ''' Advances the countdown by one tick. After StartTimeout sets 0, ticks bring it to 1, 2, 3 and
    ''' 4, and the fifth reaches TIMEOUT_THRESHOLD, resets it to -1 and returns True. At -1 nothing
    ''' changes.
    ''' </summary>
    Private Function CheckTimeout() As Boolean
        If _TimeoutCount >= 0 Then
            _TimeoutCount += 1
            If _TimeoutCount >= TIMEOUT_THRESHOLD Then
                _TimeoutCount = -1
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Runs each second. When the countdown ends, it clears CardExist and raises CardRemoved.
    ''' </summary>
    Private Sub TimerTick(sender As Object, e As EventArgs)
        If CheckTimeout() Then
            StopTimeout()
            CardExist = False
            RaiseCardRemoved(Me, EventArgs.Empty)
        End If
    End Sub

    ''' <summary>
    ''' AbortPinInput, EnablePinPad and DisablePinPad do nothing for this device.
    ''' </summary>
    Public Overrides Sub AbortPinInput()
    End Sub

    Public Overrides Sub EnablePinPad()
    End Sub

    Public Overrides Sub DisablePinPad()
    End Sub

    ''' <summary>
    ''' After a reprint, the approval number comes from the reprinted receipt fields. Otherwise it
    ''' is read directly from the control.
    ''' </summary>
    Public Overrides ReadOnly Property AuthNo As String
        Get
            If AuthorizeMode = Mode.RePrint Then
                Return GetPrintValue("A_NO")
            Else
                Return _CAT.ApprovalCode
            End If
        End Get
    End Property

    ''' <summary>
    ''' Backslashes are removed from the amount text before conversion, so "\500" becomes 500. Any
    ''' failure, including a missing field that yields "", returns Nothing, which as an Integer is
    ''' 0.
    ''' </summary>
    Public Overrides ReadOnly Property ChargeAmount As Integer
        Get
            Try
                Select Case Service
                    Case PaymentService.Edy
                        Return CInt(GetPrintValue("transactionMoney").Replace("\", ""))
                    Case PaymentService.Suica, PaymentService.ID, PaymentService.QuicPay, PaymentService.Waon, PaymentService.Nanaco
                        Return CInt(GetPrintValue("value").Replace("\", ""))
                    Case Else
                        If AuthorizeMode = Mode.RePrint Then
                            Return CInt(GetPrintValue("AMOUNT").Replace("\", ""))
                        Else
                            Return Convert.ToInt32(_CAT.SettledAmount)
                        End If
                End Select
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public Overrides ReadOnly Property CompanyName As String
        Get
            Return GetPrintValue("CARD_CO")
        End Get
    End Property

    ''' <summary>
    ''' Slashes are removed, so "12/25" becomes "1225".
    ''' </summary>
    Public Overrides ReadOnly Property Expiration As String
        Get
            Return GetPrintValue("EXP_DATE").Replace("/", "")
        End Get
    End Property

    ''' <summary>
    ''' Each service stores the masked card or account number under its own key. For Edy outside
    ''' reprint mode, when the result is processing- or settlement-incomplete, the sale history
    ''' record is used instead. ID, QuicPay and any service without a case fall through to
    ''' userMaskMembershipNum.
    ''' </summary>
    Public Overrides ReadOnly Property MemberCode As String
        Get
            Select Case Service
                Case PaymentService.CreditCard, PaymentService.UnionPay, PaymentService.Emvcl
                    Return GetPrintValue("CARD_NO")
                Case PaymentService.DebitCard
                    Return GetPrintValue("ACCOUNT_NO")

                Case PaymentService.Suica
                    Return GetPrintValue("IDi")
                Case PaymentService.Waon
                    Return GetPrintValue("userMaskWaonNum")
                Case PaymentService.Nanaco
                    Return GetPrintValue("userMaskNanacoNum")
                Case PaymentService.Edy
                    If (AuthorizeMode <> Mode.RePrint) Then
                        If (IsProcessingIncomplete OrElse IsSettlementIncomplete) Then
                            Return GetSaleHistoriesValue("memberMaskMembershipNum")
                        End If
                    End If
            End Select
            Return GetPrintValue("userMaskMembershipNum")
        End Get
    End Property

    ''' <summary>
    ''' Read from the control rather than print data, so it reflects the last device operation even
    ''' in reprint mode.
    ''' </summary>
    Public Overrides ReadOnly Property SequenceNo As String
        Get
            Return _CAT.SequenceNumber.ToString
        End Get
    End Property

    Public Overrides ReadOnly Property AccountNumber As String
        Get
            Return _CAT.AccountNumber
        End Get
    End Property

    ''' <summary>
    ''' Live values are zero-padded to five characters ("123" becomes "00123"). Reprinted values are
    ''' returned as stored.
    ''' </summary>
    Public Overrides ReadOnly Property SlipNo As String
        Get
            If (AuthorizeMode = Mode.RePrint) Then
                Return GetPrintValue("SLIP_NO")
            Else
                Return _CAT.SlipNumber.PadLeft(5, "0")
            End If
        End Get
    End Property

    ''' <summary>
    ''' Card services use TERM_NO, PaymentService.Suica uses sprwid, and every other service uses
    ''' termIdentId.
    ''' </summary>
    Public Overrides ReadOnly Property TerminalNo As String
        Get
            Select Case Service
                Case PaymentService.CreditCard, PaymentService.DebitCard, PaymentService.UnionPay, PaymentService.Emvcl
                    Return GetPrintValue("TERM_NO")
                Case PaymentService.Suica
                    Return GetPrintValue("sprwid")
                Case Else
                    Return GetPrintValue("termIdentId")
            End Select
        End Get
    End Property

    ''' <summary>
    ''' In reprint mode the type comes from the receipt fields. Outside it, card services derive it
    ''' from the control's TransactionType, while e-money services still read the receipt field.
    ''' </summary>
    Public Overrides ReadOnly Property TransactionType As String
        Get
            If (AuthorizeMode = Mode.RePrint) Then
                Select Case Service
                    Case PaymentService.CreditCard, PaymentService.DebitCard, PaymentService.UnionPay, PaymentService.Emvcl
                        Return GetPrintValue("TRADE")
                    Case Else
                        Return GetPrintValue("transactionType")
                End Select
            Else
                Select Case Service
                    Case PaymentService.CreditCard, PaymentService.DebitCard, PaymentService.UnionPay, PaymentService.Emvcl
                        Select Case _CAT.TransactionType
                            Case E_EX_SERVER_ERROR
                                Return "売上"
                            Case Else
                                Return Nothing
                        End Select
                    Case Else
                        Return GetPrintValue("transactionType")
                End Select
            End If
        End Get
    End Property

    ''' <summary>
    ''' Parsed with Date.Parse under the current culture. Card services keep the date under DATE and
    ''' the others under time, which the ReadValue error path fills in when absent.
    ''' </summary>
    Public Overrides ReadOnly Property TrnDate As Date
        Get
            Select Case Service
                Case PaymentService.CreditCard, PaymentService.DebitCard, PaymentService.UnionPay, PaymentService.Emvcl
                    Return Date.Parse(GetPrintValue("DATE"))
                Case Else
                    Return Date.Parse(GetPrintValue("time"))
            End Select
        End Get
    End Property
    Public Overrides ReadOnly Property KID As String
        Get
            Return _CAT.CardCompanyID
        End Get
    End Property
    Public Overrides ReadOnly Property ProductDiv As String
        Get
            Return GetPrintValue("PRODUCT_DIVISION")
        End Get
    End Property

    ''' <summary>
    ''' MerchantName and MerchantTelNo read MERCHANT_* keys for card services and slipPrintStore*
    ''' keys otherwise.
    ''' </summary>
    Public Overrides ReadOnly Property MerchantName As String
        Get
            Select Case Service
                Case PaymentService.CreditCard, PaymentService.DebitCard, PaymentService.UnionPay, PaymentService.Emvcl
                    Return GetPrintValue("MERCHANT_NAME")
                Case Else
                    Return GetPrintValue("slipPrintStoreName")
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property MerchantTelNo As String
        Get
            Select Case Service
                Case PaymentService.CreditCard, PaymentService.DebitCard, PaymentService.UnionPay, PaymentService.Emvcl
                    Return GetPrintValue("MERCHANT_TELNO")
                Case Else
                    Return GetPrintValue("slipPrintStoreTelno")
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Inform1 to Inform3 read INFORMn for card services and the matching trafficMerchantUseColumn
    ''' line otherwise.
    ''' </summary>
    Public Overrides ReadOnly Property Inform1 As String
        Get
            Select Case Service
                Case PaymentService.CreditCard, PaymentService.DebitCard, PaymentService.UnionPay, PaymentService.Emvcl
                    Return GetPrintValue("INFORM1")
                Case Else
                    Return GetPrintValue("trafficMerchantUseColumn1Line")
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property Inform2 As String
        Get
            Select Case Service
                Case PaymentService.CreditCard, PaymentService.DebitCard, PaymentService.UnionPay, PaymentService.Emvcl
                    Return GetPrintValue("INFORM2")
                Case Else
                    Return GetPrintValue("trafficMerchantUseColumn2Line")
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property Inform3 As String
        Get
            Select Case Service
                Case PaymentService.CreditCard, PaymentService.DebitCard, PaymentService.UnionPay, PaymentService.Emvcl
                    Return GetPrintValue("INFORM3")
                Case Else
                    Return GetPrintValue("trafficMerchantUseColumn3Line")
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property CardSeqNo As String
        Get
            Return GetPrintValue("CARD_SEQ_NO")
        End Get
    End Property
    Public Overrides ReadOnly Property ATC As String
        Get
            Return GetPrintValue("ATC")
        End Get
    End Property

    Public Overrides ReadOnly Property AID As String
        Get
            Return GetPrintValue("AID")
        End Get
    End Property

    Public Overrides ReadOnly Property ApplicationLabel As String
        Get
            Return GetPrintValue("APPLICATION_LABEL")
        End Get
    End Property

    Public Overrides ReadOnly Property ARC As String
        Get
            Return GetPrintValue("ARC")
        End Get
    End Property

    Public Overrides ReadOnly Property Receipt As String
        Get
            Return GetPrintValue("RECEIPT")
        End Get
    End Property
    Public Overrides ReadOnly Property Title As String
        Get
            Return GetPrintValue("TITLE")
        End Get
    End Property

    Public Overrides ReadOnly Property CUP_SEND_DATE As String
        Get
            Return GetPrintValue("CUP_SEND_DATE")
        End Get
    End Property

    Public Overrides ReadOnly Property CUP_NO As String
        Get
            Return GetPrintValue("CUP_NO")
        End Get
    End Property
    ''' <summary>
    ''' PaymentService.UnionPay keeps this value under PROCESS_SEQ; other services use
    ''' CUP_PROCESS_SEQ.
    ''' </summary>
    Public Overrides ReadOnly Property CUP_PROCESS_SEQ As String
        Get
            If (Service = PaymentService.UnionPay) Then
                Return GetPrintValue("PROCESS_SEQ")
            Else
                Return GetPrintValue("CUP_PROCESS_SEQ")
            End If
        End Get
    End Property
    ''' <summary>
    ''' Only PaymentService.Edy and PaymentService.Nanaco have a transaction number key. Other
    ''' services return an empty string.
    ''' </summary>
    Public Overrides ReadOnly Property TransactionNo As String
        Get
            Select Case Service
                Case PaymentService.Edy
                    Return GetPrintValue("edyTransactionNo")
                Case PaymentService.Nanaco
                    Return GetPrintValue("cardTransactionNo")
            End Select
            Return ""
        End Get
    End Property

    Public Overrides ReadOnly Property Sid As String
        Get
            Return GetPrintValue("sid")
        End Get
    End Property

    Public Overrides ReadOnly Property UniqueId As String
        Get
            Return GetPrintValue("uniqueId")
        End Get
    End Property

    ''' <summary>
    ''' PaymentService.Suica uses rem and bRem, PaymentService.Waon uses balance for the after
    ''' value, and the rest use afterBalance and beforeBalance.
    ''' </summary>
    Public Overrides ReadOnly Property AfterBalance As String
        Get
            Select Case Service
                Case PaymentService.Suica
                    Return GetPrintValue("rem")
                Case PaymentService.Waon
                    Return GetPrintValue("balance")
                Case Else
                    Return GetPrintValue("afterBalance")
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property BeforeBalance As String
        Get
            Select Case Service
                Case PaymentService.Suica
                    Return GetPrintValue("bRem")
                Case Else
                    Return GetPrintValue("beforeBalance")
            End Select
        End Get
    End Property

    Public Overrides ReadOnly Property TotalPoint As String
        Get
            Return GetPrintValue("totalPoint")
        End Get
    End Property

    Public Overrides ReadOnly Property errorCode As String
        Get
            Return GetPrintValue("errorCode")
        End Get
    End Property

    ''' <summary>
    ''' Replaces the literal four characters backslash, r, backslash, n in the message with a real
    ''' line break.
    ''' </summary>
    Public Overrides ReadOnly Property errorMsg As String
        Get
            Return GetPrintValue("errorMsg").Replace("\r\n", vbCrLf)
        End Get
    End Property

    Public Overrides ReadOnly Property resultCode As Integer
        Get
            Return _resultCode
        End Get
    End Property

    Public Overrides ReadOnly Property resultCodeExtended As Integer
        Get
            Return _resultCodeExtended
        End Get
    End Property

    ''' <summary>
    ''' Reports whether a payment may have been left half done. In reprint mode, e-money services
    ''' match the receipt errorCode against FelicaProcessingIncompleteP, and card services return
    ''' False. Otherwise the stored resultCode must be OPOS_E_EXTENDED and the extended code one of
    ''' the incomplete constants. After an ErrorEvent with 114 and 4010 the result is True, while
    ''' 111 with 4010 gives False.
    ''' </summary>
    Public Overrides ReadOnly Property IsProcessingIncomplete As Boolean
        Get
            If (AuthorizeMode = Mode.RePrint) Then
                Select Case Service
                    Case PaymentService.Edy, PaymentService.Nanaco, PaymentService.Waon, PaymentService.Suica, PaymentService.ID, PaymentService.QuicPay
                        Dim errorCode = GetPrintValue("errorCode")
                        Return FelicaProcessingIncompleteP.Any(Function(x) x = errorCode)
                    Case Else
                        Return False
                End Select
            Else
                Return _resultCode = OPOS_E_EXTENDED AndAlso
                {Suica_IncompleteP, iD_IncompleteP, Edy_IncompleteP, WAON_IncompleteP, nanaco_IncompleteP}.Contains(_resultCodeExtended)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Follows the same rule as IsProcessingIncomplete, using the settlement-incomplete lists.
    ''' </summary>
    Public Overrides ReadOnly Property IsSettlementIncomplete As Boolean
        Get
            If (AuthorizeMode = Mode.RePrint) Then
                Select Case Service
                    Case PaymentService.Edy, PaymentService.Nanaco, PaymentService.Waon, PaymentService.Suica, PaymentService.ID, PaymentService.QuicPay
                        Dim errorCode = GetPrintValue("errorCode")
                        Return FelicaProcessingIncompleteS.Any(Function(x) x = errorCode)
                    Case Else
                        Return False
                End Select
            Else
                Return _resultCode = OPOS_E_EXTENDED AndAlso
                {Suica_IncompleteS, Edy_IncompleteS, iD_IncompleteS, QUICPay_IncompleteS, WAON_IncompleteS, Nanaco_IncompleteS}.Contains(_resultCodeExtended)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Copies the FAILURE_INFO array into a string array. If print data is missing, the key is
    ''' absent or an element cannot be read as a string, the exception is swallowed. The result is
    ''' then an empty or partly filled array.
    ''' </summary>
    Public Overrides ReadOnly Property FAILURE_INFO As String()
        Get
            Dim data As String() = {}
            Dim arr As System.Array
            Dim i As Integer

            Try
                arr = _PrintData("FAILURE_INFO")
                i = 0
                ReDim data(arr.Length - 1)

                For Each obj As String In arr
                    data(i) = obj
                    i = i + 1
                Next

            Catch ex As System.Exception
            End Try

            Return data
        End Get
    End Property

    Public Overrides ReadOnly Property SignRequired As Boolean
        Get
            Return _SignRequired
        End Get
    End Property

    ''' <summary>
    ''' Shared lookup for the print-data properties. Any exception, such as _PrintData being
    ''' Nothing, a missing key or a Nothing value, is swallowed and yields "", so callers never see
    ''' an exception from here.
    ''' </summary>
    Private Function GetPrintValue(key As String) As String
        Dim value As String = ""
        Try
            value = _PrintData(key).ToString
        Catch ex As Exception

        End Try
        Return value
    End Function

    ''' <summary>
    ''' Gives the same empty-string fallback for the single sale history record.
    ''' </summary>
    Private Function GetSaleHistoriesValue(key As String) As String
        Dim value As String = ""
        Try
            value = _SaleHistories(key).ToString
        Catch ex As Exception

        End Try
        Return value
    End Function

    Public Overrides ReadOnly Property IsSupportCollect As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Requests a daily sales report. Log files older than 30 whole days are deleted, ignoring
    ''' failures, or the folder is created if missing. A new file name built from the report type
    ''' and a timestamp is kept in DailyLogDate and sent to the terminal as DailyLogFilePath.
    ''' OutputCompleteEvent later reads that same file and raises ReportCompleted.
    ''' </summary>
    Public Overrides Sub ReportSales(reporttype As Integer)
        _PrintData = Nothing
        _SaleHistories = Nothing
        _resultCode = 0
        _resultCodeExtended = 0

        Dim json As New System.Web.Script.Serialization.JavaScriptSerializer
        Dim param As New Dictionary(Of String, Object)
        Dim logPath As String = Util.AppPath & "CatDailyLog"
        If System.IO.Directory.Exists(logPath) = True Then
            For Each file In System.IO.Directory.GetFiles(logPath, "*", System.IO.SearchOption.TopDirectoryOnly)
                Dim elapsedTime As TimeSpan = DateTime.Now.Subtract(System.IO.File.GetLastWriteTime(file))
                ' TimeSpan.Days counts whole days only, so a file 30 days and 23 hours old is
                ' kept.
                If elapsedTime.Days > 30 Then
                    Try
                        System.IO.File.Delete(file)

                    Catch ex As Exception
                    End Try

                End If
            Next
        Else
            System.IO.Directory.CreateDirectory(logPath)
        End If

        Dim t = "1"
        param.Add("Type", t)
        ' Report type 2, for example, gives "2_" followed by a 14-digit yyyyMMddHHmmss timestamp.
        DailyLogDate = reporttype.ToString & "_" & DateTime.Now.ToString("yyyyMMddHHmmss")
        param.Add("DailyLogFilePath", logPath & "\DailyLog_" & DailyLogDate & ".json")

        AuthorizeMode = Mode.AccessDailyLog
        _CAT.AsyncMode = True
        _CAT.TrainingMode = False
        _CAT.CurrentService = "All"
        _CAT.AdditionalSecurityInformation = json.Serialize(param)

        ' The call waits without limit. Only a direct non-success return is reported here, and
        ' asynchronous failures go through ErrorEvent in AccessDailyLog mode.
        If _CAT.AccessDailyLog(1, reporttype, OPOS_FOREVER) <> OPOS_SUCCESS Then
            Logger.WriteTrace(LOGNAME, "ReportSales Failed")
            RaiseError(Me, New ErrorEventArgs With {.Code = ErrorCodeManager.GetCreditTerminalCode("RPRT")})
        End If
    End Sub

    ''' <summary>
    ''' Builds a log message for an OPOS result. For OPOS_E_EXTENDED the extended code becomes a
    ''' lookup key: values up to E_EX_TIMEOUT are used as plain decimal text, so 267 gives "267" and
    ''' the PIN message. Larger values are read as consecutive two-digit pairs, each turned into the
    ''' character with that code, so an eight-digit value makes a four-character key. The message
    ''' ends with the result code and that key, as in "(114-267)".
    ''' </summary>
    Private Function OposErrorMessage(ByVal ResultCode As Integer, ByVal ResultCodeExtended As Integer) As String

        Dim Message As String = ""
        Select Case ResultCode
            Case OPOS_E_NOSERVICE    'POS LINK非動作中
                Message = String.Format("対応するサービスが存在しません,エラーコード({0})", ResultCode)
            Case OPOS_E_ILLEGAL    '106 Release Device せず Close 不正処理
                Message = String.Format("不正な処理を実行しました,エラーコード({0})", ResultCode)
            Case OPOS_E_FAILURE    'POS Linkの不動作、シリアル未接続、未対応シリアルコマンド等
                Message = String.Format("電源および接続ケーブルを確認して下さい,エラーコード({0})", ResultCode)
            Case OPOS_E_TIMEOUT    'タイムアウト。　復帰後の再実行可能
                Message = String.Format("処理がタイムアウトしました,エラーコード({0})", ResultCode)
            Case OPOS_E_BUSY          '電文処理中に他のスレッドからの処理ができない　 復帰後の再実行可能
                Message = String.Format("他のスレッドが処理中です,エラーコード({0})", ResultCode)
            Case OPOS_E_EXTENDED   '拡張エラーコードの場合
                Dim ret As String = ""
                Dim loopi As Integer
                If ResultCodeExtended <= E_EX_TIMEOUT Then
                    ret = ResultCodeExtended.ToString
                Else
                    For loopi = 0 To ResultCodeExtended.ToString.Length - 1 Step 2
                        ret = ret & Chr(CInt(ResultCodeExtended.ToString.Substring(loopi, 2)))
                    Next
                End If

                Select Case ret
                    Case "9", "4031", "A024", "B021", "C007", "D020", "E011"  '      　POS Link内部でセンター、接続先システム等への通信が失敗

                        Message = "センターとの通信エラーが発生しました"
                    Case "266", "267", "A052"    '           　PINパッドタイムアウト。　TIMEOUT 復帰後の再実行可能
                        Message = "暗証番号が入力されませんでした"
                    Case "2098"
                        Message = "カードが抜かれました"
                    Case "2132"
                        Message = "該当伝票がありません"
                    Case "4034", "A039", "B035", "C030", "D078", "E027"
                        Message = "ＩＣカードがタッチされませんでした"
                    Case "4037", "A023", "B020", "C006", "D019", "E010"
                        Message = "ＩＣカードリーダの接続を確認して下さい"
                    Case "A048", "B025", "B033", "D022", "D023", "D024", "D025", "D076", "E018"
                        Message = "このカードはご利用できません"
                    Case "D052", "E026"
                        Message = "残高がありませんでした"
                    Case "A068", "B061", "D068"
                        Message = "カードが有効期限切れになっています"
                    Case "4010", "D120", "E047"
                        Message = "決済処理が未完了の可能性があります（残高を確認して下さい）"
                    Case "A075"
                        Message = "決済処理が未完了の可能性があります（ﾍﾙﾌﾟﾃﾞｽｸに確認して下さい）"
                    Case "B051"
                        Message = "カードに書き込みできませんでした"

                    Case "102000", "B030"
                        Message = "売上上限金額を超過しています"
                    Case "130000"
                        Message = "POS連動解除中（端末を確認して下さい）"
                    Case "140000"
                        Message = "端末の操作がされませんでした"
                    Case Else
                        Message = "端末から印字されたﾚｼｰﾄを確認して下さい"
                End Select
                Message = Message & String.Format(",エラーコード({0}-{1})", ResultCode, ret)
            Case Else
                Message = String.Format("不明なエラーです,エラーコード({0})", ResultCode)

        End Select
        Return Message
    End Function

    ''' <summary>
    ''' Maps a host center result code to its Japanese description for logging. Unknown codes get a
    ''' generic message to check the terminal's printed receipt, and the code itself is always
    ''' appended.
    ''' </summary>
    Private Function CenterErrorMessage(ByVal CenterResultCode As String) As String

        Dim Message As String

        Select Case CenterResultCode
            Case "C01"											'被仕向会社コードエラー
                Message = "被仕向会社コードエラー"
            Case "C03"											'最大電文長エラー 
                Message = "最大電文長エラー"
            Case "C12"											'被仕向センタービジー
                Message = "被仕向センタービジー"
            Case "C13"											'被仕向センター障害中
                Message = "被仕向センター障害中"
            Case "C14"											'被仕向センター個別終了
                Message = "被仕向センター個別終了"
            Case "C15"											'CAFISセンター終了
                Message = "CAFISセンター終了"
            Case "C17"											'接続手順で許容されているエンコード種別を設定していない 
                Message = "接続手順で許容されているエンコード種別を設定していない"
            Case "C20"											'BINが未登録のカード／未登録のアクワイヤラ取引が行われた 
                Message = "BINが未登録のカード／未登録のアクワイヤラ取引が行われた"
            Case "C22"											'追加データ部表示／任意データ部種別／追加データ部誤り 
                Message = "追加データ部表示／任意データ部種別／追加データ部誤り"
            Case "C26"											'規定された値以外が設定されていた 
                Message = "規定された値以外が設定されていた"
            Case "C33"											'CAFISセンター輻輳
                Message = "CAFISセンター輻輳"
            Case "C34"											'加盟店ショッピング業務のフォーマットが正しくない 
                Message = "加盟店ショッピング業務のフォーマットが正しくない"
            Case "C35"											'元取引に対するアドバイス電文処理が正常に完了している 
                Message = "元取引に対するアドバイス電文処理が正常に完了している"
            Case "C50"											'タイムアウト
                Message = "タイムアウト"
            Case "C51"											'経路重複
                Message = "経路重複"
            Case "C53"											'被仕向会社コードエラー 
                Message = "被仕向会社コードエラー"
            Case "C54"											'電文種別エラー 
                Message = "電文種別エラー"
            Case "C55"											'経路範囲外
                Message = "経路範囲外"
            Case "C56"											'電文対応エラー 
                Message = "電文対応エラー"
            Case "C57"											'当該会社サービス無し
                Message = "当該会社サービス無し"
            Case "C58"											'NUMERICチェックエラー 
                Message = "NUMERICチェックエラー"
            Case "C60"											'受信不可状態で受信電文 
                Message = "受信不可状態で受信電文"
            Case "G06"											'銀行口座の残高が不足している 
                Message = "銀行口座の残高が不足している"
            Case "G12"											'カード使用不可 
                Message = "カード使用不可"
            Case "G30"											'取引判定保留（有人判定）
                Message = "取引判定保留（有人判定）"
            Case "G42"											'暗証番号エラー
                Message = "暗証番号エラー"
            Case "G44"											'カード確認番号エラー
                Message = "カード確認番号エラー"
            Case "G45"											'カード確認番号エラー
                Message = "カード確認番号エラー"
            Case "G46"											'JIS2面情報エラー
                Message = "JIS2面情報エラー"
            Case "G54"											'1日利用回数金額オーバー
                Message = "1日利用回数金額オーバー"
            Case "G55"											'1日利用限度額オーバー
                Message = "1日利用限度額オーバー"
            Case "T03"											'クレジット(IC)でオンラインで許可となったが2ndGACで拒否となった
                Message = "クレジット(IC)でオンラインで許可となったが2ndGACで拒否となった"
            Case Else
                Message = "端末から印字されたレシートを確認して下さい"

        End Select

        Message = Message & String.Format(",センターエラーコード({0})", CenterResultCode)
        Return Message
    End Function

    Public Overrides Function GetSupportedPaymentMethods() As PaymentMethod()
        Return _Types
    End Function

    ''' <summary>
    ''' Asks the terminal to reprint through DirectIO. The reprinted data arrives in
    ''' OutputCompleteEvent under RePrint mode. After that, AuthNo, SlipNo, ChargeAmount and similar
    ''' properties read the reprinted receipt fields instead of live control values.
    ''' </summary>
    Public Overrides Sub RePrint()
        _PrintData = Nothing
        _SaleHistories = Nothing
        _resultCode = 0
        _resultCodeExtended = 0
        CanGetRecentPaymentMethod = True
        AuthorizeMode = Mode.RePrint

        _CAT.AsyncMode = True
        _CAT.TrainingMode = False
        _CAT.CurrentService = ServiceName
        Logger.WriteTrace(LOGNAME, "DirectIO:{0}({1})", "G_DIOM_REPRINT_TRADE", G_DIOM_REPRINT_TRADE)

        Dim ret As Integer = _CAT.DirectIO(G_DIOM_REPRINT_TRADE, 1, "")
        If ret <> OPOS_SUCCESS Then
            Logger.WriteTrace(LOGNAME, "Reprint Res:" & OposErrorMessage(ret, OPOS_SUCCESS))
            RaiseError(Me, New ErrorEventArgs With {.Code = ErrorCodeManager.GetCreditTerminalCode(ret.ToString), .IsFatal = True})
        End If
    End Sub

    Public Overrides Function GetReprintControl() As System.Windows.Controls.UserControl
        Return New J_MupsReprintControl()
    End Function

    ''' <summary>
    ''' Turns a daily log JSON file, read as Shift_JIS, into one report entry per payment method.
    ''' Record types choose which values element becomes _PrintData, so this overwrites the data the
    ''' properties read. Any exception is logged and the entries finished so far are returned, and
    ''' the reader is closed in Finally.
    ''' </summary>
    Private Function ReadDailyLog(file As String) As DataManager.CATSalesReportData()
        Dim list As New List(Of DataManager.CATSalesReportData)
        Dim json As New System.Web.Script.Serialization.JavaScriptSerializer
        Dim data As Dictionary(Of String, Object)
        Dim prdata As DataManager.CATSalesReportData
        Dim sr As System.IO.StreamReader = Nothing
        Try
            sr = New System.IO.StreamReader(file, System.Text.Encoding.GetEncoding("Shift_JIS"))
            Dim text As String = sr.ReadToEnd
            data = json.DeserializeObject(text)
            Dim printInfo As Dictionary(Of String, Object)
            Dim dataInfo As Dictionary(Of String, Object)
            Dim values As Array
            Dim types As Array
            Dim ReportType As Integer = 1

            Dim CollectStart As String
            Dim CollectEnd As String
            Dim coldata As DataManager.CATCollectData
            ' An empty CATParams setting means a single credit entry built from creditPrintInfo.
            If My.Settings.CATParams = "" Then
                prdata = New DataManager.CATSalesReportData
                prdata.PaymentType = PaymentMethod.CreditCard
                printInfo = data("OutputCompleteEvent")("DailyLog")("creditPrintInfo")("device")("value")
                values = printInfo("values")
                types = printInfo("type")
                ' R235 marks report type 1 and R227 type 2. When both are present, the later one
                ' in the array supplies _PrintData.
                For pos As Integer = 1 To types.Length
                    Dim type As String = types.GetValue(pos - 1).ToString
                    If type = "R235" Then
                        ReportType = 1
                        prdata.ReportType = ReportType
                        _PrintData = values.GetValue(pos - 1)
                        Continue For
                    End If
                    If type = "R227" Then
                        ReportType = 2
                        prdata.ReportType = ReportType
                        _PrintData = values.GetValue(pos - 1)
                    End If
                Next
                CollectStart = GetPrintValue("DR_DATE_FROM")
                ' Empty dates fall back to the current time. Non-empty ones must match yy/MM/dd
                ' HH:mm:ss exactly, or ParseExact throws and the rest of the read is abandoned in
                ' the catch.
                prdata.CollectStart = If(CollectStart = "", DateTime.Now, DateTime.ParseExact(CollectStart, "yy/MM/dd HH:mm:ss", Nothing))
                CollectEnd = GetPrintValue("DR_DATE_TO")
                prdata.CollectEnd = If(CollectEnd = "", DateTime.Now, DateTime.ParseExact(CollectEnd, "yy/MM/dd HH:mm:ss", Nothing))
                prdata.CollectDatas = New List(Of DataManager.CATCollectData)
                prdata.KidTableCount = 0

                values = _PrintData("list")
                For poskid As Integer = 1 To values.Length
                    dataInfo = values.GetValue(poskid - 1)
                    coldata = New DataManager.CATCollectData
                    ' CO_NAME holds a three-digit company number, one separator character and the
                    ' name, so "123 ABC" gives Kid 123 and CardName "ABC".
                    coldata.Kid = Integer.Parse(dataInfo("CO_NAME").ToString.Substring(0, 3))
                    coldata.CardName = dataInfo("CO_NAME").ToString.Substring(4)
                    coldata.SalesCount = Integer.Parse(dataInfo("C_SA_NUMBER").ToString)
                    ' Backslashes are removed and thousands separators are allowed, so "\12,345"
                    ' parses to 12345.
                    coldata.SalesTotal = Integer.Parse(dataInfo("C_SA_AMOUNT").ToString.Replace("\", ""), Globalization.NumberStyles.AllowThousands)
                    prdata.KidTableCount += 1
                    prdata.CollectDatas.Add(coldata)
                Next
                list.Add(prdata)
            Else
                ' MultiIF has no log section of its own and is skipped.
                For Each pm As PaymentMethod In _Types
                    If pm = PaymentMethod.MultiIF Then Continue For


                    prdata = New DataManager.CATSalesReportData
                    prdata.PaymentType = pm

                    ' Card services read R-type records. Credit and contactless EMV list
                    ' per-company totals, while debit and UnionPay produce one total row from
                    ' T_SA_NUMBER and T_SA_AMOUNT.
                    If (pm = PaymentMethod.CreditCard OrElse pm = PaymentMethod.DebitCard OrElse pm = PaymentMethod.UnionPay OrElse pm = PaymentMethod.ContactlessEmv) Then
                        Select Case pm
                            Case PaymentMethod.CreditCard
                                printInfo = data("OutputCompleteEvent")("DailyLog")("creditPrintInfo")("device")("value")
                            Case PaymentMethod.DebitCard
                                printInfo = data("OutputCompleteEvent")("DailyLog")("jdebitPrintInfo")("device")("value")
                            Case PaymentMethod.UnionPay
                                printInfo = data("OutputCompleteEvent")("DailyLog")("cupPrintInfo")("device")("value")
                            Case PaymentMethod.ContactlessEmv
                                printInfo = data("OutputCompleteEvent")("DailyLog")("nfcPrintInfo")("device")("value")
                            Case Else
                                printInfo = Nothing
                        End Select
                        values = printInfo("values")
                        types = printInfo("type")

                        For pos As Integer = 1 To types.Length
                            Dim type As String = types.GetValue(pos - 1).ToString
                            Select Case type
                                Case "R235", "R236", "R247", "R248", "RI21", "RI22", "RA70", "RA71"
                                    ReportType = 1
                                    prdata.ReportType = ReportType
                                    _PrintData = values.GetValue(pos - 1)
                                Case "R227", "R228", "R239", "R240", "RI11", "RI12", "RA40", "RA41"
                                    ReportType = 2
                                    prdata.ReportType = ReportType
                                    _PrintData = values.GetValue(pos - 1)
                                Case Else
                            End Select

                        Next

                        CollectStart = GetPrintValue("DR_DATE_FROM")
                        prdata.CollectStart = If(CollectStart = "", DateTime.Now, DateTime.ParseExact(CollectStart, "yy/MM/dd HH:mm:ss", Nothing))
                        CollectEnd = GetPrintValue("DR_DATE_TO")
                        prdata.CollectEnd = If(CollectEnd = "", DateTime.Now, DateTime.ParseExact(CollectEnd, "yy/MM/dd HH:mm:ss", Nothing))
                        prdata.CollectDatas = New List(Of DataManager.CATCollectData)
                        prdata.KidTableCount = 0

                        If (pm = PaymentMethod.CreditCard OrElse pm = PaymentMethod.ContactlessEmv) Then
                            values = _PrintData("list")
                            For poskid As Integer = 1 To values.Length
                                dataInfo = values.GetValue(poskid - 1)
                                coldata = New DataManager.CATCollectData
                                coldata.Kid = Integer.Parse(dataInfo("CO_NAME").ToString.Substring(0, 3))
                                coldata.CardName = dataInfo("CO_NAME").ToString.Substring(4)
                                coldata.SalesCount = Integer.Parse(dataInfo("C_SA_NUMBER").ToString)
                                coldata.SalesTotal = Integer.Parse(dataInfo("C_SA_AMOUNT").ToString.Replace("\", ""), Globalization.NumberStyles.AllowThousands)
                                prdata.KidTableCount += 1
                                prdata.CollectDatas.Add(coldata)
                            Next
                        Else
                            coldata = New DataManager.CATCollectData
                            coldata.Kid = 0
                            coldata.CardName = "支払"
                            coldata.SalesCount = Integer.Parse(GetPrintValue("T_SA_NUMBER").ToString)
                            coldata.SalesTotal = Integer.Parse(GetPrintValue("T_SA_AMOUNT").ToString.Replace("\", ""), Globalization.NumberStyles.AllowThousands)
                            prdata.CollectDatas.Add(coldata)
                        End If

                    Else
                        ' E-money sections use E201 to E206 records with termFrom and termTo
                        ' dates. ReportType is not recomputed here, so the entry takes the value
                        ' last set by an earlier card method in this loop, or 1 if none ran.
                        Select Case pm
                            Case PaymentMethod.QuicPay
                                printInfo = data("OutputCompleteEvent")("DailyLog")("QUICPayPrintInfo")("device")("value")
                            Case PaymentMethod.ID
                                printInfo = data("OutputCompleteEvent")("DailyLog")("iDPrintInfo")("device")("value")
                            Case PaymentMethod.TransitIC
                                printInfo = data("OutputCompleteEvent")("DailyLog")("SuicaPrintInfo")("device")("value")
                            Case PaymentMethod.Edy
                                printInfo = data("OutputCompleteEvent")("DailyLog")("EdyPrintInfo")("device")("value")
                            Case PaymentMethod.Waon
                                printInfo = data("OutputCompleteEvent")("DailyLog")("WAONPrintInfo")("device")("value")
                            Case PaymentMethod.Nanaco
                                printInfo = data("OutputCompleteEvent")("DailyLog")("nanacoPrintInfo")("device")("value")
                            Case Else
                                printInfo = Nothing
                        End Select
                        values = printInfo("values")
                        types = printInfo("type")

                        For pos As Integer = 1 To types.Length
                            Dim type As String = types.GetValue(pos - 1).ToString

                            If type = "E201" OrElse type = "E202" OrElse type = "E203" OrElse type = "E204" OrElse type = "E205" OrElse type = "E206" Then
                                prdata.ReportType = ReportType
                                _PrintData = values.GetValue(pos - 1)
                            End If
                        Next

                        CollectStart = GetPrintValue("termFrom")
                        prdata.CollectStart = If(CollectStart = "", DateTime.Now, DateTime.ParseExact(CollectStart, "yy/MM/dd HH:mm:ss", Nothing))
                        CollectEnd = GetPrintValue("termTo")
                        prdata.CollectEnd = If(CollectEnd = "", DateTime.Now, DateTime.ParseExact(CollectEnd, "yy/MM/dd HH:mm:ss", Nothing))
                        prdata.CollectDatas = New List(Of DataManager.CATCollectData)
                        ' ID keeps its totals under summary.sale with compCount and incompCount
                        ' keys, and the other services use discharge-prefixed keys. Both produce a
                        ' paid row and an unpaid row, hence KidTableCount 2.
                        If pm = PaymentMethod.ID Then
                            _PrintData = _PrintData("summary")("sale")

                            coldata = New DataManager.CATCollectData
                            coldata.Kid = 0
                            coldata.CardName = "支払"
                            coldata.SalesCount = Integer.Parse(GetPrintValue("compCount").ToString)
                            coldata.SalesTotal = Integer.Parse(GetPrintValue("compAmount").ToString.Replace("\", ""), Globalization.NumberStyles.AllowThousands)
                            prdata.CollectDatas.Add(coldata)

                            coldata = New DataManager.CATCollectData
                            coldata.Kid = 0
                            coldata.CardName = "支払未了"
                            coldata.SalesCount = Integer.Parse(GetPrintValue("incompCount").ToString)
                            coldata.SalesTotal = Integer.Parse(GetPrintValue("incompAmount").ToString.Replace("\", ""), Globalization.NumberStyles.AllowThousands)
                            prdata.CollectDatas.Add(coldata)
                        Else
                            coldata = New DataManager.CATCollectData
                            coldata.Kid = 0
                            coldata.CardName = "支払"
                            coldata.SalesCount = Integer.Parse(GetPrintValue("dischargeCompCount").ToString)
                            coldata.SalesTotal = Integer.Parse(GetPrintValue("dischargeCompAmount").ToString.Replace("\", ""), Globalization.NumberStyles.AllowThousands)
                            prdata.CollectDatas.Add(coldata)

                            coldata = New DataManager.CATCollectData
                            coldata.Kid = 0
                            coldata.CardName = "支払未了"
                            coldata.SalesCount = Integer.Parse(GetPrintValue("dischargeIncompCount").ToString)
                            coldata.SalesTotal = Integer.Parse(GetPrintValue("dischargeIncompAmount").ToString.Replace("\", ""), Globalization.NumberStyles.AllowThousands)
                            prdata.CollectDatas.Add(coldata)
                        End If
                        prdata.KidTableCount = 2
                    End If

                    list.Add(prdata)

                Next
            End If

        Catch ex As Exception
            Logger.WriteTrace(LOGNAME, "AccessDailyLog :{0}", ex.Message)

        Finally
            If sr IsNot Nothing Then
                sr.Close()
            End If
        End Try

        Return list.ToArray()
    End Function

    ''' <summary>
    ''' param is the path of a saved daily log file, which is parsed and then sent to the printer.
    ''' </summary>
    Public Overrides Sub RePrintCreditReport(param As Object)
        DeviceManager.GetPrinter.CATPrintSalesReport(ReadDailyLog(CStr(param)), False)
    End Sub

    ''' <summary>
    ''' Returns True when the code appears in ContactHelpDesk.
    ''' </summary>
    Public Overrides Function GetContactHelpDesc(code As Integer) As Boolean
        Return ContactHelpDesk.Any(Function(x) x = code)
    End Function

End Class
