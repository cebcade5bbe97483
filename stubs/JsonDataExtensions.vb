' Stands in for JsonData.Contains(key), which the served LitJson 0.19.0 has only as the hidden
' IDictionary.Contains; it hands on to LitJson's own ContainsKey.
Imports System.Runtime.CompilerServices

Namespace LitJson

	Public Module JsonDataExtensions
		<Extension()>
		Public Function Contains(ByVal data As JsonData, ByVal key As String) As Boolean
			Return data.ContainsKey(key)
		End Function
	End Module

End Namespace
