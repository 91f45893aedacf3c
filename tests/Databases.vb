''' <summary>
''' Fresh databases for tests: a file made from a T-SQL schema by the SQL Server stand-in.
''' </summary>
Public Module Databases
    Public Function Create(schema As String) As String
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath, "proofs-db-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Dim file = IO.Path.Combine(folder, "data.db")
        SqlServerStandIn.Program.Main({file, schema})
        AppDomain.CurrentDomain.SetData("DataDirectory", folder)
        Return file
    End Function

    Public ReadOnly Property TestData As String
        Get
            Return IO.Path.Combine(WebSite.RepoRoot, "tests", "Data")
        End Get
    End Property
End Module
