''' <summary>
''' A database of the tests' own on the stand-in server (EDD_CONNECTION names the server), made
''' anew from stubs/db/schema.sql, with the rows a test inserts; while it is in use the example
''' host connects to it.
''' </summary>
Public Class TestDatabase
    Implements IDisposable

    Private ReadOnly _Server As String = Environment.GetEnvironmentVariable("EDD_CONNECTION")
    Public ReadOnly ConnectionString As String

    ''' <summary>Makes the database with the one facility it selects; more of its columns may follow in pairs.</summary>
    Public Sub New(ByVal facilityCode As String, ByVal ParamArray facilityColumns As Object())
        If String.IsNullOrEmpty(_Server) Then Throw New InvalidOperationException("EDD_CONNECTION is not set: start stubs/db/start")
        Dim builder As New MySqlConnector.MySqlConnectionStringBuilder(_Server) With {.Database = "edd_test"}
        ConnectionString = builder.ConnectionString
        Execute("DROP DATABASE IF EXISTS edd_test; CREATE DATABASE edd_test", _Server)
        Execute("SET SESSION sql_mode = 'ORACLE'; " & IO.File.ReadAllText(Repo.Path("stubs/db/schema.sql")))
        Insert("dt_facility", New Object() {"facility_id", 1, "facility_code", facilityCode, "facility_name", "Test facility " & facilityCode}.Concat(facilityColumns).ToArray)
        Environment.SetEnvironmentVariable("EDD_CONNECTION", ConnectionString)
        Environment.SetEnvironmentVariable("EDD_FACILITY", facilityCode)
    End Sub

    Private Sub Execute(ByVal sql As String, Optional ByVal connection As String = Nothing)
        Using cn As New MySqlConnector.MySqlConnection(If(connection, ConnectionString)), command As New MySqlConnector.MySqlCommand(sql, cn)
            cn.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Inserts one row: column names and values in pairs, the values as parameters.</summary>
    Public Sub Insert(ByVal table As String, ByVal ParamArray pairs As Object())
        Dim names As New List(Of String)
        Using cn As New MySqlConnector.MySqlConnection(ConnectionString), command As New MySqlConnector.MySqlCommand("", cn)
            For i As Integer = 0 To pairs.Length - 1 Step 2
                names.Add(CStr(pairs(i)))
                command.Parameters.AddWithValue("@p" & i, pairs(i + 1))
            Next
            command.CommandText = String.Format("INSERT INTO {0} ({1}) VALUES ({2})", table, String.Join(", ", names), String.Join(", ", names.Select(Function(n, i) "@p" & (2 * i))))
            cn.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("EDD_CONNECTION", _Server)
        Environment.SetEnvironmentVariable("EDD_FACILITY", Nothing)
    End Sub
End Class
