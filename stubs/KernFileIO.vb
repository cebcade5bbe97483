' Stands in for the host's project and export file: a small working replacement that writes
' records as lines of a UTF-8 text file and reads them back in the order they were written.
Imports System.IO
Imports System.Text

Namespace KernFileIO

	Public Class KernFileIO
		Implements IDisposable

		Private m_writer As StreamWriter
		Private m_reader As StreamReader

		Public Sub New(ByVal path As String, ByVal forWriting As Boolean)
			If forWriting Then
				m_writer = New StreamWriter(path, False, New UTF8Encoding(False))
				m_writer.NewLine = vbLf
			Else
				m_reader = New StreamReader(path, Encoding.UTF8)
			End If
		End Sub

		Public Sub WriteString(ByVal text As String)
			m_writer.WriteLine(text)
		End Sub

		Public Sub LoadStringW(ByRef text As String)
			text = m_reader.ReadLine()
			If text Is Nothing Then Throw New EndOfStreamException()
		End Sub

		Public Sub Dispose() Implements IDisposable.Dispose
			If m_writer IsNot Nothing Then m_writer.Dispose()
			If m_reader IsNot Nothing Then m_reader.Dispose()
		End Sub
	End Class

End Namespace
