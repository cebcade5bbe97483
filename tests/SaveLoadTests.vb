Imports System.IO
Imports LitJson
Imports Xunit

Public Class SaveLoadTests

	''' <summary>
	''' Save must return True, and the Using block closes the file before its path is used.
	''' </summary>
	Private Shared Function SaveToFile(ByVal form As OBJSimpleForm) As String
		Dim path As String = IO.Path.GetTempFileName()
		Using fio As New KernFileIO.KernFileIO(path, True)
			Assert.True(form.Save(fio))
		End Using
		Return path
	End Function

	''' <summary>
	''' The form is set through ByRef even when Load fails, and the reader is closed before the
	''' result returns.
	''' </summary>
	Private Shared Function LoadFromFile(ByVal path As String, ByRef form As OBJSimpleForm) As Boolean
		form = New OBJSimpleForm()
		Using fio As New KernFileIO.KernFileIO(path, False)
			Return form.Load(fio)
		End Using
	End Function

	Private Shared Function ContactForm() As OBJSimpleForm
		Dim form As New OBJSimpleForm()
		form.InitializeContent()
		Return form
	End Function

	<Fact>
	Public Sub SavedFormsLoadBackWholeShortAndInPieces()
		Dim small As OBJSimpleForm = ContactForm()
		Dim large As OBJSimpleForm = ContactForm()
		' Adding 60 checkboxes to the four contact fields gives 64 elements and pushes the JSON
		' past 2 × 4095 characters.
		For i As Integer = 1 To 60
			large.AddFormElement("checkbox")
		Next
		Assert.True(JsonMapper.ToJson(large.m_content).Length > 2 * 4095)

		For Each form As OBJSimpleForm In {small, large}
			Dim path As String = SaveToFile(form)
			Dim loaded As OBJSimpleForm = Nothing
			Assert.True(LoadFromFile(path, loaded))
			' A round trip must give back JSON text identical to what was saved.
			Assert.Equal(JsonMapper.ToJson(form.m_content), JsonMapper.ToJson(loaded.m_content))
		Next
		Dim records As String() = File.ReadAllLines(SaveToFile(large))
		' The large form's file opens with "#begin#", ends with "#end#" and holds at least five
		' lines in all.
		Assert.Equal({"#begin#", "#end#"}, {records.First(), records.Last()})
		Assert.True(records.Length >= 5)
	End Sub

	<Fact>
	Public Sub LoadRefusesARecordThatIsNoJson()
		Dim path As String = IO.Path.GetTempFileName()
		' A single line that is not JSON must make Load return False rather than throw.
		File.WriteAllText(path, "SIMPLEFORM { not json" & vbLf)
		Dim loaded As OBJSimpleForm = Nothing
		Assert.False(LoadFromFile(path, loaded))
	End Sub

	<Fact>
	Public Sub LoadFillsFontColoursThatASavedFormLacks()
		Dim form As OBJSimpleForm = ContactForm()
		' The IDictionary view of JsonData gives Remove, to build a saved form that lacks both
		' font colours.
		Dim config As IDictionary = form.m_content("config")
		config.Remove("textfontcolorStr")
		config.Remove("submitfontcolorStr")

		Dim loaded As OBJSimpleForm = Nothing
		Assert.True(LoadFromFile(SaveToFile(form), loaded))
		' Load fills each missing colour with "ARGB:FF000000", the same value as CLogFont's
		' fontcolorStr default.
		Assert.Equal("ARGB:FF000000", loaded.m_content("config")("textfontcolorStr").ToString)
		Assert.Equal("ARGB:FF000000", loaded.m_content("config")("submitfontcolorStr").ToString)
	End Sub

	<Fact>
	Public Sub TheRefusingLicenceLeavesSerialAndKeyEmpty()
		Dim form As OBJSimpleForm = ContactForm()
		Dim validation As JsonData = form.m_content("config")("validation")
		Assert.Equal("", validation("serialNumber").ToString)
		Assert.Equal("", validation("activationKey").ToString)

		' GetLicence returns a licence that gives an empty serial and an empty key.
		validation("serialNumber") = "SERIAL"
		validation("activationKey") = "KEY"
		Dim path As String = SaveToFile(form)
		Assert.Equal("", form.m_content("config")("validation")("serialNumber").ToString)
		' The values set here still reach the file, yet after Save the form's own copy of them is
		' empty.
		Assert.Contains("SERIAL", File.ReadAllText(path))

		Dim loaded As OBJSimpleForm = Nothing
		Assert.True(LoadFromFile(path, loaded))
		' After Load, both values are empty again, even though the file holds "SERIAL".
		Assert.Equal("", loaded.m_content("config")("validation")("serialNumber").ToString)
		Assert.Equal("", loaded.m_content("config")("validation")("activationKey").ToString)
	End Sub

End Class
