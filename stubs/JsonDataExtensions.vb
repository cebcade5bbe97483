' Stands in for two members that the host's copy of LitJson has and the served LitJson 0.19.0 lacks;
' both hand on to LitJson's own members.
Imports System.Runtime.CompilerServices

Namespace LitJson

	Public Module JsonDataExtensions
		<Extension()>
		Public Sub InitArray(ByVal data As JsonData)
			data.SetJsonType(JsonType.Array)
		End Sub

		<Extension()>
		Public Function Contains(ByVal data As JsonData, ByVal key As String) As Boolean
			Return data.ContainsKey(key)
		End Function
	End Module

End Namespace
