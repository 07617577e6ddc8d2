' Stand-in for the maker's helper library: the connection, option values, stored procedure results,
' the client's name and error texts, read from MariaDB.
Namespace Web.Help
    Public Enum ErrorMsgFormat
        FullException
    End Enum

    Public Class Helper
        ''' <summary>The connection string comes from BILLPRINT_DB, else the database on this machine.</summary>
        Public Shared Function GetConnection() As DbConnection
            Return New MySqlConnection(If(Environment.GetEnvironmentVariable("BILLPRINT_DB"), "Server=localhost;Database=billprint;User ID=billprint;Password=billprint"))
        End Function

        Public Shared Function GetDataAdapter() As DbDataAdapter
            Return New MySqlDataAdapter
        End Function

        ''' <summary>
        ''' The first column of the first row that the procedure returns for the values in order, "" where
        ''' there is no row, or the error text where it fails.
        ''' </summary>
        Public Shared Function GetResult4StoredProcedure(ByVal procedureName As String, ByVal ParamArray values() As Object) As String
            Try
                Using con As DbConnection = GetConnection()
                    con.Open()
                    Dim names = Enumerable.Range(0, values.Length).Select(Function(i) "@p" & i)
                    Return Convert.ToString(Scalar(con, Nothing, "CALL " & procedureName & "(" & String.Join(",", names) & ")", values))
                End Using
            Catch ex As Exception
                Return FormatErrorMessage(ex, ErrorMsgFormat.FullException)
            End Try
        End Function

        ''' <summary>The option's value for the store, Nothing where it is not set.</summary>
        Public Shared Function GetOptionValue(ByVal moduleCode As Integer, ByVal optionCode As Integer, ByVal storeCode As Integer, ByVal con As DbConnection, ByVal transaction As DbTransaction) As String
            Return CStr(Scalar(con, transaction, "SELECT OptionValue FROM OptionValues WHERE ModuleCode = @p0 AND OptionCode = @p1 AND StoreCode = @p2", moduleCode, optionCode, storeCode))
        End Function

        ''' <summary>The messages of the exception and of each exception inside it.</summary>
        Public Shared Function FormatErrorMessage(ByVal ex As Exception, ByVal format As ErrorMsgFormat) As String
            Dim text As String = ex.GetType.Name & ": " & ex.Message
            If ex.InnerException IsNot Nothing Then text &= " ---> " & FormatErrorMessage(ex.InnerException, format)
            Return text
        End Function

        ''' <summary>Runs the SQL with the values as @p0, @p1, ... and returns the first column of the first row.</summary>
        Friend Shared Function Scalar(ByVal con As DbConnection, ByVal transaction As DbTransaction, ByVal sql As String, ByVal ParamArray values() As Object) As Object
            Using cmd As DbCommand = con.CreateCommand
                cmd.CommandText = sql
                cmd.Transaction = transaction
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.Add(Factory.CreateParameter(con, "@p" & i, values(i)))
                Next
                Return cmd.ExecuteScalar
            End Using
        End Function
    End Class

    Public Class Setup
        Public Shared Function GetClientName(ByVal con As DbConnection) As String
            Return Convert.ToString(Helper.Scalar(con, Nothing, "SELECT ClientName FROM Setup"))
        End Function
    End Class
End Namespace
