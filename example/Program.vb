' Plays the host's part: creates the real OBJSimpleForm, saves it into a project file,
' loads it back and exports it as the web-page editor would.
Imports System.IO
Imports KernelManageObject

Module Program
	Private Const ObjectName As String = "Form1"

	''' <summary>
	''' Dispatches on the first argument: "new" needs a file and a template, and any further
	''' arguments are field types; "export" needs a file and an output folder, plus an optional
	''' property bag as JSON text. Anything else prints the usage and returns 2, and a form that
	''' cannot be loaded returns 1.
	''' </summary>
	Function Main(ByVal args As String()) As Integer
		If args.Length >= 3 AndAlso args(0) = "new" Then Return NewForm(args(1), args(2), args.Skip(3))
		If args.Length >= 3 AndAlso args(0) = "export" Then Return Export(args(1), args(2), If(args.Length > 3, args(3), Nothing))
		Console.Error.WriteLine("usage: new FILE TEMPLATE [FIELDTYPE ...] | export FILE OUTDIR [PROPERTYBAG]")
		Return 2
	End Function

	Private Function NewForm(ByVal file As String, ByVal template As String, ByVal fieldtypes As IEnumerable(Of String)) As Integer
		Dim form As New OBJSimpleForm()
		' Exported ids are built from this name, such as 'Form1_form' and 'Form1_Label_2' in the
		' export tests, so Export gives the same name to each instance it creates.
		form.ObjectName = ObjectName
		form.InitializeContent()
		' The template replaces the default contact fields: "reservationform" gives Name, Phone,
		' Date and Submit1, and an unknown name gives only Text1 and Submit1.
		form.InitializeElements(template)
		For Each fieldtype As String In fieldtypes
			' Each added field gets a name that no other field has, so adding "text" twice to the
			' reservation form yields Text1 and then Text2.
			form.AddFormElement(fieldtype)
		Next
		' True opens the file for writing and replaces any existing file.
		Using fio As New KernFileIO.KernFileIO(file, True)
			form.Save(fio)
		End Using
		' Prints every field's variable name in stored order, so the caller sees the names given
		' to the added fields.
		For i As Integer = 0 To form.m_content("elements").Count - 1
			Console.WriteLine(form.m_content("elements")(i)("variableName").ToString)
		Next
		Return 0
	End Function

	Private Function Export(ByVal file As String, ByVal outdir As String, ByVal propertyBag As String) As Integer
		Dim form As New OBJSimpleForm()
		form.ObjectName = ObjectName
		' Return inside the Using block still closes the reader before exiting with 1.
		Using fio As New KernFileIO.KernFileIO(file, False)
			If Not form.Load(fio) Then
				Console.Error.WriteLine(file & ": not a form that can be loaded")
				Return 1
			End If
		End Using
		' The bag is applied before the copy is made, so the copy carries the colours the bag set.
		If propertyBag IsNot Nothing Then form.SetPropertyBag(propertyBag)

		Dim copy As New OBJSimpleForm()
		copy.ObjectName = ObjectName
		' The export runs on an independent copy, because later changes to the source do not reach
		' it.
		copy.CopyFrom(form)

		Dim w, h As Integer
		' If the call sets neither value, w and h stay 0.
		copy.GetDefaultWH(w, h)
		Directory.CreateDirectory(outdir)
		Using html As New KernFileIO.KernFileIO(Path.Combine(outdir, "page.html"), True)
			copy.ExportHTMLLayoutObjectPre(html, "", "", "", "", 0)
		End Using
		Using css As New KernFileIO.KernFileIO(Path.Combine(outdir, "page.css"), True)
			' For w = h = 250 this gives "#Form1
			' {position:absolute;left:0px;top:0px;width:250px;height:250px;z-index:1;}", and
			' ExportCSSObject writes the rule back followed by a newline.
			Dim rule As String = "#" & ObjectName & " {position:absolute;left:0px;top:0px;width:" & w & "px;height:" & h & "px;z-index:1;}"
			copy.ExportCSSObject(css, rule, "", "", 1, True, 0, 0, w, h)
		End Using
		Using js As New KernFileIO.KernFileIO(Path.Combine(outdir, "page.js"), True)
			' One file serves as both script targets, and the order Pre, ToDHTML, Next puts the
			' variable declarations first, then each field's start-up line, then the validation
			' set-up.
			copy.ExportDHTMLOtherScriptPre(js, 1, js)
			copy.ExportToDHTML(js, "", "")
			copy.ExportDHTMLOtherScriptNext(js, 1, js)
		End Using

		Console.WriteLine("GetPresetName: " & copy.GetPresetName())
		Console.WriteLine("SetPageMarkerTag: " & copy.SetPageMarkerTag())
		Console.WriteLine("GetInfo: " & copy.GetInfo())
		Console.WriteLine("GetDefaultWH: " & w & " x " & h)
		Console.WriteLine("WantLink: " & copy.WantLink())
		Console.WriteLine("WantDefaultMouseEvents: " & copy.WantDefaultMouseEvents())
		Console.WriteLine("WantDefaultVisualActions: " & copy.WantDefaultVisualActions())
		Console.WriteLine("WantDefaultControlBarActions: " & copy.WantDefaultControlBarActions())
		Console.WriteLine("GetPropertyClass gave an object: " & (copy.GetPropertyClass() IsNot Nothing))
		Dim tab As New CLMObjectTab()
		copy.SetTabPosition(tab)
		Console.WriteLine("SetTabPosition: tab visible " & tab.Visible & ", options " & String.Join(",", tab.Options))
		copy.SetTabActions(tab)
		Console.WriteLine("SetTabActions: tab visible " & tab.Visible)
		Return 0
	End Function
End Module
