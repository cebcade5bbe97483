Imports System.Runtime.InteropServices
Imports LitJson
Imports KernFileIO
Imports LMHypAppWRP10
Imports LMWebCreatorKernelRes10
Imports System.IO
Imports LMUtilRes10
Imports KernelManageObject
Imports System.Drawing


''' <summary>
''' Form object whose whole state is the JSON tree in m_content: a "config" object with delivery
''' settings and an "elements" array with one object per field. Editing, saving, loading, HTML
''' rendering and script export all read or rewrite that tree, so any new field key must be handled
''' in each place that reads it.
''' </summary>
Public Class OBJSimpleForm
	Inherits CLMManageObjectSnap

	''' <summary>
	''' Looks up localized captions and default variable names by resource key for new form fields.
	''' </summary>
	Private m_ResMan As Resources.ResourceManager
	''' <summary>
	''' Property object handed out by GetPropertyClass; it is created once in the constructor and
	''' not copied by CopyFrom.
	''' </summary>
	Public m_netcomclass As FormPropertyClass
	''' <summary>
	''' Stays Nothing after construction; InitializeContent or Load must run before any other member
	''' that reads "config" or "elements".
	''' </summary>
	Public m_content As JsonData
	Public m_Icon As Bitmap
	''' <summary>
	''' The field-type constants are stored in each element's "type" key and matched by the Select
	''' Case blocks in AddFormElement, BuildFormElementsHTML and ExportToDHTML.
	''' </summary>
	Public Const TextType As String = "text"
	Public Const SelectboxType As String = "selectbox"
	Public Const RadiobuttonType As String = "radiobutton"
	Public Const CheckboxType As String = "checkbox"
	Public Const SwitchType As String = "switch"
	Public Const SliderType As String = "slider"
	Public Const SubmitType As String = "submit"
	Public Const SeparatorType As String = "separator"
	Public Const DatepickerType As String = "datepicker"
	Public Const FileUploadType As String = "fileupload"
	''' <summary>
	''' The technology constants are stored in config "technologytype" and decide which form tag
	''' BuildHTMLString emits.
	''' </summary>
	Public Const TechnologyDataform As String = "dataform"
	Public Const TechnologyEmail As String = "email"
	Public Const TechnologyUrl As String = "url"
	Public Const TechnologyJS As String = "js"

	Public Sub New()
		' Builds only the resource lookup and the property object; m_content is left for
		' InitializeContent or Load to fill.
		m_ResMan = New Resources.ResourceManager("BelmeRia.strings", Me.GetType().Assembly)
		m_netcomclass = New FormPropertyClass()
	End Sub


	''' <summary>
	''' Builds a fresh tree with default config values and an empty elements array, then seeds the
	''' contact-form fields.
	''' </summary>
	Public Sub InitializeContent()
		m_content = New JsonData
		m_content.Item("config") = New JsonData
		m_content("config").Item("type") = "contactform"
		m_content("config").Item("technologytype") = TechnologyDataform
		m_content("config").Item("to") = ""
		m_content("config").Item("subject") = ""


		m_content("config").Item("color") = "GlobalColor2"
		m_content("config").Item("textfontcolorStr") = (New CLogFont("Arial", -11, 400)).fontcolorStr
		m_content("config").Item("submitfontcolorStr") = (New CLogFont("Arial", -11, 400)).fontcolorStr
		m_content("config").Item("backgroundcolor") = "ARGB:88FFFFFF"
		m_content("config").Item("redirectTo") = ""
		m_content("config").Item("action") = ""
		m_content("config").Item("from") = "dataform@formmail.example"
		m_content.Item("elements") = New JsonData
		' The elements value is typed as an array explicitly so that Count and Add behave as a
		' list from the start.
		m_content("elements").SetJsonType(JsonType.Array)

		' Must come after "config" exists, because it adds the "validation" sub-object inside it.
		SetSerialAndActivation()
		' Replaces the empty array with the default contact-form fields.
		InitializeElements("contactform")
	End Sub

	''' <summary>
	''' Appends one new field with per-type default keys to the end of the elements array and
	''' returns its generated variable name. An unknown fieldtype still gets appended, but carries
	''' only "variableName" and no "type".
	''' </summary>
	Public Function AddFormElement(ByVal fieldtype As String) As String
		' The name is chosen before the element is added, so it is checked only against fields
		' already in the list.
		Dim result As String = GetNewVariableNameFor(fieldtype)
		Dim element As New JsonData
		element.Item("variableName") = result

		Select Case fieldtype
			Case TextType
				element.Item("type") = TextType
				element.Item("caption") = result
				element.Item("defaultValue") = ""
				element.Item("multiline") = "0"
				element.Item("validation") = "0"
			Case DatepickerType
				element.Item("type") = DatepickerType
				element.Item("caption") = m_ResMan.GetString("RES_FFIELDNAME_DATE")
				' Default date is day/month/year with no zero padding, built from the local clock
				' at the moment the field is added.
				element.Item("defaultValue") = Now.Day.ToString() & "/" & Now.Month.ToString & "/" & Now.Year.ToString()
				element.Item("validation") = "0"
			Case SelectboxType
				element.Item("type") = SelectboxType
				element.Item("caption") = result
				element.Item("defaultValue") = ""
				element.Item("choices") = New JsonData
				element.Item("choices").SetJsonType(JsonType.Array)
				' The four placeholder choices are plain strings; defaultValue "" matches none of
				' them, so no option is preselected when rendered.
				element("choices").Add("Option 1")
				element("choices").Add("Option 2")
				element("choices").Add("Option 3")
				element("choices").Add("Option 4")
			Case RadiobuttonType
				element.Item("type") = RadiobuttonType
				element.Item("caption") = result
				element.Item("defaultValue") = ""
				element.Item("choices") = New JsonData
				element.Item("choices").SetJsonType(JsonType.Array)
				element("choices").Add("Option 1")
				element("choices").Add("Option 2")
				element("choices").Add("Option 3")
				element("choices").Add("Option 4")
			Case CheckboxType
				element.Item("type") = CheckboxType
				element.Item("caption") = result
				' Unlike other types, a checkbox default is an array, because several choices can
				' be checked at once; BuildFormElementsHTML looks each choice up in it.
				element.Item("defaultValue") = New JsonData()
				element.Item("defaultValue").SetJsonType(JsonType.Array)
				element.Item("choices") = New JsonData
				element.Item("choices").SetJsonType(JsonType.Array)
				element("choices").Add("Option 1")
				element("choices").Add("Option 2")
				element("choices").Add("Option 3")
				element("choices").Add("Option 4")
			Case SwitchType
				element.Item("type") = SwitchType
				element.Item("caption") = result
				' "1" here means the second option is preselected when rendered, since
				' BuildFormElementsHTML selects the first option only for "0".
				element.Item("defaultValue") = "1"
				element.Item("choice1Caption") = "Yes"
				element.Item("choice2Caption") = "No"
			Case SliderType
				element.Item("type") = SliderType
				element.Item("caption") = result
				' Slider values are kept as strings, and the default sits halfway between the min
				' and max below.
				element.Item("defaultValue") = "50"
				element.Item("min") = "0"
				element.Item("max") = "100"
			Case SubmitType
				element.Item("type") = SubmitType
				element.Item("caption") = m_ResMan.GetString("RES_FFIELDNAME_SUBMIT")
			Case SeparatorType
				element.Item("type") = SeparatorType
				element.Item("caption") = m_ResMan.GetString("RES_SEPARATOR")
			Case FileUploadType
				element.Item("type") = FileUploadType
				element.Item("caption") = m_ResMan.GetString("RES_FFIELDNAME_FILE_UPLOAD")
				element.Item("validation") = "0"
		End Select

		' New fields always go last, so the returned name refers to the element at index Count -
		' 1.
		m_content("elements").Add(element)

		'returns the variableName
		Return result
	End Function

	''' <summary>
	''' Builds a unique name by capitalizing the first letter of the type and appending the lowest
	''' counter not yet used. Example: with "Text1" and "Text2" present, "text" yields "Text3". An
	''' empty fieldtype throws on First.
	''' </summary>
	Public Function GetNewVariableNameFor(ByVal fieldtype As String) As String

		fieldtype = fieldtype.First.ToString.ToUpper & fieldtype.Substring(1)
		Dim bContinueCycle As Boolean = True
		Dim count As Integer = 1
		Dim newVariableName As String = Nothing
		While bContinueCycle
			newVariableName = fieldtype & count.ToString()
			' The check is an exact, case-sensitive match against every existing variableName.
			If Not ContainsVariableName(newVariableName) Then
				bContinueCycle = False
			End If
			' Incremented even on the last pass; that has no effect because the loop ends and only
			' newVariableName is returned.
			count = count + 1
		End While
		Return newVariableName
	End Function

	''' <summary>
	''' Linear scan of the elements for an exact variableName match.
	''' </summary>
	Public Function ContainsVariableName(ByVal variableName As String) As Boolean
		Dim iCount As Integer
		' If the elements value cannot be counted, for example before m_content is built, the
		' failure is treated as an empty list and the name is reported as free.
		Try
			iCount = m_content("elements").Count
		Catch ex As Exception
			iCount = 0
		End Try

		If iCount > 0 Then
			For i As Integer = 0 To iCount - 1
				If m_content("elements")(i)("variableName").ToString = variableName Then
					Return True
				End If
			Next
		End If

		Return False
	End Function
	''' <summary>
	''' Rebuilds the element list from a named preset; any unknown preset name gets one text field
	''' and a submit button.
	''' </summary>
	Public Sub InitializeElements(ByVal type As String)
		' Clearing first is required because the overrides below address elements by index 0, 1
		' and 2, which only hold while the list starts empty.
		RemoveAllElements()
		Select Case type
			Case "contactform"
				AddFormElement(TextType)
				' Replaces the generated "Text1"-style name with the localized label so the
				' submitted field name matches the caption.
				m_content("elements")(0)("variableName") = m_ResMan.GetString("RES_FFIELDNAME_NAME")
				m_content("elements")(0)("caption") = m_ResMan.GetString("RES_FFIELDNAME_NAME")

				AddFormElement(TextType)
				m_content("elements")(1)("variableName") = m_ResMan.GetString("RES_FFIELDNAME_EMAIL")
				m_content("elements")(1)("caption") = m_ResMan.GetString("RES_FFIELDNAME_EMAIL")

				AddFormElement(TextType)
				m_content("elements")(2)("variableName") = m_ResMan.GetString("RES_FFIELDNAME_MESSAGE")
				m_content("elements")(2)("caption") = m_ResMan.GetString("RES_FFIELDNAME_MESSAGE")
				' Turns the third text field into a textarea in BuildFormElementsHTML.
				m_content("elements")(2)("multiline") = "1"

				AddFormElement(SubmitType)
			Case "reservationform"
				AddFormElement(TextType)
				m_content("elements")(0)("variableName") = m_ResMan.GetString("RES_FFIELDNAME_NAME")
				m_content("elements")(0)("caption") = m_ResMan.GetString("RES_FFIELDNAME_NAME")

				AddFormElement(TextType)
				m_content("elements")(1)("variableName") = m_ResMan.GetString("RES_FFIELDNAME_PHONE")
				m_content("elements")(1)("caption") = m_ResMan.GetString("RES_FFIELDNAME_PHONE")

				AddFormElement(DatepickerType)
				m_content("elements")(2)("variableName") = m_ResMan.GetString("RES_FFIELDNAME_DATE")
				m_content("elements")(2)("caption") = m_ResMan.GetString("RES_FFIELDNAME_DATE")
				' Overwrites the default date again with the same day/month/year format that
				' AddFormElement uses.
				m_content("elements")(2)("defaultValue") = Now.Day.ToString() & "/" & Now.Month.ToString & "/" & Now.Year.ToString()

				AddFormElement(SubmitType)
			Case "orderform"
				AddFormElement(TextType)
				m_content("elements")(0)("variableName") = m_ResMan.GetString("RES_FFIELDNAME_NAME")
				m_content("elements")(0)("caption") = m_ResMan.GetString("RES_FFIELDNAME_NAME")

				AddFormElement(TextType)
				m_content("elements")(1)("variableName") = m_ResMan.GetString("RES_FFIELDNAME_EMAIL")
				m_content("elements")(1)("caption") = m_ResMan.GetString("RES_FFIELDNAME_EMAIL")

				AddFormElement(SelectboxType)
				m_content("elements")(2)("variableName") = m_ResMan.GetString("RES_FFIELDNAME_PRODUCT")
				m_content("elements")(2)("caption") = m_ResMan.GetString("RES_FFIELDNAME_PRODUCT")
				' Discards the four generic options; the first Add below turns this fresh value
				' into an array.
				m_content("elements")(2)("choices") = New JsonData

				m_content("elements")(2)("choices").Add(m_ResMan.GetString("RES_FFIELDNAME_PRODUCT") + " 1")
				m_content("elements")(2)("choices").Add(m_ResMan.GetString("RES_FFIELDNAME_PRODUCT") + " 2")
				m_content("elements")(2)("choices").Add(m_ResMan.GetString("RES_FFIELDNAME_PRODUCT") + " 3")
				m_content("elements")(2)("choices").Add(m_ResMan.GetString("RES_FFIELDNAME_PRODUCT") + " 4")

				AddFormElement(SubmitType)
			Case Else
				AddFormElement(TextType)
				AddFormElement(SubmitType)
		End Select
	End Sub

	'this sub removes all elements from the form
	Public Sub RemoveAllElements()
		' The fresh value is not typed as an array; it becomes one when AddFormElement first calls
		' Add on it.
		m_content("elements") = New JsonData()
	End Sub

	''' <summary>
	''' Writes a string in one of two layouts: a value of exactly 4095 characters is written bare,
	''' and any other length is wrapped in "#begin#" and "#end#" markers and split into pieces of at
	''' most 4095 characters. Example: 9000 characters give pieces of 4095, 4095 and 810. An empty
	''' value writes just the two markers.
	''' </summary>
	Protected Sub WriteString(ByRef fio As KernFileIO.KernFileIO, ByVal value As String)
		Dim substring As String = ""
		Dim WBUFFSIZE As Integer = 4095

		If value.Count = WBUFFSIZE Then
			fio.WriteString(value)
			Exit Sub
		Else
			fio.WriteString("#begin#")
			Dim countchar As Integer = 0
			While countchar < value.Count

				' The last piece takes whatever is left, so Substring never reads past the end.
				Dim len As Integer = If(countchar + WBUFFSIZE > value.Count, value.Count - countchar, WBUFFSIZE)
				substring = value.Substring(countchar, len)

				fio.WriteString(substring)
				countchar = countchar + WBUFFSIZE
			End While

			fio.WriteString("#end#")
		End If
	End Sub
	''' <summary>
	''' Mirror of WriteString: a first string other than "#begin#" is returned as the whole value,
	''' otherwise pieces are joined until "#end#".
	''' </summary>
	Protected Function ReadString(ByRef fio As KernFileIO.KernFileIO) As String
		Dim value As String = ""
		Dim substring As String = ""
		fio.LoadStringW(substring)
		If Not substring = "#begin#" Then
			value = substring
		Else
			fio.LoadStringW(substring)
			While Not substring = "#end#"
				' Line feeds are removed from every piece before joining, so the result holds
				' none.
				substring = substring.Replace(vbLf, "")
				value = value & substring
				fio.LoadStringW(substring)
			End While
		End If
		Return value
	End Function

	''' <summary>
	''' Restores m_content from the stored JSON text and fills keys that older saved data may lack.
	''' </summary>
	Public Overrides Function Load(ByVal fio As KernFileIO.KernFileIO) As Boolean
		Try

			Dim content As String = ReadString(fio)
			' A parse failure here falls through to the outer Catch, and the method reports False.
			m_content = JsonMapper.ToObject(content)

			Try
				' Run after parsing so the loaded tree gets a "validation" object and serial
				' fields that match the current licence.
				SetSerialAndActivation()

				' Missing font colors get the same Arial defaults that InitializeContent uses.
				If Not m_content("config").Contains("textfontcolorStr") Then m_content("config").Item("textfontcolorStr") = (New CLogFont("Arial", -11, 400)).fontcolorStr
				If Not m_content("config").Contains("submitfontcolorStr") Then m_content("config").Item("submitfontcolorStr") = (New CLogFont("Arial", -11, 400)).fontcolorStr
			Catch ex As Exception

			End Try

		Catch
			Return False
		End Try


		Return True
	End Function

	''' <summary>
	''' Marker text that this object type supplies through the base class.
	''' </summary>
	Public Overrides Function SetPageMarkerTag() As String

		Return "SIMPLEFORM {"
	End Function

	''' <summary>
	''' Writes the whole tree as JSON text; the following licence refresh changes only memory, so
	''' the saved copy holds the state from before that call.
	''' </summary>
	Public Overrides Function Save(ByVal fio As KernFileIO.KernFileIO) As Boolean


		Dim content As String = JsonMapper.ToJson(m_content)
		WriteString(fio, content)

		SetSerialAndActivation()

		Return True
	End Function

	''' <summary>
	''' Builds the visible form markup: an outer container named after the object, a form tag chosen
	''' by technologytype, hidden delivery fields for dataform, then the fields from
	''' BuildFormElementsHTML. rgbString, if given, wraps the result in an extra styled div.
	''' </summary>
	Protected Overrides Function BuildHTMLString(Optional rgbString As String = "") As String
		Dim strHTML As String = ""

		strHTML = strHTML & "<div id='" & ObjectName & "' class='element-container'>" & "<div class='subcontainer'>"
		If m_content("elements").Count = 0 Then
			' With no fields, the container opened above is dropped and only this placeholder
			' paragraph is returned.
			strHTML = "<p>Your form will appear here after you have added some elements to it.</p>"

		Else
			If Not rgbString = "" Then strHTML = "<div style='" & rgbString & ";'>" & strHTML
			' Dataform posts to a fixed mail service as multipart, so file upload fields can be
			' sent, while email, url and js use the config "action" value as the form target.
			If m_content("config")("technologytype").ToString = TechnologyDataform Then
				Dim action = "https://formmail.example/services/form2email3.php"
				' Submit and reset both call FireEvent with the form id ObjectName_form, which
				' FormBindSubmitReset in ExportToDHTML also targets.
				strHTML = strHTML & "<form technology='dataform' method='post' id='" & ObjectName & "_form' name='" & ObjectName & "_form' class='action-on-element-container' enctype='multipart/form-data' action='" & action & "' onsubmit=FireEvent('" & _
						  ObjectName & "_form','_OnSubmit') onreset=FireEvent('" & ObjectName & "_form','_OnReset')>" & vbLf
			ElseIf m_content("config")("technologytype").ToString = TechnologyEmail Then
				' Email forms post as text/plain, so file upload fields are not sent as files
				' under this technology.
				strHTML = strHTML & "<form technology='email' method='post' id='" & ObjectName & "_form' name='" & ObjectName & "_form' enctype='text/plain' action='" &
						  EscapeHtml(m_content("config")("action").ToString) & "' onsubmit=FireEvent('" & ObjectName & "_form','_OnSubmit') onreset=FireEvent('" & ObjectName & "_form','_OnReset')>" & vbLf

			ElseIf m_content("config")("technologytype").ToString = TechnologyUrl Then
				strHTML = strHTML & "<form technology='url' method='post' id='" & ObjectName & "_form' name='" & ObjectName & "_form' enctype='multipart/form-data' action='" & EscapeHtml(m_content("config")("action").ToString) & "' onsubmit=FireEvent('" & _
						  ObjectName & "_form','_OnSubmit') onreset=FireEvent('" & ObjectName & "_form','_OnReset')>" & vbLf

			ElseIf m_content("config")("technologytype").ToString = TechnologyJS Then

				' The js variant also copies the action text into a jscode attribute, and its name
				' attribute puts "_form" before ObjectName rather than after it.
				strHTML = strHTML & "<form jscode='" & EscapeHtml(m_content("config")("action").ToString) & "' technology='js' method=post id='" & ObjectName & "_form' name='_form" & ObjectName & "' enctype='multipart/form-data' action='" & _
							EscapeHtml(m_content("config")("action").ToString) & "' onsubmit=FireEvent('" & ObjectName & "_form','_OnSubmit') onreset=FireEvent('" & ObjectName & "_form','_OnReset')>" & vbLf
			End If

			If m_content("config")("technologytype").ToString = TechnologyDataform Then
				' From, subject and redirect come from config; the other hidden values are written
				' empty here.
				strHTML = strHTML & "<input type='hidden' name='lmcheck' value='0'>" & vbLf
				strHTML = strHTML & "<input type='hidden' name='lmserialwc' value=''>" & vbLf
				strHTML = strHTML & "<input type='hidden' name='lmto' value=''>" & vbLf
				strHTML = strHTML & "<input type='hidden' name='lmfrom' value='" & EscapeHtml(m_content("config")("from").ToString) & "'>" & vbLf
				strHTML = strHTML & "<input type='hidden' name='lmsubject' value='" & EscapeHtml(m_content("config")("subject").ToString) & "'>" & vbLf
				strHTML = strHTML & "<input type='hidden' name='lmadr' value='" & EscapeHtml(m_content("config")("redirectTo").ToString) & "'>" & vbLf

				strHTML = strHTML & "<input type='hidden' name='lmserial' value=''>" & vbLf
				strHTML = strHTML & "<input type='hidden' name='lmactivationkey' value=''>" & vbLf
				strHTML = strHTML & "<input type='hidden' name='lmserialemail' value=''>" & vbLf
			End If

			' Field markup goes inside the form tag so that every input is submitted with it.
			strHTML = strHTML & BuildFormElementsHTML()

			strHTML = strHTML & "</form>" & vbLf
			If Not rgbString = "" Then strHTML = strHTML & "</div>"
			strHTML = strHTML & "</div></div>"
		End If

		Return strHTML
	End Function

	''' <summary>
	''' Maps the stored validation code to the class string read by the validationEngine plugin
	''' bound in ExportDHTMLOtherScriptNext. Example: "5" gives required plus email format. Unknown
	''' codes get no rule.
	''' </summary>
	Public Function GetValidationClassString(ByVal validationNumber As String) As String
		Select Case validationNumber
			Case "0"
				Return ""
			Case "1"
				Return "validate[required]"
			Case "2"
				Return "validate[required,custom[onlyNumberSp]]" '- REQUIRED AND ONLY NUMBER
			Case "3"
				Return "validate[required,custom[onlyLetterSp]]" 'REQUIRED AND ONLY LETTER
			Case "4"
				Return "validate[required,custom[onlyLetterNumber]]" '- REQUIRED AND ONLY LETTER AND NUMBERS
			Case "5"
				Return "validate[required,custom[email]]" '- REQUIRED AND IS EMAIL
			Case "6"
				Return "validate[required,custom[phone]]" '- REQUIRED AND IS PHONE
			Case Else
				Return ""
		End Select
	End Function

	''' <summary>
	''' Renders each element in list order. Text, date, select and file fields get the id
	''' ObjectName_Label_i, where i is the element's index; ExportToDHTML rebuilds the same ids, so
	''' the two loops must keep walking the same list in the same order.
	''' </summary>
	Public Function BuildFormElementsHTML() As String
		Dim strHTML As String = ""
		Dim element As JsonData
		Dim className As String
		Dim IDPrefix As String = ObjectName & "_Label_"
		For i As Integer = 0 To m_content("elements").Count - 1
			element = m_content("elements")(i)
			className = ""
			Select Case element("type").ToString
				Case TextType
					' Only "0" gives a single-line input; any other multiline value renders a
					' textarea.
					If element("multiline").ToString = "0" Then
						className = className & " " & "form-element text-singleline-element"
						' The raw code is also kept as a validation-N class next to the plugin
						' rule classes.
						className = className & " validation-" & element("validation").ToString

						strHTML = strHTML & "<div>" &
								"<label class='form-text-label' for='" & IDPrefix & i.ToString() & "'>" & EscapeHtml(element("caption").ToString) & "</label>" &
								"<input row='1' id='" & IDPrefix & i.ToString() & "' class='" & className.Trim & " " & GetValidationClassString(element("validation").ToString) & "' data-prompt-position='topLeft'  data-theme='" & ObjectName & "' type='text' name='" & EscapeHtml(element("variableName").ToString) & "' value='" & EscapeHtml(element("defaultValue").ToString) & "' />" &
								"</div>"
					Else
						className = className & " " & "form-element text-multiline-element"
						className = className & " validation-" & element("validation").ToString

						strHTML = strHTML & "<div>" &
								"<label class='form-text-label' for='" & IDPrefix & i.ToString() & "'>" & EscapeHtml(element("caption").ToString) & "</label>" &
								"<textarea id='" & IDPrefix & i.ToString() & "' class='" & className.Trim & " " & GetValidationClassString(element("validation").ToString) & "' data-prompt-position='topLeft' data-theme='" & ObjectName & "' name='" & EscapeHtml(element("variableName").ToString) & "'>" & EscapeHtml(element("defaultValue").ToString) & "</textarea>" &
								"</div>"
					End If
				Case DatepickerType
					className = className & " " & "form-element"

					strHTML = strHTML & "<div>" &
							"<label class='form-text-label' for='" & IDPrefix & i.ToString() & "'>" & EscapeHtml(element("caption").ToString) & "</label>" &
							"<input id='" & IDPrefix & i.ToString() & "' class=' datepicker " & className.Trim & " " & GetValidationClassString(element("validation").ToString) & "' data-theme='" & ObjectName & "' type='text' name='" & EscapeHtml(element("variableName").ToString) & "' value='" & EscapeHtml(element("defaultValue").ToString) & "' />" &
							"</div>"
				Case SelectboxType
					className = className & " " & "form-element selectbox-element"

					strHTML = strHTML & "<div>" &
							"<label class='form-text-label' for='" & IDPrefix & i.ToString() & "'>" & EscapeHtml(element("caption").ToString) & "</label>" &
							"<select id='" & IDPrefix & i.ToString() & "' class='" & className.Trim & "' data-prompt-position='topLeft' data-theme='" & ObjectName & "' name='" & EscapeHtml(element("variableName").ToString) & "' id='" & EscapeHtml(element("variableName").ToString) & "'>"
					' An empty choice list still gets one blank option so the select is never
					' empty.
					If element("choices").Count = 0 Then
						strHTML = strHTML & "<option value=''></option>"

					Else
						For j As Integer = 0 To element("choices").Count - 1
							' Preselection compares the default with each choice as exact text, so
							' at most the matching options are marked.
							If element("defaultValue").ToString = element("choices")(j).ToString Then
								strHTML = strHTML & "<option data-theme='" & ObjectName & "' value='" & EscapeHtml(element("choices")(j).ToString()) & "' selected=" & Chr(34) & "selected" & Chr(34) & ">" & EscapeHtml(element("choices")(j).ToString) & "</option>"
							Else
								strHTML = strHTML & "<option data-theme='" & ObjectName & "' value='" & EscapeHtml(element("choices")(j).ToString()) & "'>" & EscapeHtml(element("choices")(j).ToString) & "</option>"
							End If
						Next
					End If
					strHTML = strHTML & "</select></div>"
				Case RadiobuttonType
					className = className & " " & "form-element radio-element"
					' Height reserves 20px per choice, so four choices reserve 80px.
					strHTML = strHTML & "<div style='min-height:" & element("choices").Count * 20 & "px'><span class='form-text-label form-moveleft'>" & EscapeHtml(element("caption").ToString) & "</span>"
					For j As Integer = 0 To element("choices").Count - 1
						strHTML = strHTML & "<div class='div-radio-element'>"
						If element("defaultValue").ToString = element("choices")(j).ToString Then
							' Each radio id is the variable name plus the choice index, such as
							' "Name-2", which the label's for attribute below repeats.
							strHTML = strHTML & "<input class='input-radio-element' data-theme='" & ObjectName & "' type=" & Chr(34) & "radio" & Chr(34) & " name=" & Chr(34) & EscapeHtml(element("variableName").ToString) & Chr(34) & " id=" & Chr(34) & EscapeHtml(element("variableName").ToString) & "-" & j.ToString & Chr(34) & " value=" & Chr(34) & EscapeHtml(element("choices")(j).ToString) & Chr(34) & " checked=" & Chr(34) & "checked" & Chr(34) & "/>" & vbLf
						Else
							strHTML = strHTML & "<input class='input-radio-element' data-theme='" & ObjectName & "' type=" & Chr(34) & "radio" & Chr(34) & " name=" & Chr(34) & EscapeHtml(element("variableName").ToString) & Chr(34) & " id=" & Chr(34) & EscapeHtml(element("variableName").ToString) & "-" & j.ToString & Chr(34) & " value=" & Chr(34) & EscapeHtml(element("choices")(j).ToString) & Chr(34) & "/>" & vbLf
						End If
						strHTML = strHTML & "<label class='label-radio-element form-text-label' for=" & Chr(34) & EscapeHtml(element("variableName").ToString) & "-" & j.ToString & Chr(34) & "><span><span></span></span>" & EscapeHtml(element("choices")(j).ToString) & "</label>" & vbLf
						strHTML = strHTML & "</div>" & vbLf
					Next
					strHTML = strHTML & "</div>" & vbLf
				' Checkboxes reuse the radio layout classes but get their own input type and name.
				Case CheckboxType
					className = className & " " & "form-element checkbox-element"
					strHTML = strHTML & "<div style='min-height:" & element("choices").Count * 20 & "px'><span class='form-text-label form-moveleft'>" & EscapeHtml(element("caption").ToString) & "</span>"
					For j As Integer = 0 To element("choices").Count - 1
						strHTML = strHTML & "<div  class='div-radio-element'>"
						' A choice is checked when its text appears in the defaultValue array.
						If (ValueExistsInJsonData(element("choices")(j).ToString, element("defaultValue"))) Then
							' The "[]" suffix on the name lets the posted values arrive as a list,
							' one entry per checked box.
							strHTML = strHTML & "<input class='input-radio-element' data-theme='" & ObjectName & "' type=" & Chr(34) & "checkbox" & Chr(34) & " name=" & Chr(34) & EscapeHtml(element("variableName").ToString) & "[]" & Chr(34) & " id=" & Chr(34) & EscapeHtml(element("variableName").ToString) & "-" & j.ToString & Chr(34) & " value=" & Chr(34) & EscapeHtml(element("choices")(j).ToString) & Chr(34) & " checked=" & Chr(34) & "checked" & Chr(34) & "/>" & vbLf
						Else
							strHTML = strHTML & "<input class='input-radio-element' data-theme='" & ObjectName & "' type=" & Chr(34) & "checkbox" & Chr(34) & " name=" & Chr(34) & EscapeHtml(element("variableName").ToString) & "[]" & Chr(34) & " id=" & Chr(34) & EscapeHtml(element("variableName").ToString) & "-" & j.ToString & Chr(34) & " value=" & Chr(34) & EscapeHtml(element("choices")(j).ToString) & Chr(34) & "/>" & vbLf
						End If
						strHTML = strHTML & "<label class='label-radio-element form-text-label' for=" & Chr(34) & EscapeHtml(element("variableName").ToString) & "-" & j.ToString & Chr(34) & "><span></span>" & EscapeHtml(element("choices")(j).ToString) & "</label>" & vbLf
						strHTML = strHTML & "</div>" & vbLf
					Next
					strHTML = strHTML & "</div>" & vbLf
				Case SwitchType
					className = className & " " & "form-element switch-element"

					' "0" preselects the first option and any other default preselects the second;
					' the posted values are "1" and "2".
					If (element("defaultValue").ToString = "0") Then
						strHTML = strHTML & "<div>" &
						"<label for='" & EscapeHtml(element("variableName").ToString) & "' class='form-text-label'>" & EscapeHtml(element("caption").ToString) & "</label>" &
						"<select class='" & className.Trim & "' data-theme='" & ObjectName & "' name='" & EscapeHtml(element("variableName").ToString) & "' id='" & EscapeHtml(element("variableName").ToString) & "' data-role='slider'>" &
						"<option value='1' selected='selected'>" & EscapeHtml(element("choice1Caption").ToString) & "</option>" &
						"<option value='2'>" & EscapeHtml(element("choice2Caption").ToString) & "</option>" & "</select>" & "</div>"
					Else
						strHTML = strHTML & "<div>" &
						"<label for='" & EscapeHtml(element("variableName").ToString) & "' class='form-text-label'>" & EscapeHtml(element("caption").ToString) & "</label>" &
						"<select class='" & className.Trim & "' data-theme='" & ObjectName & "' name='" & EscapeHtml(element("variableName").ToString) & "' id='" & EscapeHtml(element("variableName").ToString) & "' data-role='slider'>" &
						"<option value='1'>" & EscapeHtml(element("choice1Caption").ToString) & "</option>" &
						"<option value='2' selected='selected'>" & EscapeHtml(element("choice2Caption").ToString) & "</option>" & "</select>" & "</div>"
					End If
				Case SliderType
					className = className & " " & "form-element slider-element"

					strHTML = strHTML & "<div>" &
							"<p style='margin-top: 0px; padding-top: 0px;' class='form-text-label'>" & EscapeHtml(element("caption").ToString) & "</p>" &
							"<input class='" & className.Trim & "' data-theme='" & ObjectName & "' type='range' value='" & EscapeHtml(element("defaultValue").ToString) & "' min='" & element("min").ToString & "' max='" & element("max").ToString & "' name='" & EscapeHtml(element("variableName").ToString) & "' />" &
							"</div>"
				Case SubmitType
					className = className & " " & "form-element submit-element"
					' The onclick also calls FSubmit on the form found by id ObjectName_form.
					strHTML = strHTML & "<div>" &
							"<input class='btn " & className.Trim & "' type='submit' data-theme='" & ObjectName & "' value='" & EscapeHtml(element("caption").ToString) & "' onclick=" & Chr(34) & "if(is.ns) " & ObjectName & "_form=document.getElementById('" & ObjectName & "_form'); " & ObjectName & "_form.FSubmit();" & Chr(34) & "/>" &
							"</div>"
				' Separators get no id, but they still take up an index, so later fields keep the
				' same i used by ExportToDHTML.
				Case SeparatorType
					strHTML = strHTML & "<div><hr /></div>"

				Case FileUploadType
					className = className & " " & "form-element"

					strHTML = strHTML & "<div>" &
										"<label class='form-text-label' for='" & IDPrefix & i.ToString() & "'>" & EscapeHtml(element("caption").ToString) & "</label>" &
										"<input id='" & IDPrefix & i.ToString() & "' class=' " & className.Trim & " " & GetValidationClassString(element("validation").ToString) & "' data-theme='" & ObjectName & "' type='file' name='" & EscapeHtml(element("variableName").ToString) & "' />" &
										"</div>"

			End Select
		Next

		Return strHTML
	End Function

	''' <summary>
	''' Exact-text membership test over a JSON array; the loop never starts when the array is empty.
	''' </summary>
	Private Function ValueExistsInJsonData(ByVal value As String, ByVal jsondata As JsonData) As Boolean
		If jsondata.Count > 0 Then
			For j As Integer = 0 To jsondata.Count - 1
				If jsondata(j).ToString = value Then Return True

			Next
		End If
		Return False
	End Function

	''' <summary>
	''' Turns each UTF-16 character into four lowercase hex digits, padding shorter codes with
	''' zeros. Example: "A" becomes "0041", so the output is always four times the input length.
	''' </summary>
	Public Function StrToHex(ByVal str As String) As String
		Dim tempStr As String = ""
		Dim strLen As Integer = str.Length
		Dim tempStrSub As String
		Dim tempStrAscW As String
		For i As Integer = 1 To strLen
			tempStrSub = Mid(str, i, 1)
			tempStrAscW = Hex(AscW(tempStrSub)).ToLower()
			If tempStrAscW.Length = 1 Then
				tempStrAscW = "000" & tempStrAscW
			ElseIf tempStrAscW.Length = 2 Then
				tempStrAscW = "00" & tempStrAscW
			ElseIf tempStrAscW.Length = 3 Then
				tempStrAscW = "0" & tempStrAscW
			End If
			tempStr = tempStr & tempStrAscW
		Next
		Return tempStr
	End Function

	''' <summary>
	''' XORs each character with a key character, cycling through the key. Applying it twice with
	''' the same key returns the original text for the ASCII hex input used here.
	''' </summary>
	Public Function EnDecrypStr(ByVal sSecret As String) As String
		Dim j As Integer
		Dim i As Integer
		Dim ch As Integer
		Dim key2 As String
		Dim sStr As String
		Dim key As String
		sStr = sSecret
		key = "<ENCRYPTION_KEY>"
		key2 = ""
		j = key.Length
		For i = 1 To sStr.Length
			' ch is 1-based, but the remainder is 0 for every key-length multiple.
			ch = i Mod j
			' CInt(True) is -1 in VB, so when ch is 0 the index becomes j, the last key character.
			' Example: with a 4-character key, i = 4 uses position 4 and i = 5 wraps to position
			' 1.
			Dim c As Integer = Asc(Mid(key, ch - (j * (CInt(ch = 0))), 1))
			key2 = key2 + ChrW(Asc(Mid(sStr, i, 1)) Xor c)
		Next
		EnDecrypStr = key2
	End Function

	''' <summary>
	''' Writes five script variables, ObjectName_formv1 to _formv5, each holding one value passed
	''' through hex, XOR and hex again: the stored serial, the validation email, the "to" address,
	''' the licence serial and the activation key.
	''' </summary>
	Public Overrides Function ExportDHTMLOtherScriptPre(ByVal fio As KernFileIO.KernFileIO, ByVal zindex As Integer, ByVal fiojs As KernFileIO.KernFileIO) As Boolean
		' Requires config.validation to exist; InitializeContent and Load create it through
		' SetSerialAndActivation.
		Dim str As String = m_content("config")("validation")("serialNumber").ToString
		str = StrToHex(str)
		str = EnDecrypStr(str)
		' The second hex pass keeps the output to hex digits, since the XOR step can produce
		' characters that would not be printable.
		str = StrToHex(str)
		fiojs.WriteString("var " & ObjectName & "_formv1=""" & str & """")
		str = m_content("config")("validation")(TechnologyEmail).ToString
		str = StrToHex(str)
		str = EnDecrypStr(str)
		str = StrToHex(str)
		fiojs.WriteString("var " & ObjectName & "_formv2=""" & str & """")
		str = m_content("config")("to").ToString
		str = StrToHex(str)
		str = EnDecrypStr(str)
		str = StrToHex(str)
		fiojs.WriteString("var " & ObjectName & "_formv3=""" & str & """")

		Dim lic As CLMLicence
		lic = VBHelpers.GetLicence(m_kernel)
		' The result is not used here; the serial and key are read directly afterwards.
		lic.IsValid(0)
		str = lic.GetSerialNumber
		str = StrToHex(str)
		str = EnDecrypStr(str)
		str = StrToHex(str)

		fiojs.WriteString("var " & ObjectName & "_formv4=""" & str & """")

		lic.IsValid(0)
		str = lic.GetActivationKey
		str = StrToHex(str)
		str = EnDecrypStr(str)
		str = StrToHex(str)

		fiojs.WriteString("var " & ObjectName & "_formv5=""" & str & """")

		Return True
	End Function

	Public Overrides Function ExportCSSObject(ByVal fio As KernFileIO.KernFileIO, ByVal strCSSObj As String, ByVal strCSSFrame As String, ByVal userid As String, ByVal zindex As Integer, ByVal visible As Boolean, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As Boolean
		Dim dict As New Dictionary(Of String, String)
		' An empty dictionary is passed, so no extra style entries are added to the object's CSS.
		strCSSObj = updateStrCSSObj(strCSSObj, dict, Nothing)
		fio.WriteString(strCSSObj & BuildCSSString(""))
		Return True
	End Function

	Public Overrides Function ExportHTMLLayoutObjectPre(ByVal fio As KernFileIO.KernFileIO, ByVal strFrameStart As String, ByVal strFrameEnd As String, ByVal alt As String, ByVal userid As String, ByRef tab As Integer) As Boolean

		' The plain layout export passes no color, so no extra wrapper div is added.
		fio.WriteString(BuildHTMLString(""))
		Return True
	End Function

	''' <summary>
	''' Emits script that binds submit and reset for the form and registers each text, date, select
	''' and upload field by its label id with LMInputSimpleField.
	''' </summary>
	Public Overrides Function ExportToDHTML(ByVal fio As KernFileIO.KernFileIO, ByVal userid As String, ByVal strBaseParam As String) As Boolean
		Dim formname As String = ObjectName & "_form"

		'INITIALIZE FORM
		fio.WriteString("FormBindSubmitReset('" & formname & "');")

		Dim element As JsonData
		Dim labelname As String
		For i As Integer = 0 To m_content("elements").Count - 1
			element = m_content("elements")(i)
			' Built the same way as IDPrefix in BuildFormElementsHTML, with i counting every
			' element including the skipped ones, so the names match the rendered ids.
			labelname = ObjectName & "_Label_" & i.ToString

			' Radio, checkbox, switch, slider, submit and separator fields are not registered;
			' they have no label id in the rendered markup.
			If element("type").ToString = SubmitType Or element("type").ToString = RadiobuttonType Or element("type").ToString = CheckboxType Or element("type").ToString = SeparatorType Or element("type").ToString = SliderType Or element("type").ToString = SwitchType Then
				Continue For ' if these elements are selected ignore them.
			End If

			If element("type").ToString = TextType Then

				Dim valid As String = element("validation").ToString
				Dim val_date As String = "false"
				Dim val_email As String = "false"
				Dim val_phone As String = "false"
				Dim val_zip As String = "false"

				' Only codes "5" and "6" change a flag; every other code, and the date and zip
				' flags, stay false.
				Select Case valid
					Case "0"
					Case "1"
					Case "2"
					Case "3"
					Case "4"
					Case "5"
						val_email = "true"
					Case "6"
						val_phone = "true"
				End Select

				fio.WriteString("LMObjects[objindex++] = LMInputSimpleField('" & labelname & "','" & formname & "',1,1,0,null,0,null," & val_date & "," & val_email & "," & val_phone & "," & val_zip & ");")
			Else
				' Datepicker, selectbox and fileupload fields are registered with every validation
				' flag false.
				fio.WriteString("LMObjects[objindex++] = LMInputSimpleField('" & labelname & "','" & formname & "',1,1,0,null,0,null,false,false,false,false);")
			End If
		Next
		Return True
	End Function

	''' <summary>
	''' Runs the validation setup functions and then attaches validationEngine to the container id,
	''' which reads the validate[...] classes set by GetValidationClassString.
	''' </summary>
	Public Overrides Function ExportDHTMLOtherScriptNext(ByVal fio As KernFileIO.KernFileIO, ByVal zindex As Integer, ByVal fiojs As KernFileIO.KernFileIO) As Boolean

		fiojs.WriteString("InitFormValidationResources(language);")
		fiojs.WriteString("InitFormValidation();")

		fiojs.WriteString("jQuery18(""#" & ObjectName & """).validationEngine({autoPositionUpdate:true,autoHidePrompt:true});")

		'Initialize datepicker
		fiojs.WriteString("$('#" & ObjectName & " .datepicker').datepicker($.datepicker.regional[ $('html').attr('lang') ]);")

		Return True
	End Function

	Public Overrides Function GetPresetName() As String

		Return "Form"
	End Function

	Public Overrides Function GetPropertyClass() As Object
		Return m_netcomclass
	End Function


	Public Overrides Function GetInfo() As String
		Return ObjectName
	End Function


	''' <summary>
	''' Keeps config.validation in line with the licence. With an active licence and an empty stored
	''' serial, it copies the licence serial and key in. With an active licence and a non-empty
	''' serial, it keeps them. Without an active licence, or when the serial key is missing, it
	''' clears both. A new tree therefore gets empty values on the first call and is filled on a
	''' later call while activated.
	''' </summary>
	Public Sub SetSerialAndActivation()
		Dim lic As CLMLicence
		Dim bIsActivated As Boolean

		lic = VBHelpers.GetLicence(m_kernel)
		' IsValid returns a number, and any non-zero value counts as activated.
		bIsActivated = ((lic.IsValid(0)) <> 0)

		If Not m_content("config").Contains("validation") Then m_content("config")("validation") = New JsonData()
		' ExportDHTMLOtherScriptPre reads this key, so it is always created, even as an empty
		' string.
		If Not m_content("config")("validation").Contains(TechnologyEmail) Then m_content("config")("validation")(TechnologyEmail) = ""
		If (bIsActivated) And (m_content("config")("validation").Contains("serialNumber")) Then
			Select Case m_content("config")("validation")("serialNumber")

				Case ""
					m_content("config")("validation")("serialNumber") = lic.GetSerialNumber()
					m_content("config")("validation")("activationKey") = lic.GetActivationKey()
				Case Else ' serial not empty so it's a valid serial.

			End Select
		Else
			m_content("config")("validation")("serialNumber") = ""
			m_content("config")("validation")("activationKey") = ""
		End If
		' The licence object is released once the values are copied.
		lic.Dispose()
	End Sub

	Public Overrides Sub SetTabOptions(ByVal tab As Object)

	End Sub

	''' <summary>
	''' Copies only the JSON tree, through a round trip to text, so the copy shares no nodes with
	''' the source; obj must be an OBJSimpleForm or the cast throws.
	''' </summary>
	Public Overrides Sub CopyFrom(ByVal obj As KernelManageObject.CLMManageObject)
		Dim sourceForm As OBJSimpleForm = CType(obj, OBJSimpleForm)
		Dim source As String = JsonMapper.ToJson(sourceForm.m_content)
		m_content = JsonMapper.ToObject(source)
	End Sub

	Public Overrides Sub GetDefaultWH(ByRef w As Integer, ByRef h As Integer)
		' Default size for a newly placed form.
		w = 250
		h = 250
	End Sub

	Public Overrides Function WantLink() As Integer
		Return 0
	End Function

	Public Overrides Function WantDefaultMouseEvents() As Boolean
		Return False
	End Function

	Public Overrides Function WantDefaultVisualActions() As Boolean
		Return False
	End Function

	Public Overrides Function WantDefaultControlBarActions() As Boolean
		Return False
	End Function

	Public Overrides Sub SetTabPosition(ByVal tab As Object)
		' The flags passed here decide which position controls the tab offers for this object;
		' this object always shows the tab.
		tab.InitTP(m_objectwrp, True, True, True, False, False, True)
		tab.Visible = True
	End Sub

	''' <summary>
	''' "&amp;" must be replaced first so the entities added afterwards are not escaped again.
	''' Example: "&lt;" becomes "&amp;lt;" rather than "&amp;amp;lt;".
	''' </summary>
	Private Function EscapeHtml(ByVal str As String) As String
		Return str.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;").Replace("'", "&#39;")
	End Function

	Public Overrides Sub SetTabActions(ByVal tab As Object)
		tab.Visible = False
	End Sub

	''' <summary>
	''' After the base class applies the bag, a non-"NULL" SubmitColor or BackgroundColor stores the
	''' property's name, not its value, as the config color reference.
	''' </summary>
	Protected Overrides Sub ApplyPropertyBagToObject(ByRef jsonDataContent As JsonData)

		MyBase.ApplyPropertyBagToObject(jsonDataContent)
		Try
			If jsonDataContent.Contains("SubmitColor") AndAlso CStr(jsonDataContent.Item("SubmitColor")) <> "NULL" Then
				m_content("config")("color") = "SubmitColor"
			End If
			If jsonDataContent.Contains("BackgroundColor") AndAlso CStr(jsonDataContent.Item("BackgroundColor")) <> "NULL" Then
				m_content("config")("backgroundcolor") = "BackgroundColor"
			End If
		Catch


		End Try
	End Sub

End Class
