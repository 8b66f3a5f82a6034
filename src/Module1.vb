' Command-line entry point that picks a validator by file extension, prints any errors, and
' reports the outcome through the exit code.
Imports System.IO

Module Module1

	<STAThread()>
	Public Function Main(ByVal args() As String) As Integer
		' Exit codes: 1 for no argument, 2 when errors were found, 0 otherwise.
		If args.Length = 0 Then
			Console.WriteLine("No file was specified.")
			Return 1
		End If

		Dim fileName As String = args(0)
		Console.WriteLine("Validating " & fileName & "...")

		' Ordinal case-insensitive match, so "App.JS" goes to the script validator; every other
		' extension is treated as an HTML form.
		If fileName.EndsWith(".js", StringComparison.OrdinalIgnoreCase) Then
			Dim validator As New JSValidator
			validator.ValidateFile(File.ReadAllText(fileName))

			If validator.JSErrors.Count > 0 Then
				Console.WriteLine("The following errors were found:")

				For Each jsError As JSValidationError In validator.JSErrors
					Console.WriteLine(jsError.Message)
				Next

				Return 2
			End If
		Else
			Dim validator As New HtmlValidator
			validator.ValidateHtmlForm(File.ReadAllText(fileName))

			If validator.HtmlErrors.Count > 0 Then
				Console.WriteLine("The following errors were found:")

				For Each htmlError As HtmlValidationError In validator.HtmlErrors
					Dim msg As String = htmlError.Message
					' Errors without a known line carry -1 and print without a prefix.
					If htmlError.LineNumber >= 0 Then
						msg = "Line number " & htmlError.LineNumber & ": " & msg
					End If
					Console.WriteLine(msg)
				Next

				Return 2
			End If
		End If

		Console.WriteLine("Done.")
		Return 0
	End Function

End Module
