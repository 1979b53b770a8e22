Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraEditors
Imports System.Security.Permissions
Imports DevExpress.XtraEditors.Filtering

Public Class Serialiser


	Public Sub New()
	End Sub

	''' <summary>
	''' FileMode.Create overwrites any existing file, and BinaryFormatter writes the whole settings
	''' object graph.
	''' </summary>
	Public Sub SerializeObject(filename As String, objectToSerialize As MPSettings)
		Dim stream As Stream = File.Open(filename, FileMode.Create)
		Dim bFormatter As New BinaryFormatter()
		bFormatter.Serialize(stream, objectToSerialize)
		stream.Close()
	End Sub

	''' <summary>
	''' Throws if the file is missing, and throws InvalidCastException if the file holds another
	''' type. The Finally block closes the stream in either case.
	''' </summary>
	Public Function DeSerializeObject(filename As String) As MPSettings
		Dim stream As Stream = File.Open(filename, FileMode.Open)
		Try
			Dim bFormatter As New BinaryFormatter()
			Return CType(bFormatter.Deserialize(stream), MPSettings)
		Finally
			stream.Close()
		End Try
	End Function
End Class
