Namespace DataAccess
	''' <summary>
	''' Sentinels for "no value"; CreateParameter sends NULL for them.
	''' </summary>
	Public Class NullValues
		Public Shared ReadOnly NullGuid As Guid = Guid.Empty
	End Class
End Namespace
