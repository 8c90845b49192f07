' OLE DB stand-in: OleDbParameterCollection keeps the values of an OleDbCommand's positional ? parameters
' in the order they were added; their names are not used for binding.
Namespace Global.System.Data.OleDb
    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New Collections.Generic.List(Of Object)

        Public Sub AddWithValue(parameterName As String, value As Object)
            Values.Add(value)
        End Sub
    End Class
End Namespace
