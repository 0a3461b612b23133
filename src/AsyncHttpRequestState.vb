''' <summary>
''' Carries one HTTP message through processing. The constructor stores the raw request bytes and an
''' optional MessageCommandPtr, which is 0 when omitted, and clears Response so that later code can
''' fill it in along with Result. Result is not set here, so it starts at 0, which none of the named
''' codes (1, 10, 11) uses until it is assigned.
''' </summary>
Public Class AsyncHttpRequestState
	Public Enum ProcessHttpMessageResponseCode
		Complete = 1
		CompleteWithBinaryResponse = 10
		EventResponse = 11
	End Enum

	Private _Request() As Byte
	Public Property Request() As Byte()
		Get
			Return _Request
		End Get
		Set(ByVal value() As Byte)
			_Request = value
		End Set
	End Property

	Private _Response() As Byte = Nothing
	Public Property Response() As Byte()
		Get
			Return _Response
		End Get
		Set(ByVal value() As Byte)
			_Response = value
		End Set
	End Property

	Private _Result As ProcessHttpMessageResponseCode
	Public Property Result() As ProcessHttpMessageResponseCode
		Get
			Return _Result
		End Get
		Set(ByVal value As ProcessHttpMessageResponseCode)
			_Result = value
		End Set
	End Property

	Private _MessageCommandPtr As Long
	Public Property MessageCommandPtr() As Long
		Get
			Return _MessageCommandPtr
		End Get
		Set(ByVal value As Long)
			_MessageCommandPtr = value
		End Set
	End Property

	Public Sub New(ByVal Request() As Byte, Optional ByVal MessageCommandPtr As Long = 0)
		Me.Request = Request
		Me.Response = Nothing
		Me.MessageCommandPtr = MessageCommandPtr
	End Sub

End Class
