' Stand-in for the COM classes ADODB.Connection and ADOX.Catalog (Microsoft ADO and ADO Extensions,
' over the Jet/ACE engine), which Linux doesn't have: made by CreateObject under those ProgIds, they
' list the tables of the SQLite file the connection string names.
Imports System.Runtime.InteropServices

Namespace ADODB
    <ComVisible(True), ProgId("ADODB.Connection")>
    Public Class Connection
        Public Property ConnectionString As String = ""
        Private con As OleDb.OleDbConnection

        Public Sub Open(Optional connectionString As String = Nothing, Optional userID As Object = Nothing, Optional password As Object = Nothing, Optional options As Object = Nothing)
            If connectionString IsNot Nothing Then Me.ConnectionString = connectionString
            con = New OleDb.OleDbConnection(Me.ConnectionString)
            con.Open()
        End Sub

        Public Sub Close()
            con.Close()
        End Sub
    End Class
End Namespace

Namespace ADOX
    <ComVisible(True), ProgId("ADOX.Catalog")>
    Public Class Catalog
        ''' <summary>An ADODB.Connection or a connection string.</summary>
        Public Property ActiveConnection As Object

        ''' <summary>The tables (and views) of the database, by name.</summary>
        Public ReadOnly Property Tables As List(Of Table)
            Get
                Dim text As String = If(TypeOf ActiveConnection Is ADODB.Connection, DirectCast(ActiveConnection, ADODB.Connection).ConnectionString, CStr(ActiveConnection))
                Using con As New OleDb.OleDbConnection(text)
                    con.Open()
                    Using cmd As New SqliteCommand("Select name From sqlite_master Where type In ('table','view') Order By name", con.Sqlite)
                        Using reader As SqliteDataReader = cmd.ExecuteReader()
                            Dim list As New List(Of Table)
                            While reader.Read()
                                list.Add(New Table With {.Name = reader.GetString(0)})
                            End While
                            Return list
                        End Using
                    End Using
                End Using
            End Get
        End Property
    End Class

    Public Class Table
        Public Property Name As String
    End Class
End Namespace
