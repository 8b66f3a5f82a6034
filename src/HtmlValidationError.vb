''' <summary>
''' An error found in an html form. A negative line number means the error has no location.
''' </summary>
Public NotInheritable Class HtmlValidationError

	Private _message As String
	Private _lineNumber As Integer

	Public ReadOnly Property Message() As String
		Get
			Return _message
		End Get
	End Property

	Public ReadOnly Property LineNumber() As Integer
		Get
			Return _lineNumber
		End Get
	End Property

	Friend Sub New(ByVal errorMessage As String, ByVal errorLineNumber As Integer)
		_message = errorMessage
		_lineNumber = errorLineNumber
	End Sub

End Class
