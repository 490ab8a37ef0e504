Imports MySql.Data.MySqlClient

Namespace Global.POSMySQL.POSControl

    ''' <summary>
    ''' Runs the report SQL on the connection that the caller opened; it never opens or closes it.
    ''' </summary>
    Public Class CDBUtil

        ''' <summary>
        ''' Returns the rows of a query in a DataTable whose cells the caller may overwrite. An SQL
        ''' error is thrown to the caller.
        ''' </summary>
        Public Function List(ByVal sql As String, ByVal objCnn As MySqlConnection) As DataTable
            Return List(sql, objCnn, New Object() {})
        End Function

        ''' <summary>
        ''' The same for a query whose values come as parameters, given as name and value pairs:
        ''' List("... Where ShopID = @ShopID", objCnn, "@ShopID", 2).
        ''' </summary>
        Friend Function List(ByVal sql As String, ByVal objCnn As MySqlConnection, ByVal ParamArray namesAndValues() As Object) As DataTable
            Dim dt As New DataTable
            Using cmd As New MySqlCommand(sql, objCnn)
                For i As Integer = 0 To namesAndValues.Length - 1 Step 2
                    cmd.Parameters.AddWithValue(CStr(namesAndValues(i)), namesAndValues(i + 1))
                Next
                Using da As New MySqlDataAdapter(cmd)
                    da.Fill(dt)
                End Using
            End Using
            For Each col As DataColumn In dt.Columns
                col.ReadOnly = False
                col.AllowDBNull = True
                col.MaxLength = -1
            Next
            Return dt
        End Function

        ''' <summary>
        ''' Runs one statement and returns the number of rows it changed.
        ''' </summary>
        Public Function sqlExecute(ByVal sql As String, ByVal objCnn As MySqlConnection) As Integer
            Using cmd As New MySqlCommand(sql, objCnn)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

    End Class

End Namespace
