Imports System.Data.Common
Imports RMFreeCore.Data.Infrastructure
Imports RMFreeCore.Models

' The MariaDB and PostgreSQL test servers from RECMIN_TEST_MARIADB / RECMIN_TEST_POSTGRES (set by .ci/run).
Friend Module TestDatabases

    ''' <summary>
    ''' Fails with a message naming the variable when it is unset, so a run without the server
    ''' reports which setting is missing.
    ''' </summary>
    Friend Function Connection(type As BlockDatabaseType) As ConnectionInfo
        Dim name = If(type = BlockDatabaseType.PostgreSql, "RECMIN_TEST_POSTGRES", "RECMIN_TEST_MARIADB")
        Dim text = Environment.GetEnvironmentVariable(name)
        If text Is Nothing Then Throw New InvalidOperationException(name & " is not set: the test needs that database server.")
        Dim b As New DbConnectionStringBuilder() With {.ConnectionString = text}
        ' Reads key a when it is present and otherwise key c. This lets one helper read
        ' MariaDB-style strings (Server, User ID) and PostgreSQL-style strings (Host, Username).
        Dim value = Function(a As String, c As String) CStr(b(If(b.ContainsKey(a), a, c)))
        Return New ConnectionInfo With {.Nombre = name, .Host = value("Server", "Host"), .Port = value("Port", "Port"), .User = value("User ID", "Username"),
            .Password = value("Password", "Password"), .Database = value("Database", "Database"), .Tipo = If(type = BlockDatabaseType.PostgreSql, "PostgreSQL", "MySQL (MariaDB)")}
    End Function

    ' A new block table idx, idy, idz, ley, lito holding blocks (i, 1, 1) with ley = 10 i, lito "L" & i, for i in 1..3.
    Friend Function BlockTable(type As BlockDatabaseType) As DbBlkInfo
        Dim c = Connection(type)
        ' A suffix of 10 hex digits keeps tables from separate runs apart. The table goes into the
        ' server's configured database.
        Dim info As New DbBlkInfo With {.TipoDb = type, .Conexion = c, .GeodataDb = c.Database, .NombreTablaBlks = "blk_" & Guid.NewGuid().ToString("N").Substring(0, 10)}
        Using engine = DatabaseEngineFactory.Create(info)
            ' The engine quotes identifiers in its own dialect: backticks on MariaDB, double
            ' quotes on PostgreSQL.
            Dim q = Function(n As String) engine.EscapeIdentifier(n)
            engine.ExecuteNonQuery($"CREATE TABLE {q(info.NombreTablaBlks)} ({q("idx")} INTEGER NOT NULL, {q("idy")} INTEGER NOT NULL, {q("idz")} INTEGER NOT NULL, {q("ley")} DOUBLE PRECISION, {q("lito")} VARCHAR(20), PRIMARY KEY ({q("idx")}, {q("idy")}, {q("idz")}))")
            For i = 1 To 3
                ' Only x, ley and lito are passed as parameters, while idy and idz are the literal
                ' 1.
                engine.ExecuteNonQuery($"INSERT INTO {q(info.NombreTablaBlks)} VALUES (@x, 1, 1, @ley, @lito)",
                    engine.CreateParameter("@x", i), engine.CreateParameter("@ley", i * 10.0), engine.CreateParameter("@lito", "L" & i))
            Next
        End Using
        Return info
    End Function

    Friend Function Query(info As DbBlkInfo, column As String) As Object()
        Using engine = DatabaseEngineFactory.Create(info)
            Dim q = Function(n As String) engine.EscapeIdentifier(n)
            ' Sorting by idx makes element i - 1 belong to block i. Only the first column of each
            ' row is returned.
            Return engine.ExecuteQuery($"SELECT {q(column)} FROM {q(info.NombreTablaBlks)} ORDER BY {q("idx")}").Rows.Cast(Of DataRow)().Select(Function(r) r(0)).ToArray()
        End Using
    End Function

    Friend Sub Drop(info As DbBlkInfo)
        Using engine = DatabaseEngineFactory.Create(info)
            ' IF EXISTS keeps a second drop of the same table from failing.
            engine.ExecuteNonQuery("DROP TABLE IF EXISTS " & engine.EscapeIdentifier(info.NombreTablaBlks))
        End Using
    End Sub

    ' A new database on the test server laid out from the deposit template; Dispose drops it.
    Friend NotInheritable Class ScratchDeposit
        Implements IDisposable
        ''' <summary>
        ''' _server keeps the connection to the server's original database, through which the
        ''' scratch database is created and dropped.
        ''' </summary>
        Private ReadOnly _server As DbBlkInfo
        Public ReadOnly Property Source As SondeoDataSourceContext

        Public Sub New(type As BlockDatabaseType)
            Dim c = Connection(type)
            ' Connection is called a second time so that changing c.Database on the next line
            ' leaves _server on the original database.
            _server = New DbBlkInfo With {.TipoDb = type, .Conexion = Connection(type), .GeodataDb = c.Database}
            ' The name is a fixed prefix plus hex digits, so it can go into CREATE DATABASE
            ' without quoting.
            c.Database = "recmin_d_" & Guid.NewGuid().ToString("N").Substring(0, 10)
            Using server = DatabaseEngineFactory.Create(_server)
                ' The database is created through the original database, because the new one
                ' cannot be connected to yet.
                server.ExecuteNonQuery("CREATE DATABASE " & c.Database)
            End Using
            Using e = DatabaseEngineFactory.Create(New DbBlkInfo With {.TipoDb = type, .Conexion = c, .GeodataDb = c.Database})
                ' The provisioner lays out the deposit tables through an engine bound to the new
                ' database.
                RMFreeCore.Data.Factory.DepositDatabaseProvisioner.Initialize(e, type)
            End Using
            Dim deposit As New DepositInfo With {.Nombre = "Mina", .TipoBd = type, .BdGeodata = c.Database}
            ' Source.Connection is c, which now points at the scratch database. Open and Dispose
            ' both read the scratch database from Source.
            Source = RMFreeCore.Data.Factory.SondeoTableSetService.Select(New SondeoDataSourceContext With {.Deposit = deposit, .Connection = c}, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' The caller owns and disposes the returned engine.
        ''' </summary>
        Public Function Open() As IDatabaseEngine
            Return DatabaseEngineFactory.Create(New DbBlkInfo With {.TipoDb = _server.TipoDb, .Conexion = Source.Connection, .GeodataDb = Source.Deposit.BdGeodata})
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Pooled connections still attached to the scratch database would block DROP DATABASE,
            ' which PostgreSQL refuses while sessions are open, so the pools are cleared first.
            If _server.TipoDb = BlockDatabaseType.PostgreSql Then Npgsql.NpgsqlConnection.ClearAllPools() Else MySqlConnector.MySqlConnection.ClearAllPools()
            Using server = DatabaseEngineFactory.Create(_server)
                ' The drop goes through _server, because a session cannot drop the database it is
                ' connected to.
                server.ExecuteNonQuery("DROP DATABASE IF EXISTS " & Source.Deposit.BdGeodata)
            End Using
        End Sub
    End Class

End Module
