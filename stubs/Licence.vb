' Stands in for the host's font, licence and helper types. The licence always refuses:
' it is never valid and holds no serial number and no activation key.
Namespace LMUtilRes10

	Public Class CLogFont
		Public fontcolorStr As String = "ARGB:FF000000"

		Public Sub New(ByVal face As String, ByVal height As Integer, ByVal weight As Integer)
		End Sub
	End Class

End Namespace

Namespace LMHypAppWRP10

	Public Class CLMLicence
		Implements IDisposable

		Public Function IsValid(ByVal flags As Integer) As Integer
			Return 0
		End Function

		Public Function GetSerialNumber() As String
			Return ""
		End Function

		Public Function GetActivationKey() As String
			Return ""
		End Function

		Public Sub Dispose() Implements IDisposable.Dispose
		End Sub
	End Class

End Namespace

Namespace LMWebCreatorKernelRes10

	Public Module VBHelpers
		Public Function GetLicence(ByVal kernel As Object) As LMHypAppWRP10.CLMLicence
			Return New LMHypAppWRP10.CLMLicence()
		End Function
	End Module

End Namespace
