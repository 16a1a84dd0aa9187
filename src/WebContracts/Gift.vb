Namespace WebContracts
	''' <summary>
	''' A card gift, with the members of LoadFields.
	''' </summary>
	Friend Class Gift
		''' <summary>
		''' ReadRow sets these properties straight from reader values without conversion, so each
		''' type must match its column: money gives Decimal, int gives Integer and datetime gives
		''' DateTime.
		''' </summary>
		Public Property AuthorizationCode As String
		Public Property BatchNumber As String
		Public Property Amount As Decimal
		Public Property DateAdded As DateTime?
		Public Property DateChanged As DateTime?
		Public Property [Date] As DateTime?
		''' <summary>
		''' UploadEvents matches events by this id and sends it as the gift's key.
		''' </summary>
		Public Property Id As Integer
		Public Property GiftType As Integer
		Public Property UserGiftId As String
		Public Property CardholderName As String
		Public Property CreditCardNumber As String
		Public Property FirstName As String
		Public Property LastName As String
		Public Property MiddleName As String
		Public Property OrgName As String
		Public Property KeyIndicator As String
		Public Property ConstituentId As String
		Public Property CreditCardType As String
		Public Property PaymentType As Integer
		Public Property BbmsId As String
	End Class
End Namespace
