''' <summary>
''' Immutable holder for one JavaScript validation message, created only within this assembly.
''' </summary>
Public NotInheritable Class JSValidationError

	Private _message As String

	Public ReadOnly Property Message() As String
		Get
			Return _message
		End Get
	End Property

	Friend Sub New(ByVal errorMessage As String)
		_message = errorMessage
	End Sub

End Class
