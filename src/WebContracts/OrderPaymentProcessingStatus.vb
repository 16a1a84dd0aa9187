' Lists payment processing outcomes; NoResponse is 0, so an unset value defaults to it.
Namespace WebContracts
    Friend Enum OrderPaymentProcessingStatus
        NoResponse
        Declined
        Cleared
        Approved
    End Enum
End Namespace
