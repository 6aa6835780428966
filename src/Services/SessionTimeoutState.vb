Namespace Services
	''' <summary>
	''' Normal is declared first, has value 0, so an unset field reads Normal.
	''' </summary>
	Public Enum SessionTimeoutState
		Normal
		CriticalOperation
		LogoutPending
	End Enum
End Namespace
