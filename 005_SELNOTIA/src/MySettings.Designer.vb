Option Strict On
Option Explicit On


Namespace My
Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("10")> _
    Public Property CompletedWindowTimeout() As Integer
        Get
            Return CType(Me("CompletedWindowTimeout"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("CompletedWindowTimeout") = value
        End Set
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("IMU")> _
    Public ReadOnly Property ReceiptPrinter() As String
        Get
            Return CType(Me("ReceiptPrinter"), String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("None")> _
    Public ReadOnly Property Scanner() As String
        Get
            Return CType(Me("Scanner"), String)
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("333")> _
    Public Property CreditItemCode() As Integer
        Get
            Return CType(Me("CreditItemCode"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("CreditItemCode") = value
        End Set
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public ReadOnly Property PrintGateCheckCode() As Boolean
        Get
            Return CType(Me("PrintGateCheckCode"), Boolean)
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnNearEmpty10Threshold() As Integer
        Get
            Return CType(Me("MoneyWarnNearEmpty10Threshold"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnNearEmpty10Threshold") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnNearEmpty50Threshold() As Integer
        Get
            Return CType(Me("MoneyWarnNearEmpty50Threshold"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnNearEmpty50Threshold") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnNearEmpty100Threshold() As Integer
        Get
            Return CType(Me("MoneyWarnNearEmpty100Threshold"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnNearEmpty100Threshold") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnNearEmpty500Threshold() As Integer
        Get
            Return CType(Me("MoneyWarnNearEmpty500Threshold"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnNearEmpty500Threshold") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnNearEmpty1000Threshold() As Integer
        Get
            Return CType(Me("MoneyWarnNearEmpty1000Threshold"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnNearEmpty1000Threshold") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnNearEmpty2000Threshold() As Integer
        Get
            Return CType(Me("MoneyWarnNearEmpty2000Threshold"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnNearEmpty2000Threshold") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnNearEmpty5000Threshold() As Integer
        Get
            Return CType(Me("MoneyWarnNearEmpty5000Threshold"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnNearEmpty5000Threshold") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnNearEmpty10000Threshold() As Integer
        Get
            Return CType(Me("MoneyWarnNearEmpty10000Threshold"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnNearEmpty10000Threshold") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnNearFull10Threshold() As Integer
        Get
            Return CType(Me("MoneyWarnNearFull10Threshold"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnNearFull10Threshold") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnNearFull50Threshold() As Integer
        Get
            Return CType(Me("MoneyWarnNearFull50Threshold"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnNearFull50Threshold") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnNearFull100Threshold() As Integer
        Get
            Return CType(Me("MoneyWarnNearFull100Threshold"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnNearFull100Threshold") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnNearFull500Threshold() As Integer
        Get
            Return CType(Me("MoneyWarnNearFull500Threshold"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnNearFull500Threshold") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnNearFull1000Threshold() As Integer
        Get
            Return CType(Me("MoneyWarnNearFull1000Threshold"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnNearFull1000Threshold") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnNearFull2000Threshold() As Integer
        Get
            Return CType(Me("MoneyWarnNearFull2000Threshold"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnNearFull2000Threshold") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnNearFull5000Threshold() As Integer
        Get
            Return CType(Me("MoneyWarnNearFull5000Threshold"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnNearFull5000Threshold") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnNearFull10000Threshold() As Integer
        Get
            Return CType(Me("MoneyWarnNearFull10000Threshold"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnNearFull10000Threshold") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property SuspendOnNearEmpty() As Boolean
        Get
            Return CType(Me("SuspendOnNearEmpty"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("SuspendOnNearEmpty") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property EnableI18N() As Boolean
        Get
            Return CType(Me("EnableI18N"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("EnableI18N") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public Property EnableCornerCommand() As Boolean
        Get
            Return CType(Me("EnableCornerCommand"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("EnableCornerCommand") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnStop1() As Integer
        Get
            Return CType(Me("MoneyWarnStop1"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnStop1") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnStop5() As Integer
        Get
            Return CType(Me("MoneyWarnStop5"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnStop5") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnStop10() As Integer
        Get
            Return CType(Me("MoneyWarnStop10"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnStop10") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnStop50() As Integer
        Get
            Return CType(Me("MoneyWarnStop50"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnStop50") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnStop100() As Integer
        Get
            Return CType(Me("MoneyWarnStop100"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnStop100") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnStop500() As Integer
        Get
            Return CType(Me("MoneyWarnStop500"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnStop500") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnStop1000() As Integer
        Get
            Return CType(Me("MoneyWarnStop1000"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnStop1000") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnStop2000() As Integer
        Get
            Return CType(Me("MoneyWarnStop2000"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnStop2000") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnStop5000() As Integer
        Get
            Return CType(Me("MoneyWarnStop5000"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnStop5000") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnStop10000() As Integer
        Get
            Return CType(Me("MoneyWarnStop10000"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnStop10000") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public Property AutoPrintReceipt() As Boolean
        Get
            Return CType(Me("AutoPrintReceipt"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("AutoPrintReceipt") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("06:00")> _
    Public Property DateChangeTime() As String
        Get
            Return CType(Me("DateChangeTime"), String)
        End Get
        Set(ByVal value As String)
            Me("DateChangeTime") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("印紙税申告納\n付につき　芝\n税務署承認済")> _
    Public Property StampDutyFormat() As String
        Get
            Return CType(Me("StampDutyFormat"), String)
        End Get
        Set(ByVal value As String)
            Me("StampDutyFormat") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("999999")> _
    Public Property StampDutyThreshold() As Integer
        Get
            Return CType(Me("StampDutyThreshold"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("StampDutyThreshold") = value
        End Set
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public ReadOnly Property ReceiptPrinterParams() As String
        Get
            Return CType(Me("ReceiptPrinterParams"), String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public ReadOnly Property ScannerParams() As String
        Get
            Return CType(Me("ScannerParams"), String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("S1000")> _
    Public ReadOnly Property MoneyUnitParams() As String
        Get
            Return CType(Me("MoneyUnitParams"), String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("None")> _
    Public ReadOnly Property StatusDisplay() As String
        Get
            Return CType(Me("StatusDisplay"), String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("PORT=10001,ADDR=192.168.1.199")> _
    Public ReadOnly Property StatusDisplayParams() As String
        Get
            Return CType(Me("StatusDisplayParams"), String)
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public Property PrintStampDutyMarking() As Boolean
        Get
            Return CType(Me("PrintStampDutyMarking"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("PrintStampDutyMarking") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property TerminalID() As Integer
        Get
            Return CType(Me("TerminalID"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("TerminalID") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property Open24Hrs() As Boolean
        Get
            Return CType(Me("Open24Hrs"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("Open24Hrs") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property EnableCheckWindow() As Boolean
        Get
            Return CType(Me("EnableCheckWindow"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("EnableCheckWindow") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public Property RequireCheckDigit() As Boolean
        Get
            Return CType(Me("RequireCheckDigit"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("RequireCheckDigit") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property CashAutoFinish() As Boolean
        Get
            Return CType(Me("CashAutoFinish"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("CashAutoFinish") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("None")> _
    Public Property CollectDefault() As String
        Get
            Return CType(Me("CollectDefault"), String)
        End Get
        Set(ByVal value As String)
            Me("CollectDefault") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyKeepAmount() As Integer
        Get
            Return CType(Me("MoneyKeepAmount"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyKeepAmount") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyKeep10000() As Integer
        Get
            Return CType(Me("MoneyKeep10000"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyKeep10000") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyKeep5000() As Integer
        Get
            Return CType(Me("MoneyKeep5000"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyKeep5000") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyKeep2000() As Integer
        Get
            Return CType(Me("MoneyKeep2000"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyKeep2000") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyKeep1000() As Integer
        Get
            Return CType(Me("MoneyKeep1000"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyKeep1000") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyKeep500() As Integer
        Get
            Return CType(Me("MoneyKeep500"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyKeep500") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyKeep100() As Integer
        Get
            Return CType(Me("MoneyKeep100"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyKeep100") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyKeep50() As Integer
        Get
            Return CType(Me("MoneyKeep50"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyKeep50") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyKeep10() As Integer
        Get
            Return CType(Me("MoneyKeep10"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyKeep10") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyKeep5() As Integer
        Get
            Return CType(Me("MoneyKeep5"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyKeep5") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyKeep1() As Integer
        Get
            Return CType(Me("MoneyKeep1"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyKeep1") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnNearEmpty1Threshold() As Integer
        Get
            Return CType(Me("MoneyWarnNearEmpty1Threshold"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnNearEmpty1Threshold") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnNearEmpty5Threshold() As Integer
        Get
            Return CType(Me("MoneyWarnNearEmpty5Threshold"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnNearEmpty5Threshold") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnNearFull1Threshold() As Integer
        Get
            Return CType(Me("MoneyWarnNearFull1Threshold"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnNearFull1Threshold") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnNearFull5Threshold() As Integer
        Get
            Return CType(Me("MoneyWarnNearFull5Threshold"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnNearFull5Threshold") = value
        End Set
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public ReadOnly Property UseCheckIn() As Boolean
        Get
            Return CType(Me("UseCheckIn"), Boolean)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public ReadOnly Property UseCheckOut() As Boolean
        Get
            Return CType(Me("UseCheckOut"), Boolean)
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property ShopName() As String
        Get
            Return CType(Me("ShopName"), String)
        End Get
        Set(ByVal value As String)
            Me("ShopName") = value
        End Set
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Glory")> _
    Public ReadOnly Property MoneyUnit() As String
        Get
            Return CType(Me("MoneyUnit"), String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Panasonic")> _
    Public ReadOnly Property CAT() As String
        Get
            Return CType(Me("CAT"), String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public ReadOnly Property EnableExchange() As Boolean
        Get
            Return CType(Me("EnableExchange"), Boolean)
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property EnableTestMode() As Boolean
        Get
            Return CType(Me("EnableTestMode"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("EnableTestMode") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property ClosingPassword() As String
        Get
            Return CType(Me("ClosingPassword"), String)
        End Get
        Set(ByVal value As String)
            Me("ClosingPassword") = value
        End Set
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public ReadOnly Property UseMaintenanceCode() As Boolean
        Get
            Return CType(Me("UseMaintenanceCode"), Boolean)
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property CreditUpperLimit() As Integer
        Get
            Return CType(Me("CreditUpperLimit"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("CreditUpperLimit") = value
        End Set
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public ReadOnly Property ICReaderParams() As String
        Get
            Return CType(Me("ICReaderParams"), String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("None")> _
    Public ReadOnly Property ICReader() As String
        Get
            Return CType(Me("ICReader"), String)
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property UseDiscountButton() As Boolean
        Get
            Return CType(Me("UseDiscountButton"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("UseDiscountButton") = value
        End Set
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public ReadOnly Property EnableAddGuest() As Boolean
        Get
            Return CType(Me("EnableAddGuest"), Boolean)
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property DisableClosing() As Boolean
        Get
            Return CType(Me("DisableClosing"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("DisableClosing") = value
        End Set
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public ReadOnly Property EnableReadValue() As Boolean
        Get
            Return CType(Me("EnableReadValue"), Boolean)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("YOUR_IC_KEY")> _
    Public ReadOnly Property ICKey() As String
        Get
            Return CType(Me("ICKey"), String)
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property SkipZeroPayment() As Boolean
        Get
            Return CType(Me("SkipZeroPayment"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("SkipZeroPayment") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property PrintGateTickets() As Boolean
        Get
            Return CType(Me("PrintGateTickets"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("PrintGateTickets") = value
        End Set
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public ReadOnly Property GateHostAddress() As String
        Get
            Return CType(Me("GateHostAddress"), String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public ReadOnly Property DisableBarcodeCheckout() As Boolean
        Get
            Return CType(Me("DisableBarcodeCheckout"), Boolean)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public ReadOnly Property SkipRoomSelect() As Boolean
        Get
            Return CType(Me("SkipRoomSelect"), Boolean)
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("80")> _
    Public Property NonOperationTimeout() As Integer
        Get
            Return CType(Me("NonOperationTimeout"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("NonOperationTimeout") = value
        End Set
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public ReadOnly Property InputMemberAtFirst() As Boolean
        Get
            Return CType(Me("InputMemberAtFirst"), Boolean)
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property _IsUpgrade() As Boolean
        Get
            Return CType(Me("_IsUpgrade"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("_IsUpgrade") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0030")> _
    Public Property BookingMargin() As String
        Get
            Return CType(Me("BookingMargin"), String)
        End Get
        Set(ByVal value As String)
            Me("BookingMargin") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0030")> _
    Public Property BookingLeaveMargin() As String
        Get
            Return CType(Me("BookingLeaveMargin"), String)
        End Get
        Set(ByVal value As String)
            Me("BookingLeaveMargin") = value
        End Set
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public ReadOnly Property ChooseInputOption() As Boolean
        Get
            Return CType(Me("ChooseInputOption"), Boolean)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public ReadOnly Property SelectBusinessType() As Boolean
        Get
            Return CType(Me("SelectBusinessType"), Boolean)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public ReadOnly Property HideProgressRing() As Boolean
        Get
            Return CType(Me("HideProgressRing"), Boolean)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Dynamics")> _
    Public ReadOnly Property NONPLURePaymentParams() As String
        Get
            Return CType(Me("NONPLURePaymentParams"), String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public ReadOnly Property NONPLURePayment() As Boolean
        Get
            Return CType(Me("NONPLURePayment"), Boolean)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("6")> _
    Public ReadOnly Property NonPLUPriceDigits() As String
        Get
            Return CType(Me("NonPLUPriceDigits"), String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("ISPRICE")> _
    Public ReadOnly Property NonPLUParams() As String
        Get
            Return CType(Me("NonPLUParams"), String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("4")> _
    Public ReadOnly Property NonPLUCodeDigits() As String
        Get
            Return CType(Me("NonPLUCodeDigits"), String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("料金")> _
    Public ReadOnly Property StandAlonePrintingFeeMassage() As String
        Get
            Return CType(Me("StandAlonePrintingFeeMassage"), String)
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property ReceiptHeaderMessages() As String
        Get
            Return CType(Me("ReceiptHeaderMessages"), String)
        End Get
        Set(ByVal value As String)
            Me("ReceiptHeaderMessages") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property ReceiptFooterMessages() As String
        Get
            Return CType(Me("ReceiptFooterMessages"), String)
        End Get
        Set(ByVal value As String)
            Me("ReceiptFooterMessages") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property ReceiptAd2Messages() As String
        Get
            Return CType(Me("ReceiptAd2Messages"), String)
        End Get
        Set(ByVal value As String)
            Me("ReceiptAd2Messages") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property ReceiptAd1Messages() As String
        Get
            Return CType(Me("ReceiptAd1Messages"), String)
        End Get
        Set(ByVal value As String)
            Me("ReceiptAd1Messages") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property ReceiptAd3Messages() As String
        Get
            Return CType(Me("ReceiptAd3Messages"), String)
        End Get
        Set(ByVal value As String)
            Me("ReceiptAd3Messages") = value
        End Set
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public ReadOnly Property ReadValueButtonToChoosePaymentWindow() As Boolean
        Get
            Return CType(Me("ReadValueButtonToChoosePaymentWindow"), Boolean)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public ReadOnly Property NumberOfGuestBigSize() As Boolean
        Get
            Return CType(Me("NumberOfGuestBigSize"), Boolean)
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property HiddenType() As String
        Get
            Return CType(Me("HiddenType"), String)
        End Get
        Set(ByVal value As String)
            Me("HiddenType") = value
        End Set
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public ReadOnly Property HighlightRoomNameBType() As String
        Get
            Return CType(Me("HighlightRoomNameBType"), String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public ReadOnly Property TypeViewButtonDisable() As Boolean
        Get
            Return CType(Me("TypeViewButtonDisable"), Boolean)
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("180")> _
    Public Property CINonOperationTimeout() As Integer
        Get
            Return CType(Me("CINonOperationTimeout"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("CINonOperationTimeout") = value
        End Set
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public ReadOnly Property ApplyDiscountSingle() As Boolean
        Get
            Return CType(Me("ApplyDiscountSingle"), Boolean)
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property PrintZeroYenReceipt() As Boolean
        Get
            Return CType(Me("PrintZeroYenReceipt"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("PrintZeroYenReceipt") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property PrintGateTicketFirst() As Boolean
        Get
            Return CType(Me("PrintGateTicketFirst"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("PrintGateTicketFirst") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property ShowReceiptCounts() As Boolean
        Get
            Return CType(Me("ShowReceiptCounts"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("ShowReceiptCounts") = value
        End Set
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public ReadOnly Property NonDiscountFromID() As Boolean
        Get
            Return CType(Me("NonDiscountFromID"), Boolean)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public ReadOnly Property CATHelpDesc() As String
        Get
            Return CType(Me("CATHelpDesc"), String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public ReadOnly Property CATTerminalNo() As String
        Get
            Return CType(Me("CATTerminalNo"), String)
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("30")> _
    Public Property ReceiptButtonTimeout() As Integer
        Get
            Return CType(Me("ReceiptButtonTimeout"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("ReceiptButtonTimeout") = value
        End Set
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("6")> _
    Public ReadOnly Property GCATCOMMPort() As Integer
        Get
            Return CType(Me("GCATCOMMPort"), Integer)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public ReadOnly Property GCATCOMMHW() As Integer
        Get
            Return CType(Me("GCATCOMMHW"), Integer)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public ReadOnly Property EnableCarryover() As Boolean
        Get
            Return CType(Me("EnableCarryover"), Boolean)
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnStopFull10000() As Integer
        Get
            Return CType(Me("MoneyWarnStopFull10000"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnStopFull10000") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnStopFull5000() As Integer
        Get
            Return CType(Me("MoneyWarnStopFull5000"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnStopFull5000") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnStopFull2000() As Integer
        Get
            Return CType(Me("MoneyWarnStopFull2000"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnStopFull2000") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnStopFull1000() As Integer
        Get
            Return CType(Me("MoneyWarnStopFull1000"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnStopFull1000") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnStopFull500() As Integer
        Get
            Return CType(Me("MoneyWarnStopFull500"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnStopFull500") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnStopFull100() As Integer
        Get
            Return CType(Me("MoneyWarnStopFull100"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnStopFull100") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnStopFull50() As Integer
        Get
            Return CType(Me("MoneyWarnStopFull50"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnStopFull50") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnStopFull10() As Integer
        Get
            Return CType(Me("MoneyWarnStopFull10"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnStopFull10") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnStopFull5() As Integer
        Get
            Return CType(Me("MoneyWarnStopFull5"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnStopFull5") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyWarnStopFull1() As Integer
        Get
            Return CType(Me("MoneyWarnStopFull1"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyWarnStopFull1") = value
        End Set
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("MineRel")> _
    Public ReadOnly Property MobilePayment() As String
        Get
            Return CType(Me("MobilePayment"), String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("PayPay,DPayment,RakutenPay,AuPay,Merpay,YuchoPay,Alipay,WeChatPay")> _
    Public ReadOnly Property MobilePaymentParams() As String
        Get
            Return CType(Me("MobilePaymentParams"), String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("Credit,EMVCL,UnionPay,Waon,Suica,ID,Edy,QuicPay,Nanaco")> _
    Public ReadOnly Property CATParams() As String
        Get
            Return CType(Me("CATParams"), String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("KARAOKE")> _
    Public ReadOnly Property SystemType() As String
        Get
            Return CType(Me("SystemType"), String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public ReadOnly Property S1000_Increase100enCapacity() As Boolean
        Get
            Return CType(Me("S1000_Increase100enCapacity"), Boolean)
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyLinkedResidualAmount() As Integer
        Get
            Return CType(Me("MoneyLinkedResidualAmount"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyLinkedResidualAmount") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyLinkedResidualThreshold10000() As Integer
        Get
            Return CType(Me("MoneyLinkedResidualThreshold10000"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyLinkedResidualThreshold10000") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyLinkedResidualThreshold5000() As Integer
        Get
            Return CType(Me("MoneyLinkedResidualThreshold5000"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyLinkedResidualThreshold5000") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyLinkedResidualThreshold1000() As Integer
        Get
            Return CType(Me("MoneyLinkedResidualThreshold1000"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyLinkedResidualThreshold1000") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyLinkedResidualThreshold500() As Integer
        Get
            Return CType(Me("MoneyLinkedResidualThreshold500"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyLinkedResidualThreshold500") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyLinkedResidualThreshold100() As Integer
        Get
            Return CType(Me("MoneyLinkedResidualThreshold100"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyLinkedResidualThreshold100") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyLinkedResidualThreshold50() As Integer
        Get
            Return CType(Me("MoneyLinkedResidualThreshold50"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyLinkedResidualThreshold50") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyLinkedResidualThreshold10() As Integer
        Get
            Return CType(Me("MoneyLinkedResidualThreshold10"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyLinkedResidualThreshold10") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyLinkedResidualThreshold5() As Integer
        Get
            Return CType(Me("MoneyLinkedResidualThreshold5"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyLinkedResidualThreshold5") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("0")> _
    Public Property MoneyLinkedResidualThreshold1() As Integer
        Get
            Return CType(Me("MoneyLinkedResidualThreshold1"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyLinkedResidualThreshold1") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("9")> _
    Public Property MoneyLinkedResidualPriority10000() As Integer
        Get
            Return CType(Me("MoneyLinkedResidualPriority10000"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyLinkedResidualPriority10000") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("8")> _
    Public Property MoneyLinkedResidualPriority5000() As Integer
        Get
            Return CType(Me("MoneyLinkedResidualPriority5000"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyLinkedResidualPriority5000") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("7")> _
    Public Property MoneyLinkedResidualPriority1000() As Integer
        Get
            Return CType(Me("MoneyLinkedResidualPriority1000"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyLinkedResidualPriority1000") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("6")> _
    Public Property MoneyLinkedResidualPriority500() As Integer
        Get
            Return CType(Me("MoneyLinkedResidualPriority500"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyLinkedResidualPriority500") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("2")> _
    Public Property MoneyLinkedResidualPriority100() As Integer
        Get
            Return CType(Me("MoneyLinkedResidualPriority100"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyLinkedResidualPriority100") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("4")> _
    Public Property MoneyLinkedResidualPriority50() As Integer
        Get
            Return CType(Me("MoneyLinkedResidualPriority50"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyLinkedResidualPriority50") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("1")> _
    Public Property MoneyLinkedResidualPriority10() As Integer
        Get
            Return CType(Me("MoneyLinkedResidualPriority10"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyLinkedResidualPriority10") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("5")> _
    Public Property MoneyLinkedResidualPriority5() As Integer
        Get
            Return CType(Me("MoneyLinkedResidualPriority5"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyLinkedResidualPriority5") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("3")> _
    Public Property MoneyLinkedResidualPriority1() As Integer
        Get
            Return CType(Me("MoneyLinkedResidualPriority1"), Integer)
        End Get
        Set(ByVal value As Integer)
            Me("MoneyLinkedResidualPriority1") = value
        End Set
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("https://self-web.stg.kiosk-host.example/?shopNumberId=988")> _
    Public ReadOnly Property CheckInUrl() As String
        Get
            Return CType(Me("CheckInUrl"), String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("https://self-web.stg.kiosk-host.example/?shopNumberId=988&type=join")> _
    Public ReadOnly Property JoinUrl() As String
        Get
            Return CType(Me("JoinUrl"), String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("https://self-web.stg.kiosk-host.example/?shopNumberId=988&type=leave")> _
    Public ReadOnly Property LeaveUrl() As String
        Get
            Return CType(Me("LeaveUrl"), String)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public ReadOnly Property UseJoin() As Boolean
        Get
            Return CType(Me("UseJoin"), Boolean)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public ReadOnly Property UseLeave() As Boolean
        Get
            Return CType(Me("UseLeave"), Boolean)
        End Get
    End Property

    <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8080")> _
    Public ReadOnly Property PosUrl() As String
        Get
            Return CType(Me("PosUrl"), String)
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property EnableZeroPayment() As Boolean
        Get
            Return CType(Me("EnableZeroPayment"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("EnableZeroPayment") = value
        End Set
    End Property
End Class
End Namespace
