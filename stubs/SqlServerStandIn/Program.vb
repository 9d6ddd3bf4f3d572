' SQL Server stand-in: a small TDS server on 127.0.0.1 that takes SQL Server's place for the data
' layer and hands every statement on to PostgreSQL. Its settings: the file named by its argument (StandIn.config).
' At start it creates its database anew and runs the database script through itself.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Npgsql

Friend Module StandIn

    Private ReadOnly m_oSettings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly m_oLock As New Object
    Private ReadOnly m_oKnownDBs As New HashSet(Of String)

    Public Function Setting(ByVal asKey As String) As String
        Return m_oSettings(asKey)
    End Function

    Function Main(ByVal args As String()) As Integer
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim lsConfig As String = args(0)
        For Each lsLine As String In File.ReadAllLines(lsConfig)
            Dim liEq As Integer = lsLine.IndexOf("="c)
            If liEq > 0 AndAlso Not lsLine.StartsWith("#") Then
                m_oSettings(lsLine.Substring(0, liEq).Trim()) = lsLine.Substring(liEq + 1).Trim()
            End If
        Next
        m_oSettings("Script") = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(Path.GetFullPath(lsConfig)), Setting("Script")))

        CreateDatabase(Setting("Database"), True)

        Dim loListener As New TcpListener(IPAddress.Loopback, CInt(Setting("Port")))
        loListener.Start()
        Console.WriteLine("SQL Server stand-in listening on 127.0.0.1," & Setting("Port"))
        Do
            Dim loClient As TcpClient = loListener.AcceptTcpClient()
            loClient.NoDelay = True
            Dim loThread As New Thread(AddressOf New TdsSession(loClient).Run)
            loThread.IsBackground = True
            loThread.Start()
        Loop
    End Function

    Private Function PgConnStr(ByVal asDB As String) As String
        Return Setting("PgConnection") & ";Database=" & asDB.ToLowerInvariant() & ";Pooling=false"
    End Function

    ' The PostgreSQL connection string of a database, created with the script when it is not there
    ' (looked up once; the databases already seen are remembered)
    Public Function Database(ByVal asDB As String) As String
        Dim lsName As String = asDB.ToLowerInvariant()
        SyncLock m_oLock
            If m_oKnownDBs.Contains(lsName) Then Return PgConnStr(asDB)
            Using loPg As New NpgsqlConnection(PgConnStr("postgres"))
                loPg.Open()
                Using loCmd As New NpgsqlCommand("SELECT 1 FROM pg_database WHERE datname = $1", loPg)
                    loCmd.Parameters.Add(New NpgsqlParameter With {.Value = lsName})
                    If loCmd.ExecuteScalar() Is Nothing Then
                        CreateDatabase(asDB, False)
                    End If
                End Using
            End Using
            m_oKnownDBs.Add(lsName)
        End SyncLock
        Return PgConnStr(asDB)
    End Function

    ' A new database: what PostgreSQL lacks of T-SQL (PgSetup.sql), then the database script run
    ' through the stand-in's own T-SQL session
    Private Sub CreateDatabase(ByVal asDB As String, ByVal abDropFirst As Boolean)
        Dim lsName As String = asDB.ToLowerInvariant()
        Using loPg As New NpgsqlConnection(PgConnStr("postgres"))
            loPg.Open()
            If abDropFirst Then
                Using loCmd As New NpgsqlCommand("DROP DATABASE IF EXISTS """ & lsName & """ WITH (FORCE)", loPg)
                    loCmd.ExecuteNonQuery()
                End Using
            End If
            Using loCmd As New NpgsqlCommand("CREATE DATABASE """ & lsName & """", loPg)
                loCmd.ExecuteNonQuery()
            End Using
        End Using
        Using loSql As New TSqlSession(PgConnStr(lsName))
            loSql.Run(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "PgSetup.sql")))
            Dim w As New TdsWriter
            loSql.Execute(File.ReadAllText(Setting("Script")), New Dictionary(Of String, Object()), w, False, "")
            If w.FirstError IsNot Nothing Then
                Throw New InvalidDataException("Database script: " & w.FirstError)
            End If
        End Using
        Console.WriteLine("Created database " & lsName)
    End Sub

End Module
