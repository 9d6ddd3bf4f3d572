' SQL Server stand-in: one client session, with its own PostgreSQL connection and transaction.
' Runs T-SQL batches statement by statement and writes what they return as TDS tokens.
Imports System.Xml
Imports Npgsql
Imports NpgsqlTypes

Friend Class TSqlSession
    Implements IDisposable

    Private ReadOnly m_oPg As NpgsqlConnection
    Private ReadOnly m_oDocs As New Dictionary(Of Integer, String)
    Private m_iNextDoc As Integer = 1
    Public InTran As Boolean

    Public Sub New(ByVal asConnStr As String)
        m_oPg = New NpgsqlConnection(asConnStr)
        m_oPg.Open()
    End Sub

    ' Runs a batch. aoParams: the RPC's parameters by lower case name, {NpgsqlDbType, value};
    ' abInProc: inside an RPC, so each statement ends with DONEINPROC
    Public Sub Execute(ByVal asBatch As String, ByVal aoParams As Dictionary(Of String, Object()), ByVal w As TdsWriter, ByVal abInProc As Boolean, ByVal asProc As String)
        Dim loVars As New Dictionary(Of String, Object)
        Dim liLine As Integer = 1
        Try
            For Each loToks As List(Of Tok) In TSql.Split(asBatch)
                Dim st As PgStatement = TSql.Translate(loToks, asBatch, aoParams, loVars, m_oDocs)
                liLine = st.Line
                Select Case st.Kind
                    Case "DECLARE"
                        For Each lsVar As String In st.Target.Split(","c)
                            loVars(lsVar) = Nothing
                        Next
                    Case "PREPAREDOC"
                        Dim loSrc As Object = Nothing
                        If loVars.ContainsKey(st.Source) Then
                            loSrc = loVars(st.Source)
                        ElseIf aoParams.ContainsKey(st.Source) Then
                            loSrc = aoParams(st.Source)(1)
                        End If
                        loVars(st.Target) = PrepareDoc(CStr(loSrc))
                    Case "BEGIN", "COMMIT"
                        Run(st.Kind)
                        InTran = st.Kind = "BEGIN"
                    Case "SQL", "RESEED"
                        RunStatement(st, w, abInProc)
                End Select
            Next
        Catch e As SqlSyntaxException
            w.ErrorToken(e.Number, 15, e.Message, asProc, liLine)
        Catch e As PostgresException
            ' Every PostgreSQL error comes back as message 50000, severity 16, with PostgreSQL's
            ' own text, where SQL Server gives a number for each kind of error, such as 207 for an
            ' invalid column name.
            w.ErrorToken(50000, 16, e.MessageText, asProc, liLine)
        Catch e As XmlException
            w.ErrorToken(6602, 16, "The error description is '" & e.Message & "'.", asProc, liLine)
        End Try
    End Sub

    Private Sub RunStatement(ByVal st As PgStatement, ByVal w As TdsWriter, ByVal abInProc As Boolean)
        Dim lbToken As Byte = If(abInProc, TdsWriter.TOKEN_DONEINPROC, TdsWriter.TOKEN_DONE)
        Using loCmd As New NpgsqlCommand(st.Sql, m_oPg)
            For Each p As Object() In st.Params
                loCmd.Parameters.Add(New NpgsqlParameter With {.NpgsqlDbType = CType(p(0), NpgsqlDbType), .Value = If(p(1), DBNull.Value)})
            Next
            Using loRdr As NpgsqlDataReader = loCmd.ExecuteReader()
                If loRdr.FieldCount > 0 AndAlso st.Kind = "SQL" Then
                    Dim liRows As Integer = w.ResultSet(loRdr, st.Names)
                    w.Done(lbToken, TdsWriter.DONE_MORE Or TdsWriter.DONE_COUNT, &HC1, liRows)
                Else
                    While loRdr.Read()
                    End While
                    loRdr.Close()
                    Dim liCmd As Integer = If(st.Command = "INSERT", &HC3, If(st.Command = "DELETE", &HC4, If(st.Command = "UPDATE", &HC5, 0)))
                    If loRdr.RecordsAffected >= 0 AndAlso liCmd <> 0 Then
                        w.Done(lbToken, TdsWriter.DONE_MORE Or TdsWriter.DONE_COUNT, liCmd, loRdr.RecordsAffected)
                    Else
                        w.Done(lbToken, TdsWriter.DONE_MORE, 0, 0)
                    End If
                End If
            End Using
        End Using
    End Sub

    Public Sub Run(ByVal asSql As String)
        Using loCmd As New NpgsqlCommand(asSql, m_oPg)
            loCmd.ExecuteNonQuery()
        End Using
    End Sub

    ' sp_xml_preparedocument: the document with each element's node id (document order, the
    ' root element 0) and its parent's, as OPENXML's @mp:id and @mp:parentid
    Private Function PrepareDoc(ByVal asXml As String) As Integer
        Dim loDoc As New XmlDocument
        loDoc.LoadXml(asXml)
        Dim liNext As Integer = 0
        Number(loDoc.DocumentElement, -1, liNext)
        Dim liHandle As Integer = m_iNextDoc
        m_iNextDoc += 1
        m_oDocs(liHandle) = loDoc.OuterXml
        Return liHandle
    End Function

    Private Sub Number(ByVal aoEl As XmlElement, ByVal aiParent As Integer, ByRef aiNext As Integer)
        Dim liId As Integer = aiNext
        aiNext += 1
        For Each loChild As XmlNode In aoEl.ChildNodes
            If TypeOf loChild Is XmlElement Then
                Number(CType(loChild, XmlElement), liId, aiNext)
            End If
        Next
        aoEl.SetAttribute("mpid", CStr(liId))
        If aiParent >= 0 Then
            aoEl.SetAttribute("mpparentid", CStr(aiParent))
        End If
    End Sub

    Public Sub BeginTran(ByVal aiIsolation As Integer)
        Dim laLevels As String() = {"", " ISOLATION LEVEL READ UNCOMMITTED", " ISOLATION LEVEL READ COMMITTED", " ISOLATION LEVEL REPEATABLE READ", " ISOLATION LEVEL SERIALIZABLE", " ISOLATION LEVEL REPEATABLE READ"}
        ' Level 5, which TDS uses for snapshot, runs as PostgreSQL REPEATABLE READ; level 0 and
        ' any value past 5 begin at PostgreSQL's default level.
        Run("BEGIN" & If(aiIsolation < laLevels.Length, laLevels(aiIsolation), ""))
        InTran = True
    End Sub

    Public Sub EndTran(ByVal abCommit As Boolean)
        Run(If(abCommit, "COMMIT", "ROLLBACK"))
        InTran = False
    End Sub

    ' The client reuses a pooled connection: a new session state
    Public Sub Reset(ByVal abKeepTran As Boolean)
        If InTran AndAlso Not abKeepTran Then
            EndTran(False)
        End If
        If Not InTran Then
            Run("RESET ALL")
        End If
        m_oDocs.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_oPg.Dispose()
    End Sub

End Class
