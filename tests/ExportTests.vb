Imports System.IO
Imports LitJson
Imports Xunit

Public Class ExportTests

	''' <summary>
	''' Starts from the contact form with no template, so the fields are Name, Email, Message and
	''' Submit1 at indexes 0 to 3, and the added types follow from index 4.
	''' </summary>
	Private Shared Function NewForm(ParamArray fieldtypes As String()) As OBJSimpleForm
		Dim form As New OBJSimpleForm()
		form.ObjectName = "Form1"
		form.InitializeContent()
		For Each fieldtype As String In fieldtypes
			form.AddFormElement(fieldtype)
		Next
		Return form
	End Function

	''' <summary>
	''' Reads the file only after the Using block has closed the writer, because text still buffered
	''' in the writer would otherwise be missing.
	''' </summary>
	Private Shared Function Export(ByVal write As Action(Of KernFileIO.KernFileIO)) As String
		Dim path As String = IO.Path.GetTempFileName()
		Using fio As New KernFileIO.KernFileIO(path, True)
			write(fio)
		End Using
		Return File.ReadAllText(path)
	End Function

	Private Shared Function Html(ByVal form As OBJSimpleForm) As String
		Return Export(Sub(fio) form.ExportHTMLLayoutObjectPre(fio, "", "", "", "", 0))
	End Function

	<Fact>
	Public Sub HtmlOpensTheFormOfEachTechnology()
		Dim form As OBJSimpleForm = NewForm()
		' The apostrophe must come out as &#39; inside the hidden subject field's single-quoted
		' value.
		form.m_content("config")("subject") = "It's new"
		Dim page As String = Html(form)
		Assert.StartsWith("<div id='Form1' class='element-container'><div class='subcontainer'><form technology='dataform' method='post' id='Form1_form'", page)
		Assert.Contains("action='https://formmail.example/services/form2email3.php'", page)
		Assert.Contains("<input type='hidden' name='lmsubject' value='It&#39;s new'>", page)
		Assert.EndsWith("</form>" & vbLf & "</div></div>" & vbLf, page)

		' With the email technology, the form uses enctype text/plain and drops the hidden subject
		' field.
		form.m_content("config")("action") = "mailto:a@b.example"
		form.m_content("config")("technologytype") = "email"
		page = Html(form)
		Assert.Contains("<form technology='email' method='post' id='Form1_form' name='Form1_form' enctype='text/plain' action='mailto:a@b.example'", page)
		Assert.DoesNotContain("lmsubject", page)

		' With the url technology, the action is kept and the enctype becomes multipart/form-data.
		form.m_content("config")("technologytype") = "url"
		Assert.Contains("<form technology='url' method='post' id='Form1_form' name='Form1_form' enctype='multipart/form-data' action='mailto:a@b.example'", Html(form))

		' With the js technology, the action text moves into a jscode attribute, and its double
		' quotes become &quot;.
		form.m_content("config")("action") = "send(""x"")"
		form.m_content("config")("technologytype") = "js"
		Assert.Contains("<form jscode='send(&quot;x&quot;)' technology='js'", Html(form))

		form.RemoveAllElements()
		' Once elements is an array with nothing in it, the page is only the placeholder
		' paragraph.
		form.m_content("elements").SetJsonType(JsonType.Array)
		Assert.Equal("<p>Your form will appear here after you have added some elements to it.</p>" & vbLf, Html(form))
	End Sub

	<Fact>
	Public Sub HtmlHoldsEveryFieldTypeWithItsValidation()
		' The added types sit at indexes 4 to 11, so index 5 is the radio button and index 6 is
		' the checkbox, whose defaultValue is a list.
		Dim form As OBJSimpleForm = NewForm("selectbox", "radiobutton", "checkbox", "switch", "slider", "separator", "datepicker", "fileupload")
		form.m_content("elements")(1)("validation") = "5"
		form.m_content("elements")(5)("defaultValue") = "Option 2"
		form.m_content("elements")(6)("defaultValue").Add("Option 3")
		Dim page As String = Html(form)

		' Message at index 2 is a textarea with validation-0, while Email at index 1, with
		' validation "5", gains validate[required,custom[email]].
		Assert.Contains("<textarea id='Form1_Label_2' class='form-element text-multiline-element validation-0 '", page)
		Assert.Contains("class='form-element text-singleline-element validation-5 validate[required,custom[email]]'", page)
		Assert.Contains("<option data-theme='Form1' value='Option 1'>Option 1</option>", page)
		Assert.Contains("value=""Option 2"" checked=""checked""/>", page)
		' "Option 3" is the checkbox's third choice, so its id ends in -2, which means the ids
		' count from 0.
		Assert.Contains("name=""Checkbox1[]"" id=""Checkbox1-2"" value=""Option 3"" checked=""checked""/>", page)
		Assert.Contains("name='Switch1' id='Switch1' data-role='slider'><option value='1'>Yes</option>", page)
		Assert.Contains("type='range' value='50' min='0' max='100' name='Slider1'", page)
		Assert.Contains("<hr />", page)
		Assert.Contains("class=' datepicker form-element ' data-theme='Form1' type='text' name='Datepicker1'", page)
		Assert.Contains("type='file' name='Fileupload1'", page)
		Assert.Contains("Form1_form.FSubmit();", page)
	End Sub

	<Fact>
	Public Sub CssIsTheObjectsRule()
		' The rule is written exactly as passed, followed by a newline, whatever the frame,
		' position and size arguments are.
		Dim css As String = Export(Sub(fio) NewForm().ExportCSSObject(fio, "#Form1 {left:0px;}", "", "", 1, True, 0, 0, 250, 250))
		Assert.Equal("#Form1 {left:0px;}" & vbLf, css)
	End Sub

	<Fact>
	Public Sub ScriptsStartOneFieldEachTheSettingsAndValidation()
		' The elements here are Name 0, Email 1, Message 2, Text1 4, Radiobutton 5, Checkbox 6,
		' Separator 7, the added submit 8, Selectbox 9 and Datepicker 10.
		Dim form As OBJSimpleForm = NewForm("text", "radiobutton", "checkbox", "separator", "submit", "selectbox", "datepicker")
		form.m_content("elements")(0)("validation") = "1"
		form.m_content("elements")(4)("validation") = "5"
		form.m_content("config")("to") = "a@b.example"
		Dim scripts As String = Export(
			Sub(fio)
				form.ExportDHTMLOtherScriptPre(fio, 1, fio)
				form.ExportToDHTML(fio, "", "")
				form.ExportDHTMLOtherScriptNext(fio, 1, fio)
			End Sub)
		Dim lines As String() = scripts.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)

		' The first five lines declare Form1_formv1 to v5, and only v3 is non-empty, holding
		' exactly 176 lowercase hex digits.
		Assert.Equal({"var Form1_formv1=""""", "var Form1_formv2="""""}, lines.Take(2))
		Assert.Matches("^var Form1_formv3=""[0-9a-f]{176}""$", lines(2))
		Assert.Equal({"var Form1_formv4=""""", "var Form1_formv5=""""", "FormBindSubmitReset('Form1_form');"}, lines.Skip(3).Take(3))
		Dim fields As String() = lines.Where(Function(l) l.Contains("LMInputSimpleField")).ToArray()
		' The label number is read from the first quoted id, so 'Form1_Label_9' gives 9; the
		' expected set leaves out both submits, the radio button, the checkbox and the separator.
		Assert.Equal(New Integer() {0, 1, 2, 4, 9, 10}, fields.Select(Function(l) CInt(l.Split("'"c)(1).Substring("Form1_Label_".Length))))
		Assert.EndsWith(",false,false,false,false);", fields(0))
		' fields(3) is label 4, whose validation "5" turns the second of the last four flags true,
		' while Name's validation "1" leaves all four false.
		Assert.EndsWith(",false,true,false,false);", fields(3))
		Assert.Contains("jQuery18(""#Form1"").validationEngine({autoPositionUpdate:true,autoHidePrompt:true});", lines)
		Assert.Contains("$('#Form1 .datepicker').datepicker($.datepicker.regional[ $('html').attr('lang') ]);", lines)
	End Sub

	<Fact>
	Public Sub PropertyBagSetsTheThemeColours()
		Dim form As OBJSimpleForm = NewForm()
		' A colour of "NULL" leaves color at its default GlobalColor2, and a given colour is
		' stored as its key name, not as its value.
		form.SetPropertyBag("{""SubmitColor"":""NULL"",""BackgroundColor"":""#00FF00""}")
		Assert.Equal("GlobalColor2", form.m_content("config")("color").ToString)
		Assert.Equal("BackgroundColor", form.m_content("config")("backgroundcolor").ToString)

		form.SetPropertyBag("{""SubmitColor"":""#FF0000""}")
		Assert.Equal("SubmitColor", form.m_content("config")("color").ToString)
	End Sub

End Class
