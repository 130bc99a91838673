Imports LanviTra

''' <summary>
''' Per-session state: the session ID, items kept between client calls, start and last-call
''' times, and a flag set while the session is being deleted.
''' </summary>
Friend Class SessionContext

	'The session stuff has simple reader/writers for the thread variables
	'local variables
	Private msSessionID As String	'used to retrieve the session context
	Private moItems As New Hashtable		'use to store session items; i.e. objects that
	' persist between invocations of a client app
	Private mdStartTime As DateTime 'The start time of the session
	Private mdLastInvocation As DateTime	'the time of the session's last call into a host
	Private mbExpiring As Boolean			'set to true when the session is being deleted

	''' <summary>
	''' Never returns Nothing; assigning Nothing stores an empty string.
	''' </summary>
	Public Property SessionID() As String
		Get
			If msSessionID Is Nothing Then Return String.Empty
			Return msSessionID
		End Get
		Set(ByVal Value As String)
			If Value Is Nothing Then msSessionID = String.Empty Else msSessionID = Value
		End Set
	End Property

	''' <summary>
	''' Never returns Nothing; assigning Nothing replaces the items with an empty table.
	''' </summary>
	Public Property Items() As Hashtable
		'the session items
		Get
			'This object is lazy initialized at the session level
			If moItems Is Nothing Then moItems = New Hashtable 'lazy initialize it
			Return moItems
		End Get
		Set(ByVal Value As Hashtable)
			If Value Is Nothing Then Value = New Hashtable
			moItems = Value
		End Set
	End Property

	Public Property StartTime() As DateTime
		'the time at which the server session was started
		Get
			Return mdStartTime
		End Get
		Set(ByVal Value As DateTime)
			mdStartTime = Value
		End Set
	End Property

	Public Property LastInvocation() As DateTime
		'the time at this server session's last invocation
		Get
			Return mdLastInvocation
		End Get
		Set(ByVal Value As DateTime)
			mdLastInvocation = Value
		End Set
	End Property
	''' <summary>
	''' Friend, so only the host assembly can mark a session as expiring.
	''' </summary>
	Friend Property Expiring() As Boolean
		'flag to tell us that this session is being deleted
		Get
			Return mbExpiring
		End Get
		Set(ByVal Value As Boolean)
			mbExpiring = Value
		End Set
	End Property
End Class
