Public Class JSValidatorTests

	Private Const Pattern As String = "(function (container, modelInstanceId) {" & vbLf

	Private Shared Function Validate(ByVal js As String) As List(Of String)
		Dim validator As New JSValidator
		validator.ValidateFile(js)
		Return validator.JSErrors.ConvertAll(Function(jsError) jsError.Message)
	End Function

	' The script rules, without the one error that holds JSLint's findings.
	Private Shared Function RuleErrors(ByVal js As String) As List(Of String)
		Return Validate(js).FindAll(Function(message) Not message.StartsWith("Lint at"))
	End Function

	<Fact>
	Public Sub LintVersionCommentChoosesTheJSLintEdition()
		Dim es5Script As String = "/*jslint es5: true*/" & vbLf & "var a = 1;" & vbLf
		Assert.Empty(Validate(es5Script))
		' The same es5 script that passes the default edition gives one "Unexpected 'es5'" error
		' once version 2 is chosen.
		Assert.Contains("Unexpected 'es5'", Assert.Single(Validate("/*lintversion 2*/" & vbLf & es5Script)))
		' Version 9 gives a single error whose message names jslint9.js.
		Assert.Contains("jslint9.js", Assert.Single(Validate("/*lintversion 9*/" & vbLf & "var a = 1;" & vbLf)))
	End Sub

	<Fact>
	Public Sub FormContainerLookupsAreReportedAnywhere()
		Dim errors As List(Of String) = RuleErrors("BBUI.forms.FormContainer.getCurrent();" & vbLf & "BBUI.forms.FormContainer.getMyModelInstanceId();")
		' Each lookup gives its own error, in the order it appears in the script.
		Assert.Equal(2, errors.Count)
		Assert.StartsWith("BBUI.forms.FormContainer.getCurrent() should never be used.", errors(0))
		Assert.StartsWith("BBUI.forms.FormContainer.getMyModelInstanceId() should never be used.", errors(1))
	End Sub

	<Fact>
	Public Sub NamespaceRulesApplyOnlyInsideTheContainerPattern()
		Dim namespaceError As String = Assert.Single(RuleErrors(Pattern & "BBUI.pages.x();"))
		Assert.StartsWith("The BBUI.pages namespace is not allowed", namespaceError)
		' The same call without Pattern is expected to give no error.
		Assert.Empty(RuleErrors("BBUI.pages.x();"))

		' Two uses of BBUI.forms.Utility pass; the third below gives one error.
		Assert.Empty(RuleErrors(Pattern & "BBUI.forms.Utility.a(); BBUI.forms.Utility.b();"))
		Assert.StartsWith("BBUI.forms.Utility occurs more than twice", Assert.Single(RuleErrors(
			Pattern & "BBUI.forms.Utility.a(); BBUI.forms.Utility.b(); BBUI.forms.Utility.c();")))

		Assert.StartsWith("The form container's _fieldMappings property", Assert.Single(RuleErrors(Pattern & "container._fieldMappings.x = 1;")))
	End Sub

End Class
