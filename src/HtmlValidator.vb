Imports System.Xml
Imports System.Reflection
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Schema

Public NotInheritable Class HtmlValidator

	Private Const HeadPlaceholder As String = "<!--HTMLLINT HEAD PLACEHOLDER-->"
	Private _htmlErrors As New List(Of HtmlValidationError)

	Public ReadOnly Property HtmlErrors() As List(Of HtmlValidationError)
		Get
			Return _htmlErrors
		End Get
	End Property

	''' <summary>
	''' Validates an html form's content.
	''' </summary>
	Public Sub ValidateHtmlForm(ByVal html As String)

		Dim xhtml As String = String.Concat( _
			"<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Strict//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-strict.dtd"">", _
			"<html xmlns=""http://www.w3.org/1999/xhtml"" >", _
			"<head><title></title>" & HeadPlaceholder & "</head><body>", html, "</body></html>"
		)
		ValidateXhtml(xhtml)
		' The CSS check gets the raw form text because its rule pattern looks for the literal
		' #MAP# token, which ValidateXhtml replaces.
		ValidateCss(html)
	End Sub

	Private Function SelectTagMatchEval(ByVal m As Match) As String
		' The original inner content is dropped, so every select validates with exactly one
		' option.
		Return m.Groups("Begin").Value & "<option value=""test"">test</option>" & m.Groups("End").Value
	End Function

	Private Function ImgTagMatchEval(ByVal m As Match) As String
		Static altRegex As New Regex("\s*?alt\s*?=", RegexOptions.Singleline)
		Static srcRegex As New Regex("\s*?src\s*?=", RegexOptions.Singleline)

		Dim img As String = m.Value
		If Not altRegex.Match(img).Success Then
			img = img.Replace("<img", "<img alt=""test""")
		End If
		If Not srcRegex.Match(img).Success Then
			img = img.Replace("<img", "<img src=""test""")
		End If

		Return img
	End Function

	Private Shared Sub MoveToHead(ByRef html As String, ByVal value As String)
		' Every copy of the block is removed, then one is inserted just before the
		' placeholder. The placeholder stays in place, so later blocks land after earlier ones
		' in the head.
		html = html.Replace(value, String.Empty).Replace(HeadPlaceholder, value & HeadPlaceholder)
	End Sub

	Private Sub ValidateXhtml(ByVal html As String)
		Try
			' Replace ID's with dynamic GUIDs like we do in the map template
			Dim mapGuid As String = "ctrl_2eada511_961a_495c_a08f_759842b5ee74_"
			' The prefix turns "#MAP#" IDs into legal XML names, and the ID check below
			' requires it at the start of every ID.
			html = html.Replace("#MAP#", mapGuid)

			Dim xhtmlOptions As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Singleline

			'Move all style definitions into head element
			Dim styleRegex As New Regex("<style\b[^>]*>(.*?)</style>", xhtmlOptions)
			' Matches come from the text before the loop edits it, so moving blocks does not
			' disturb the enumeration.
			For Each styleMatch As Match In styleRegex.Matches(html)
				MoveToHead(html, styleMatch.Value)
			Next

			'Move all link definitions into head element
			Dim linkRegex As New Regex("<link\b[^>]*(\>\<\/link>|/\>)", xhtmlOptions)
			For Each linkMatch As Match In linkRegex.Matches(html)
				MoveToHead(html, linkMatch.Value)
			Next

			' The select tag has an option element with no value defined, which our framework will add through data-binding later on,
			' and correspondingly the select tag will cause validation errors in the XHtml Schema because the option must have a value specified.
			' We add an option to the select to keep the designer from breaking.
			Dim selectRegex As New Regex("(?<Begin><select\b[^>]*>)(.*?)(?<End></select>)", xhtmlOptions)
			html = selectRegex.Replace(html, AddressOf SelectTagMatchEval)

			' Add alt and src attributes to img tags that lack them.
			Dim imgRegex As New Regex("<img\b[^>]*/>", xhtmlOptions)
			html = imgRegex.Replace(html, AddressOf ImgTagMatchEval)

			' Removing the spellcheck attribute from input.
			Dim spellcheckRegex As New Regex("spellcheck=('|"")(true|false)('|"")", xhtmlOptions)
			' spellcheck is not an attribute in the XHTML 1.0 Strict DTD and would be
			' reported.
			html = spellcheckRegex.Replace(html, String.Empty)

			Using htmlStream As New MemoryStream(Encoding.UTF8.GetBytes(html))
				Dim xmlValidationSettings As New XmlReaderSettings()
				xmlValidationSettings.ProhibitDtd = False 'Deemed unsafe in 2.0, required in 3.5
				xmlValidationSettings.ValidationType = ValidationType.DTD
				' DTD and entity requests are answered from embedded resources instead of
				' being fetched.
				xmlValidationSettings.XmlResolver = New XhtmlDtdResolver
				Dim reader As XmlReader = XmlReader.Create(htmlStream, xmlValidationSettings)

				Dim lastError As String = String.Empty
				Dim lastLineNumber As Integer = -1
				While True
					Try
						If Not reader.Read() Then
							Exit While
						End If

						If reader.NodeType = XmlNodeType.Element AndAlso reader.HasAttributes Then
							Dim elementId As String = reader.GetAttribute("id")
							' Line -1 marks an error without a location, so it prints without
							' a line prefix.
							If elementId IsNot Nothing AndAlso Not elementId.StartsWith(mapGuid) Then
								_htmlErrors.Add(New HtmlValidationError(String.Format("The HTML document contains an element with the ID {0}.  All element IDs must have the #MAP# prefix.", elementId), -1))
							End If
						End If
					Catch ex As XmlSchemaException
						'Stop if the same error is reported again.  Otherwise add the error to the list.
						If ex.Message = lastError AndAlso ex.LineNumber = lastLineNumber Then
							Exit While
						End If

						' The prefix is mapped back to #MAP# so messages match the form's own
						' text.
						_htmlErrors.Add(New HtmlValidationError(Replace(ex.Message, mapGuid, "#MAP#"), ex.LineNumber))
						lastError = ex.Message
						lastLineNumber = ex.LineNumber
					End Try
				End While
			End Using
		Catch ex As XmlException
			' A well-formedness error ends validation and yields that single error.
			_htmlErrors.Add(New HtmlValidationError(ex.Message, ex.LineNumber))
		Catch ex As Exception
			_htmlErrors.Add(New HtmlValidationError(ex.Message, 0))
		End Try
	End Sub

	Private Sub XhtmlValidationHandler(ByVal sender As Object, ByVal e As ValidationEventArgs)
		If e.Exception IsNot Nothing Then
			_htmlErrors.Add(New HtmlValidationError(e.Exception.Message, e.Exception.LineNumber))
		End If
	End Sub

	''' <summary>
	''' Ensure all CSS rules are scoped to the mapped ID.
	''' </summary>
	Private Sub ValidateCss(ByVal html As String)
		Static cssContentRegex As New Regex("(?<=\<style[^\>]*\>).*?(?=\<\/style\s*\>)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
		Static cssCommentRegex As New Regex("\/\*.*?\*\/", RegexOptions.Singleline)
		Static cssGroupRegex As New Regex("\{.*?\}", RegexOptions.Singleline)
		' A rule passes only if it contains "##MAP#" or ".#MAP#". For example, "##MAP#main .x"
		' passes and ".x" fails.
		Static containedCssRuleRegex As New Regex("(#|\.)#MAP#")

		Dim styleTags As MatchCollection = cssContentRegex.Matches(html)
		For Each styleTag As Match In styleTags
			'Remove comments before splitting into css rules and rule groups
			Dim content As String = cssCommentRegex.Replace(styleTag.Value, String.Empty).Trim()

			'Remove all {group definitions, and mark the boundary with a comma
			'   so that when we split, we know when a rule group is complete.
			Dim rules() As String = cssGroupRegex.Replace(content, ",").Split(New Char() {","c})

			' Splitting on commas also separates the selectors of one group. "a, b {x} c {y}"
			' gives "a", "b", "c" and a trailing empty piece, which is skipped.
			For Each rule As String In rules
				rule = rule.Trim()
				'Rather than reject css rules which reference the containers ID, we now require if a rule is targeting the form template root it must be scoped to an ID.
				If Not String.IsNullOrEmpty(rule) AndAlso Not containedCssRuleRegex.IsMatch(rule) Then
					_htmlErrors.Add(New HtmlValidationError(String.Format("The HTML file defines the CSS rule ""{0}"" that is not qualified by the data form DIV's mapped ID.  All CSS rules should either point to an element with a unique ID or scoped to a parent element with a unique ID (example: ""##MAP#myMainDivId .className"").", rule), -1))
				End If
			Next
		Next
	End Sub

	Private Sub ValidateClosingTags(ByVal html As String)
		' Validate tags that must be self-closed
		Dim selfCloseRequired() As String = {"br", "hr", "input", "img", "link"}
		For Each tag As String In selfCloseRequired
			Dim matches As MatchCollection = Regex.Matches(html, "<\s*?" & tag & "[^/]*?\s*?>", RegexOptions.IgnoreCase)
			For Each tagMatch As Match In matches
				_htmlErrors.Add(New HtmlValidationError(tag & " must be self-closed (using the "" />"" technique) instead of having an end tag.", GetLineNumberFromIndex(html, tagMatch.Index)))
			Next
		Next

		' Validate tags that must have end tags
		Dim endTagRequired() As String = {"button", "h1", "h2", "h3", "h4", "h5", "h6", "p", "textarea", "button", "select", "option", "label", "fieldset", _
			"legend", "ul", "ol", "li", "table", "caption", "th", "tr", "td", "thead", "tbody", "tfoot", "col", "colgroup", "style", "div", "span"}
		For Each tag As String In endTagRequired
			Dim matches As MatchCollection = Regex.Matches(html, "<\s*?" & tag & "[^>]*?/\s*?>?", RegexOptions.IgnoreCase)
			For Each tagMatch As Match In matches
				_htmlErrors.Add(New HtmlValidationError(tag & " must have corresponding end tag and cannot be self-closed.", GetLineNumberFromIndex(html, tagMatch.Index)))
			Next
		Next
	End Sub

	''' <summary>
	''' Returns the 1-based line of index by counting CRLFs before it. For "a" + CRLF + "b",
	''' index 3 gives 2. Lone LF breaks are not counted.
	''' </summary>
	Private Shared Function GetLineNumberFromIndex(ByVal s As String, ByVal index As Integer) As Integer
		s = s.Substring(0, index)
		Dim lineCount As Integer = 0
		Dim i As Integer = -1
		Do
			i = s.IndexOf(vbCrLf, i + 1)
			lineCount += 1
		Loop While i >= 0
		Return lineCount
	End Function

	Private NotInheritable Class XhtmlDtdResolver
		Inherits XmlResolver

		''' <summary>
		''' Credentials are ignored because every entity comes from the assembly.
		''' </summary>
		Public Overrides WriteOnly Property Credentials() As System.Net.ICredentials
			Set(ByVal value As System.Net.ICredentials)
			End Set
		End Property

		Public Overrides Function GetEntity(ByVal absoluteUri As System.Uri, _
				ByVal role As String, ByVal ofObjectToReturn As System.Type) As Object

			Dim thisAssembly As Assembly = Me.GetType().Assembly
			Dim currentDir As String = Environment.CurrentDirectory
			Dim localPath As String = absoluteUri.LocalPath
			' The DTD's relative public identifier resolves against the current directory to a
			' path ending in \-\W3C\DTD XHTML 1.0 Strict\EN. Entities it pulls in by relative
			' name land in the same folder and load from the resource of that file name.
			Dim resource As String = localPath.Remove(0, (currentDir & "\-\W3C\DTD XHTML 1.0 Strict\").Length)

			If resource = "EN" Then
				Return thisAssembly.GetManifestResourceStream(thisAssembly.GetName().Name & ".xhtml1-strict.dtd")
			Else
				Return thisAssembly.GetManifestResourceStream(thisAssembly.GetName().Name & "." & resource)
			End If
		End Function
	End Class

End Class
