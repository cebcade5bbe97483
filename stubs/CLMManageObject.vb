' Stands in for the host: the web-page editor's base classes of its objects, which the host is not to be had here.
Imports LitJson

Namespace KernelManageObject

	Public Class CLMManageObject
		Public ObjectName As String = ""
		Public m_kernel As Object
		Public m_objectwrp As Object

		Public Overridable Function Load(ByVal fio As KernFileIO.KernFileIO) As Boolean
			Return False
		End Function

		Public Overridable Function Save(ByVal fio As KernFileIO.KernFileIO) As Boolean
			Return False
		End Function

		Public Overridable Function SetPageMarkerTag() As String
			Return ""
		End Function

		Public Overridable Function ExportDHTMLOtherScriptPre(ByVal fio As KernFileIO.KernFileIO, ByVal zindex As Integer, ByVal fiojs As KernFileIO.KernFileIO) As Boolean
			Return False
		End Function

		Public Overridable Function ExportCSSObject(ByVal fio As KernFileIO.KernFileIO, ByVal strCSSObj As String, ByVal strCSSFrame As String, ByVal userid As String, ByVal zindex As Integer, ByVal visible As Boolean, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As Boolean
			Return False
		End Function

		Public Overridable Function ExportHTMLLayoutObjectPre(ByVal fio As KernFileIO.KernFileIO, ByVal strFrameStart As String, ByVal strFrameEnd As String, ByVal alt As String, ByVal userid As String, ByRef tab As Integer) As Boolean
			Return False
		End Function

		Public Overridable Function ExportToDHTML(ByVal fio As KernFileIO.KernFileIO, ByVal userid As String, ByVal strBaseParam As String) As Boolean
			Return False
		End Function

		Public Overridable Function ExportDHTMLOtherScriptNext(ByVal fio As KernFileIO.KernFileIO, ByVal zindex As Integer, ByVal fiojs As KernFileIO.KernFileIO) As Boolean
			Return False
		End Function

		Public Overridable Function GetPresetName() As String
			Return ""
		End Function

		Public Overridable Function GetPropertyClass() As Object
			Return Nothing
		End Function

		Public Overridable Function GetInfo() As String
			Return ""
		End Function

		Public Overridable Sub SetTabOptions(ByVal tab As Object)
		End Sub

		Public Overridable Sub CopyFrom(ByVal obj As CLMManageObject)
		End Sub

		Public Overridable Sub GetDefaultWH(ByRef w As Integer, ByRef h As Integer)
		End Sub

		Public Overridable Function WantLink() As Integer
			Return 0
		End Function

		Public Overridable Function WantDefaultMouseEvents() As Boolean
			Return False
		End Function

		Public Overridable Function WantDefaultVisualActions() As Boolean
			Return False
		End Function

		Public Overridable Function WantDefaultControlBarActions() As Boolean
			Return False
		End Function

		Public Overridable Sub SetTabPosition(ByVal tab As Object)
		End Sub

		Public Overridable Sub SetTabActions(ByVal tab As Object)
		End Sub
	End Class

	' Stands in for the host: the base of objects that take the theme's colours and CSS.
	Public Class CLMManageObjectSnap
		Inherits CLMManageObject

		Protected Overridable Function BuildHTMLString(Optional rgbString As String = "") As String
			Return ""
		End Function

		Protected Overridable Sub ApplyPropertyBagToObject(ByRef jsonDataContent As JsonData)
		End Sub

		' The host hands an object its theme's property bag as JSON text.
		Public Sub SetPropertyBag(ByVal json As String)
			Dim bag As JsonData = JsonMapper.ToObject(json)
			ApplyPropertyBagToObject(bag)
		End Sub

		' Adds each of the given CSS properties to the object's rule, before its closing brace.
		Public Function updateStrCSSObj(ByVal strCSSObj As String, ByVal properties As Dictionary(Of String, String), ByVal frame As Object) As String
			Dim declarations As String = String.Concat(properties.Select(Function(pair) pair.Key & ":" & pair.Value & ";"))
			Dim closing As Integer = strCSSObj.LastIndexOf("}"c)
			If closing < 0 Then Return strCSSObj & declarations
			Return strCSSObj.Insert(closing, declarations)
		End Function

		Public Function BuildCSSString(ByVal rgbString As String) As String
			Return rgbString
		End Function
	End Class

	' Stands in for the host's tab, on which an object sets up its position and actions.
	Public Class CLMObjectTab
		Public Visible As Boolean
		Public ObjectWrapper As Object
		Public Options As Boolean()

		Public Sub InitTP(ByVal objectwrp As Object, ByVal ParamArray options As Boolean())
			ObjectWrapper = objectwrp
			Me.Options = options
		End Sub
	End Class

End Namespace
