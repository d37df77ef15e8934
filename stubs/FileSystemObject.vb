' Stand-in for the COM class Scripting.FileSystemObject, which Mono does not have: CreateObject finds
' it by its ProgId. Only what FileAccess calls, reading and writing text files through System.IO.
<Runtime.InteropServices.ProgId("Scripting.FileSystemObject")>
Public Class FileSystemObject
	' IOMode 1 (for reading) and Format 0 (ASCII) are the only ones FileAccess asks for.
	Public Function OpenTextFile(ByVal FileName As String, Optional ByVal IOMode As Integer = 1, Optional ByVal Create As Boolean = False, Optional ByVal Format As Integer = 0) As TextStream
		Return New TextStream(New IO.StreamReader(FileName, Text.Encoding.ASCII), Nothing)
	End Function

	Public Function CreateTextFile(ByVal FileName As String, Optional ByVal Overwrite As Boolean = True) As TextStream
		Dim file As New IO.FileStream(FileName, If(Overwrite, IO.FileMode.Create, IO.FileMode.CreateNew))
		Return New TextStream(Nothing, New IO.StreamWriter(file, Text.Encoding.ASCII))
	End Function
End Class

Public Class TextStream
	Private ReadOnly reader As IO.StreamReader
	Private ReadOnly writer As IO.StreamWriter

	Friend Sub New(ByVal reader As IO.StreamReader, ByVal writer As IO.StreamWriter)
		Me.reader = reader
		Me.writer = writer
	End Sub

	Public ReadOnly Property AtEndOfStream As Boolean
		Get
			Return reader.Peek() < 0
		End Get
	End Property

	Public Function ReadLine() As String
		Return reader.ReadLine()
	End Function

	Public Function ReadAll() As String
		Return reader.ReadToEnd()
	End Function

	Public Sub Close()
		If reader IsNot Nothing Then reader.Close()
		If writer IsNot Nothing Then writer.Close()
	End Sub
End Class
