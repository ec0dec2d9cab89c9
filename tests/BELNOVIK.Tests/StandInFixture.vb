Imports SqlServerStandIn

''' <summary>
''' Starts the SQL Server stand-in on a free loopback port, with a People table of two rows.
''' </summary>
Public Class StandInFixture
    Public ReadOnly ConnectionString As String

    Public Sub New()
        Dim server As New TdsServer(0)
        server.Start()
        ConnectionString = "Data Source=127.0.0.1," & server.Port & ";User ID=sa;Password=any;Encrypt=False"
        SqlHelper.ExecuteNonQuery(ConnectionString,
            "CREATE TABLE People (Id INT, Name NVARCHAR(50), Age INT);" &
            "INSERT INTO People (Id, Name, Age) VALUES (1, 'Anna', 30);" &
            "INSERT INTO People (Id, Name, Age) VALUES (2, 'Ben', NULL);", New SqlParameter() {})
    End Sub
End Class

<CollectionDefinition("StandIn")>
Public Class StandInCollection
    Implements ICollectionFixture(Of StandInFixture)
End Class
