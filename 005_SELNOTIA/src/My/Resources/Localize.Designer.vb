Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class Localize
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("SELNOTIA.Localize", GetType(Localize).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property AddGuest_AlreadyAdded() As String
            Get
                Return ResourceManager.GetString("AddGuest_AlreadyAdded", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AddGuest_Inquiring() As String
            Get
                Return ResourceManager.GetString("AddGuest_Inquiring", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AddGuest_Invalid() As String
            Get
                Return ResourceManager.GetString("AddGuest_Invalid", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AddGuest_Locked() As String
            Get
                Return ResourceManager.GetString("AddGuest_Locked", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AddGuest_ReachedLimit() As String
            Get
                Return ResourceManager.GetString("AddGuest_ReachedLimit", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AddGuest_ReadNG() As String
            Get
                Return ResourceManager.GetString("AddGuest_ReadNG", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AddGuest_TryAgain() As String
            Get
                Return ResourceManager.GetString("AddGuest_TryAgain", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BackButton_Content() As String
            Get
                Return ResourceManager.GetString("BackButton_Content", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CallStaff_Content() As String
            Get
                Return ResourceManager.GetString("CallStaff_Content", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CI_MemberNG() As String
            Get
                Return ResourceManager.GetString("CI_MemberNG", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CI_MemberNGTime() As String
            Get
                Return ResourceManager.GetString("CI_MemberNGTime", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CI_Wait() As String
            Get
                Return ResourceManager.GetString("CI_Wait", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CIReceipt_CheckoutTime() As String
            Get
                Return ResourceManager.GetString("CIReceipt_CheckoutTime", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CIReceipt_CheckoutTimeValue() As String
            Get
                Return ResourceManager.GetString("CIReceipt_CheckoutTimeValue", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CIReceipt_NumGuests() As String
            Get
                Return ResourceManager.GetString("CIReceipt_NumGuests", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CIReceipt_NumGuestsValue() As String
            Get
                Return ResourceManager.GetString("CIReceipt_NumGuestsValue", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CIReceipt_Room() As String
            Get
                Return ResourceManager.GetString("CIReceipt_Room", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CIReceipt_StayingTime() As String
            Get
                Return ResourceManager.GetString("CIReceipt_StayingTime", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CIReceipt_StayingTimeValue() As String
            Get
                Return ResourceManager.GetString("CIReceipt_StayingTimeValue", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CIReceipt_Title() As String
            Get
                Return ResourceManager.GetString("CIReceipt_Title", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CIRoom_Inquiring() As String
            Get
                Return ResourceManager.GetString("CIRoom_Inquiring", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CIRoom_NoRoom() As String
            Get
                Return ResourceManager.GetString("CIRoom_NoRoom", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CIRoomMap_Inquiring() As String
            Get
                Return ResourceManager.GetString("CIRoomMap_Inquiring", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Coupon_AlreadyUsed() As String
            Get
                Return ResourceManager.GetString("Coupon_AlreadyUsed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Coupon_Checking() As String
            Get
                Return ResourceManager.GetString("Coupon_Checking", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Coupon_DateNG() As String
            Get
                Return ResourceManager.GetString("Coupon_DateNG", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Coupon_Invalid() As String
            Get
                Return ResourceManager.GetString("Coupon_Invalid", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Coupon_TimeNG() As String
            Get
                Return ResourceManager.GetString("Coupon_TimeNG", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MoneyExchange() As String
            Get
                Return ResourceManager.GetString("MoneyExchange", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Number_Of_Receipts() As String
            Get
                Return ResourceManager.GetString("Number_Of_Receipts", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Payment_CurrentPoint() As String
            Get
                Return ResourceManager.GetString("Payment_CurrentPoint", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Payment_CurrentPointShort() As String
            Get
                Return ResourceManager.GetString("Payment_CurrentPointShort", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Payment_TaxAmount() As String
            Get
                Return ResourceManager.GetString("Payment_TaxAmount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Receipt_AdmissionFee() As String
            Get
                Return ResourceManager.GetString("Receipt_AdmissionFee", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Receipt_Cash() As String
            Get
                Return ResourceManager.GetString("Receipt_Cash", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Receipt_Change() As String
            Get
                Return ResourceManager.GetString("Receipt_Change", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Receipt_Credit() As String
            Get
                Return ResourceManager.GetString("Receipt_Credit", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Receipt_DateAndSlipNo() As String
            Get
                Return ResourceManager.GetString("Receipt_DateAndSlipNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Receipt_FooterMessage1() As String
            Get
                Return ResourceManager.GetString("Receipt_FooterMessage1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Receipt_FooterMessage2() As String
            Get
                Return ResourceManager.GetString("Receipt_FooterMessage2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Receipt_InOutStay() As String
            Get
                Return ResourceManager.GetString("Receipt_InOutStay", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Receipt_InOutStayShort() As String
            Get
                Return ResourceManager.GetString("Receipt_InOutStayShort", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Receipt_PointBalance() As String
            Get
                Return ResourceManager.GetString("Receipt_PointBalance", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Receipt_PointGain() As String
            Get
                Return ResourceManager.GetString("Receipt_PointGain", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Receipt_PointUse() As String
            Get
                Return ResourceManager.GetString("Receipt_PointUse", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Receipt_RoomCharge() As String
            Get
                Return ResourceManager.GetString("Receipt_RoomCharge", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Receipt_Tax() As String
            Get
                Return ResourceManager.GetString("Receipt_Tax", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Receipt_TotalAmount() As String
            Get
                Return ResourceManager.GetString("Receipt_TotalAmount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property String_Room() As String
            Get
                Return ResourceManager.GetString("String_Room", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property String_Table() As String
            Get
                Return ResourceManager.GetString("String_Table", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property String_WristBandNumber() As String
            Get
                Return ResourceManager.GetString("String_WristBandNumber", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SuspendMessage_Text() As String
            Get
                Return ResourceManager.GetString("SuspendMessage_Text", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
