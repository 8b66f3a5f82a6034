' The JavaScript jobs write their JSLint scripts next to the assembly, and Run swaps Console.Out.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program through Module1.Main as a user would, and reads what it prints.
''' </summary>
Public Class ProgramTests

	''' <summary>
	''' Runs Module1.Main as the command line would and checks its exit code and printed text. Run
	''' points Console.Out at a StringWriter and, in Finally, restores it and fills output, so the
	''' text reaches the caller even when Main throws. RunOnFile writes the content to a temp file
	''' whose extension, .html or .js, picks the check, and deletes the file afterwards. The tests
	''' expect 1 with no file argument, 2 when errors are printed, and 0 with "Done." for a clean
	''' file.
	''' </summary>
	Private Shared Function Run(ByRef output As String, ByVal ParamArray args() As String) As Integer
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

	Private Shared Function RunOnFile(ByRef output As String, ByVal extension As String, ByVal content As String) As Integer
		' The Guid gives each run its own file name, so files from different runs cannot collide.
		Dim fileName As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & extension)
		File.WriteAllText(fileName, content)
		Try
			Return Run(output, fileName)
		Finally
			File.Delete(fileName)
		End Try
	End Function

	<Fact>
	Public Sub NoFileArgumentPrintsMessageAndReturnsOne()
		Dim output As String = Nothing
		' With no arguments, args is an empty array.
		Assert.Equal(1, Run(output))
		Assert.Equal("No file was specified.", output.Trim())
	End Sub

	<Fact>
	Public Sub ValidFormPrintsDoneAndReturnsZero()
		Dim output As String = Nothing
		Dim form As String = "<style type=""text/css"">##MAP#main .caption { color: red; }</style>
<div id=""#MAP#main"">
	<label for=""#MAP#name"">Name</label>
	<input type=""text"" id=""#MAP#name"" />
</div>"
		Assert.Equal(0, RunOnFile(output, ".html", form))
		Assert.EndsWith("Done.", output.Trim())
	End Sub

	<Fact>
	Public Sub FormWithDisallowedElementPrintsLineNumberAndReturnsTwo()
		Dim output As String = Nothing
		Dim form As String = "<div id=""#MAP#main"">
	<p><div>not allowed in a paragraph</div></p>
</div>"
		Assert.Equal(2, RunOnFile(output, ".html", form))
		Assert.Contains("The following errors were found:", output)
		Assert.Contains("Line number 2: The element 'p' has invalid child element 'div'.", output)
	End Sub

	<Fact>
	Public Sub ScriptWithLintFaultPrintsJSLintMessageAndReturnsTwo()
		Dim output As String = Nothing
		' "var a = 1" is 9 characters long, so JSLint points at character 10, just past the end
		' where the ';' is expected.
		Assert.Equal(2, RunOnFile(output, ".js", "var a = 1" & vbLf))
		Assert.Contains("Lint at line 1 character 10: Expected ';'", output)
	End Sub

	<Fact>
	Public Sub CleanScriptPrintsDoneAndReturnsZero()
		Dim output As String = Nothing
		Assert.Equal(0, RunOnFile(output, ".js", "var a = 1;" & vbLf))
		Assert.EndsWith("Done.", output.Trim())
	End Sub

End Class
