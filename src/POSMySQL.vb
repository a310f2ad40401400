Imports MySql.Data.MySqlClient
Imports System.Web.Configuration

Namespace POSMySQL.POSControl
    Public Class CDBUtil
        Public Function EstablishConnection() As MySqlConnection
            ' Reads the "POS" connection string from the web configuration and opens it before
            ' returning; closing it is left to the caller.
            Dim objCnn As New MySqlConnection(WebConfigurationManager.ConnectionStrings("POS").ConnectionString)
            objCnn.Open()
            Return objCnn
        End Function

        ' Runs a SELECT whose values are given as @p0, @p1, ...
        Public Function List(ByVal sqlStatement As String, ByVal objCnn As MySqlConnection, ByVal ParamArray values() As Object) As DataTable
            Dim cmd As New MySqlCommand(sqlStatement, objCnn)
            For i As Integer = 0 To values.Length - 1
                ' Values are named by position, so the SQL must use @p0 for the first value, @p1
                ' for the next, and so on; LoadDocumentDetail passes docID, shopID and langID as
                ' @p0, @p1 and @p2.
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim dt As New DataTable
            Call New MySqlDataAdapter(cmd).Fill(dt)
            Return dt
        End Function

        ' One object of type T a row, its public fields set from the columns of the same name.
        Public Shared Function ToList(Of T As New)(ByVal dt As DataTable) As List(Of T)
            Dim result As New List(Of T)
            For Each row As DataRow In dt.Rows
                Dim item As New T
                For Each field As Reflection.FieldInfo In GetType(T).GetFields
                    ' DataColumnCollection.Contains ignores case; a field with no column or a
                    ' DBNull value keeps its default, and Convert.ChangeType throws if a value
                    ' can't become the field's type.
                    If dt.Columns.Contains(field.Name) AndAlso Not IsDBNull(row(field.Name)) Then field.SetValue(item, Convert.ChangeType(row(field.Name), field.FieldType))
                Next
                result.Add(item)
            Next
            Return result
        End Function
    End Class
End Namespace
