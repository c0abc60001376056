Imports Mono.Data.Sqlite

''' <summary>
''' A fresh PMS database for a test: a new SQLite file in the temp folder made from src/schema.sql,
''' the test data of tests/pms-data.sql (its top comment tells what each row is for) and any further
''' SQLite statements given.
''' </summary>
Public Module TestDb
    ''' <summary>Returns the OLE DB connection string of the new file, as the PMS program hands it over.</summary>
    Public Function Create(Optional extraSql As String = "") As String
        Dim file As String = IO.Path.Combine(IO.Path.GetTempPath(), "pms-" & Guid.NewGuid().ToString("N") & ".db")
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Using con As New SqliteConnection("Data Source=" & file)
            con.Open()
            For Each sql As String In {IO.File.ReadAllText(IO.Path.Combine(folder, "schema.sql")), IO.File.ReadAllText(IO.Path.Combine(folder, "pms-data.sql")), extraSql}
                If sql.Trim() = "" Then Continue For
                Using cmd As New SqliteCommand(sql, con)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
        Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & file
    End Function
End Module
