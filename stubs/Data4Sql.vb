' Stand-in for the maker's data library: parameters of the connection's own provider.
Namespace Shopaid.Data4Sql
    Public Class Factory
        Public Shared Function CreateParameter(ByVal con As DbConnection, ByVal name As String, ByVal value As Object) As DbParameter
            Dim param As DbParameter = DbProviderFactories.GetFactory(con).CreateParameter
            param.ParameterName = name
            param.Value = value
            Return param
        End Function
    End Class
End Namespace
