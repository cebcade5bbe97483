Imports LitJson
Imports Xunit

Public Class FormTests

	''' <summary>
	''' No ObjectName is set, because these tests read only m_content.
	''' </summary>
	Private Shared Function NewForm(ByVal template As String) As OBJSimpleForm
		Dim form As New OBJSimpleForm()
		form.InitializeContent()
		form.InitializeElements(template)
		Return form
	End Function

	''' <summary>
	''' Renders each element as "type:variableName" in stored order.
	''' </summary>
	Private Shared Function Fields(ByVal form As OBJSimpleForm) As String()
		Dim elements As JsonData = form.m_content("elements")
		Return Enumerable.Range(0, elements.Count).Select(Function(i) elements(i)("type").ToString & ":" & elements(i)("variableName").ToString).ToArray()
	End Function

	<Fact>
	Public Sub InitializeContentGivesTheContactFormWithItsDefaults()
		Dim form As New OBJSimpleForm()
		form.InitializeContent()

		' The default contact form has three text fields and a submit, and Message is made
		' multiline with the value "1".
		Assert.Equal(New String() {"text:Name", "text:Email", "text:Message", "submit:Submit1"}, Fields(form))
		Assert.Equal("1", form.m_content("elements")(2)("multiline").ToString)
		Assert.Equal("Submit", form.m_content("elements")(3)("caption").ToString)
		Dim config As JsonData = form.m_content("config")
		Assert.Equal("dataform", config("technologytype").ToString)
		Assert.Equal("GlobalColor2", config("color").ToString)
		Assert.Equal("ARGB:88FFFFFF", config("backgroundcolor").ToString)
		Assert.Equal("dataform@formmail.example", config("from").ToString)
	End Sub

	<Fact>
	Public Sub TemplatesGiveTheirFields()
		Assert.Equal(New String() {"text:Name", "text:Phone", "datepicker:Date", "submit:Submit1"}, Fields(NewForm("reservationform")))
		Assert.Equal(New String() {"text:Text1", "submit:Submit1"}, Fields(NewForm("anything")))

		Dim order As OBJSimpleForm = NewForm("orderform")
		Assert.Equal(New String() {"text:Name", "text:Email", "selectbox:Product", "submit:Submit1"}, Fields(order))
		' The order form's selectbox carries four choices, Product 1 to Product 4.
		Dim choices As JsonData = order.m_content("elements")(2)("choices")
		Assert.Equal(New String() {"Product 1", "Product 2", "Product 3", "Product 4"}, Enumerable.Range(0, choices.Count).Select(Function(i) choices(i).ToString).ToArray())
	End Sub

	<Fact>
	Public Sub AddedFieldsOfEveryTypeTakeNamesNoOtherFieldHas()
		' The reservation form already has Name, Phone, Date and Submit1, so each type added twice
		' makes 4 + 20 = 24 fields.
		Dim form As OBJSimpleForm = NewForm("reservationform")
		Dim types As String() = {"text", "selectbox", "radiobutton", "checkbox", "switch", "slider", "submit", "separator", "datepicker", "fileupload"}
		Dim names As New List(Of String)
		For Each fieldtype As String In types.Concat(types)
			names.Add(form.AddFormElement(fieldtype))
		Next

		Assert.Equal("Text1", names(0))
		Assert.Equal("Text2", names(10))
		' The first added submit becomes Submit2, because Submit1 is already taken, while the
		' first added text is Text1, since no existing field uses that name.
		Assert.Equal("Submit2", names(6))
		Dim stored As String() = Fields(form)
		Assert.Equal(4 + 20, stored.Length)
		' The substring keeps the colon, so this checks that all 24 names differ from each other.
		Assert.Equal(stored.Length, stored.Select(Function(f) f.Substring(f.IndexOf(":"c))).Distinct().Count())
		' Added fields are appended in the order given, and each one's returned name is the name
		' stored for it.
		Assert.Equal(names, stored.Skip(4).Select(Function(f) f.Substring(f.IndexOf(":"c) + 1)))
		Assert.Equal(types.Concat(types), stored.Skip(4).Select(Function(f) f.Substring(0, f.IndexOf(":"c))))
	End Sub

	<Fact>
	Public Sub CopyFromGivesAnIndependentCopy()
		Dim source As OBJSimpleForm = NewForm("orderform")
		Dim copy As New OBJSimpleForm()
		copy.CopyFrom(source)

		' Adding a field, changing the config and growing the nested choices list on the source
		' must all leave the copy as it was, so the copy reaches down to nested lists.
		source.AddFormElement("slider")
		source.m_content("config")("subject") = "changed"
		source.m_content("elements")(2)("choices").Add("Product 5")

		Assert.Equal(New String() {"text:Name", "text:Email", "selectbox:Product", "submit:Submit1"}, Fields(copy))
		Assert.Equal("", copy.m_content("config")("subject").ToString)
		Assert.Equal(4, copy.m_content("elements")(2)("choices").Count)
	End Sub

End Class
