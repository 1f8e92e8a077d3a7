''' <summary>
''' 支払方法 (CommitCheckout の method / PaymentDetails.PaymentMethod)。
''' 値はキオスク側の PaymentMethod (Cash = 1, CreditCard = 2) と同じ。
''' </summary>
Public Enum PaymentMethods
    Cash = 1
    Credit = 2
End Enum
