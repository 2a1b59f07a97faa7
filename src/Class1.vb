''' <summary>
''' Holds one shared SQL Server connection object, created empty, for the whole program.
''' </summary>
Public Class Class1

    Public Shared sqlconn As New SqlClient.SqlConnection

End Class
