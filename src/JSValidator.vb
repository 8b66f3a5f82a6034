' Checks JavaScript in two stages that feed one shared error list. It extracts bundled lint
' scripts beside the assembly, picks one by an optional version marker, and runs it under cscript
' with the source on standard input; a nonzero exit code turns its error output into one error.
' Text rules then flag banned calls and, inside the expected self-invoking wrapper, banned
' namespaces, unaliased repeats and a private property.
#Const CODE_ANALYSIS = True
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions

Public NotInheritable Class JSValidator

	''' <summary>
	''' Never cleared, so each call to ValidateFile appends to what earlier calls found.
	''' </summary>
	Private _jsErrors As New List(Of JSValidationError)

	Public ReadOnly Property JSErrors() As List(Of JSValidationError)
		Get
			Return _jsErrors
		End Get
	End Property

	''' <summary>
	''' Validates the syntax of the given javascript.
	''' </summary>
	<System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Security", "CA2122:DoNotIndirectlyExposeMethodsWithLinkDemands")>
	Public Sub ValidateFile(ByVal js As String)
		Dim asm As Assembly = Me.GetType().Assembly
		Dim assemblyPath As String = asm.Location
		Dim assemblyDir As String = Path.GetDirectoryName(assemblyPath)
		' The assembly's write time is the freshness mark: extracted scripts older than it are
		' replaced.
		Dim lastModifiedDate As DateTime = File.GetLastWriteTime(assemblyPath)

		WriteResourceToFile(asm, assemblyDir, "jslint.js", lastModifiedDate)
		WriteResourceToFile(asm, assemblyDir, "jslint2.js", lastModifiedDate)

		Dim jsLintVerMatchRegex As New Regex("\/\*lintversion [0-9]+")
		Dim versionMatch As Match = jsLintVerMatchRegex.Match(js)
		Dim lintVersion As String = String.Empty

		If versionMatch.Success Then
			lintVersion = versionMatch.Value.Substring(14)
		End If

		Dim lintProcess As New Process()
		Dim processInfo As New ProcessStartInfo("cscript", "jslint" & lintVersion & ".js")
		processInfo.CreateNoWindow = True
		processInfo.WorkingDirectory = assemblyDir
		processInfo.RedirectStandardInput = True
		processInfo.RedirectStandardError = True
		processInfo.UseShellExecute = False
		lintProcess.StartInfo = processInfo
		lintProcess.Start()

		lintProcess.StandardInput.Write(js)
		' Closing standard input marks the end of the source so the script can finish reading.
		lintProcess.StandardInput.Close()

		' Standard error is read to the end before WaitForExit, so the child cannot block on a
		' full pipe while this side waits for it to exit.
		Dim errorOutput As String = lintProcess.StandardError.ReadToEnd()
		errorOutput = errorOutput.Replace(vbCrLf, " ")
		lintProcess.WaitForExit()

		' Only the exit code decides whether the output counts as an error; newlines were turned
		' into spaces so it reads as one message.
		If lintProcess.ExitCode <> 0 Then
			JSErrors.Add(New JSValidationError(errorOutput))
		End If
		lintProcess.Dispose()

		'Validate coding "rules"
		ValidateForStandards(js)
	End Sub

	''' <summary>
	''' Copies the embedded resource "&lt;assembly name&gt;.&lt;resourceName&gt;" into the directory
	''' unless a file there is at least as new as the assembly.
	''' </summary>
	Private Shared Sub WriteResourceToFile(ByVal asm As Assembly, ByVal directoryPath As String, ByVal resourceName As String, ByVal lastModifiedDate As DateTime)
		Dim filePath As String = Path.Combine(directoryPath, resourceName)
		Dim fileExists As Boolean = File.Exists(filePath)
		'  only write file if target does not exist, or if it is older (write time) than our assembly.
		If (Not fileExists OrElse _
			(File.GetLastWriteTime(filePath) < lastModifiedDate)) Then
			' if the file exists (then it is older than this assembly) - then delete it.
			If (fileExists) Then
				' Deleted first because OpenOrCreate does not truncate, so a longer old file would
				' keep its tail.
				File.Delete(filePath)
			End If

			Using resourceStream As Stream = asm.GetManifestResourceStream(asm.GetName().Name & "." & resourceName)
				Dim sz As Integer = CType(resourceStream.Length, Integer)
				Dim buf(0 To sz - 1) As Byte
				Using fs As FileStream = File.Open(filePath, FileMode.OpenOrCreate)
					resourceStream.Read(buf, 0, sz)
					fs.Write(buf, 0, sz)
					fs.Flush()
				End Using
			End Using
		End If
	End Sub

	Private Sub ValidateForStandards(ByVal js As String)
		If js.Contains("BBUI.forms.FormContainer.getCurrent(") Then
			JSErrors.Add(New JSValidationError("BBUI.forms.FormContainer.getCurrent() should never be used.  Add container and modelInstanceId parameters to the outermost self-invoking function instead."))
		End If

		If js.Contains("BBUI.forms.FormContainer.getMyModelInstanceId(") Then
			JSErrors.Add(New JSValidationError("BBUI.forms.FormContainer.getMyModelInstanceId() should never be used.  Add container and modelInstanceId parameters to the outermost self-invoking function instead."))
		End If

		' The namespace checks below apply only when the script has a "(function (container,
		' modelInstanceId) {" wrapper, matched case-insensitively with any whitespace.
		Static selfInvokingFunctionRegex As New Regex("\(\s*?function\s*?\(\s*?container\s*?,\s*?modelInstanceId\s*?\)\s*?{", RegexOptions.IgnoreCase)

		If selfInvokingFunctionRegex.IsMatch(js) Then
			DisallowJSNamespace(js, "BBUI.pages")
			DisallowJSNamespace(js, "BBUI.dataforms")
			DisallowJSNamespace(js, "BBUI.export")
			DisallowJSNamespace(js, "BBUI.searchlists")
			DisallowJSNamespace(js, "BBUI.webshell")
			DisallowJSNamespace(js, "BBUI.uiwidgets")

			ValidateNamespaceAlias(js, "BBUI.forms.Utility", "Util")
			ValidateNamespaceAlias(js, "Ext.EventManager", "Evt")

			Dim privatePropertyIdx As Integer = js.IndexOf("._fieldMappings", StringComparison.OrdinalIgnoreCase)
			If privatePropertyIdx >= 0 Then
				JSErrors.Add(New JSValidationError("The form container's _fieldMappings property should never be referenced.  If you must manipulate a mapped field directly, use the container's getComponent() method to retrieve it instead."))
			End If
		End If
	End Sub

	Private Sub DisallowJSNamespace(ByVal js As String, ByVal namespaceName As String)
		If js.Contains(namespaceName) Then
			JSErrors.Add(New JSValidationError("The " & namespaceName & " namespace is not allowed in UI model forms because the dependent files are not included on the page when the form is displayed outside of web shell."))
		End If
	End Sub

	Private Sub ValidateNamespaceAlias(ByVal js As String, ByVal namespaceName As String, ByVal aliasName As String)
		' Both start at -1: the loop counts once per match plus once for the final failed search,
		' so three occurrences end with instances = 3, which triggers the error.
		Dim idx As Integer = -1
		Dim instances As Integer = -1
		Do
			idx = js.IndexOf(namespaceName, idx + 1)
			instances += 1
		Loop While idx >= 0

		If instances > 2 Then
			JSErrors.Add(New JSValidationError(namespaceName & " occurs more than twice in this document.  This should be aliased as """ & aliasName & """ for better performance and minification."))
		End If
	End Sub
End Class
