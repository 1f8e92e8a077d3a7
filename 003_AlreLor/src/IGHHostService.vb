Imports System.ServiceModel

Namespace Global.CounterHost

    ''' <summary>
    ''' カウンター端末向けサービス (AlreLorService が実装する)
    ''' </summary>
    <ServiceContract()> _
    Public Interface IGHHostService

        ''' <summary>
        ''' No OperationContract here has a Name, so each method name is part of the wire action
        ''' that clients call.
        ''' </summary>
        <OperationContract()> _
        Function CheckCoupon(ByVal info As CouponInfo) As CouponResult

        <OperationContract()> _
        Function Checkin(ByVal info As CheckinInfo) As CheckinResult

        ''' <summary>
        ''' GetCurrentTime takes no input and returns the host's Date.
        ''' </summary>
        <OperationContract()> _
        Function GetCurrentTime() As Date

        <OperationContract()> _
        Function GetRoomInfo(ByVal info As RoomInfo) As RoomInfoList

        <OperationContract()> _
        Function GetItem(ByVal info As ItemInfo) As ItemResult

        ''' <summary>
        ''' VersionInfo has no data members, so this reply carries no fields.
        ''' </summary>
        <OperationContract()> _
        Function GetVersion() As VersionInfo

    End Interface

End Namespace
