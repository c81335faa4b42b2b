' Starts the SQL Server stand-in once for all the tests, which run one after another on its database.
Public Class StandInFixture
    Public Sub New()
        SqlServer.SqlServerStandIn.Start("Employees.sql")
    End Sub
End Class

<CollectionDefinition("Database")>
Public Class DatabaseCollection
    Implements ICollectionFixture(Of StandInFixture)
End Class
