''' <summary>
''' Runs HtmlValidator over small html forms and checks the HtmlValidationError list it collects.
''' Each test builds a fresh validator through Validate, then asserts either on the single error's
''' message and line number or that no error was found. The cases cover ids and CSS rules outside
''' the #MAP# scope, a form that is not well formed, and markup with entities, selects, images and
''' spellcheck that is expected to pass.
''' </summary>
Public Class HtmlValidatorTests

	''' <summary>
	''' A new validator per call keeps errors from one form out of the next, and HtmlErrors is read
	''' only after ValidateHtmlForm has filled it.
	''' </summary>
	Private Shared Function Validate(ByVal form As String) As List(Of HtmlValidationError)
		Dim validator As New HtmlValidator
		validator.ValidateHtmlForm(form)
		Return validator.HtmlErrors
	End Function

	<Fact>
	Public Sub IdWithoutMapPrefixIsReportedWithoutLocation()
		Dim htmlError As HtmlValidationError = Assert.Single(Validate("<div id=""#MAP#main""><div id=""inner""></div></div>"))
		' -1 is the no-location value described on HtmlValidationError.
		Assert.Equal(-1, htmlError.LineNumber)
		Assert.Contains("the ID inner.", htmlError.Message)
	End Sub

	<Fact>
	Public Sub OnlyCssRulesNotScopedByMapIdAreReported()
		' Of the three selectors, only ".caption" is expected in the error; the two that contain
		' #MAP# are not reported.
		Dim htmlError As HtmlValidationError = Assert.Single(Validate(
			"<style type=""text/css"">.caption { color: red; } ##MAP#main .caption, .#MAP#x { color: blue; }</style><div id=""#MAP#main""></div>"))
		Assert.Equal(-1, htmlError.LineNumber)
		Assert.Contains("the CSS rule "".caption""", htmlError.Message)

		' The markup between two style blocks is not read as CSS.
		htmlError = Assert.Single(Validate("<style type=""text/css"">##MAP#main p { color: red; }</style>" &
			"<div id=""#MAP#main""><p>Name, address</p></div><style type=""text/css"">.caption { color: blue; }</style>"))
		Assert.Contains("the CSS rule "".caption""", htmlError.Message)
	End Sub

	<Fact>
	Public Sub FormThatIsNotWellFormedGivesOneError()
		Dim htmlError As HtmlValidationError = Assert.Single(Validate("<div>
<p>open
</div>
<p>also open"))
		Assert.Equal(3, htmlError.LineNumber)
		Assert.Contains("does not match the end tag of 'div'", htmlError.Message)
	End Sub

	<Fact>
	Public Sub EntitiesSelectsImagesAndSpellcheckArePreparedToPass()
		Assert.Empty(Validate("<div id=""#MAP#main"">
	<p>Name&nbsp;&euro;&hearts;</p>
	<select id=""#MAP#choice""><option></option></select>
	<img />
	<input type=""text"" id=""#MAP#name"" spellcheck=""false"" />
</div>"))
	End Sub

End Class
