''' <summary>
''' Starts the program through Module1.Main as a user would, and reads what it prints.
''' </summary>
Public Class ProgramTests

	Friend Shared Function Run(ByRef output As String, ByVal ParamArray args() As String) As Integer
		Dim writer As New StringWriter()
		Dim original As TextWriter = Console.Out
		Console.SetOut(writer)
		Try
			Return Module1.Main(args)
		Finally
			Console.SetOut(original)
			output = writer.ToString()
		End Try
	End Function

	<Fact>
	Public Sub NoFileArgumentPrintsMessageAndReturnsOne()
		Dim output As String = Nothing
		Assert.Equal(1, Run(output))
		Assert.Equal("No file was specified.", output.Trim())
	End Sub

End Class
