''' <summary>
''' Names twenty record fields; with no values assigned, they number 0 to 19 in declaration order.
''' </summary>
Friend Enum LoadFields
    AuthorizationCode
    BatchNumber
    Amount
    DateAdded
    DateChanged
    [Date]
    Id
    GiftType
    UserGiftId
    CardholderName
    CreditCardNumber
    FirstName
    LastName
    MiddleName
    OrgName
    KeyIndicator
    ConstituentId
    CreditCardType
    PaymentType
    BbmsId
End Enum
