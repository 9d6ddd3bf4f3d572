' SQL Server stand-in: the TDS side of one client connection (PRELOGIN, LOGIN7, SQL batches,
' RPC calls of sp_executesql, transaction-manager requests), on a thread of its own.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports NpgsqlTypes

Friend Class TdsSession

    Private ReadOnly m_oClient As TcpClient
    Private ReadOnly m_oStream As NetworkStream
    Private m_iPacketSize As Integer = 4096
    Private m_bPacketId As Byte = 1
    Private m_oSql As TSqlSession
    Private m_lTranId As Long

    Public Sub New(ByVal aoClient As TcpClient)
        m_oClient = aoClient
        m_oStream = aoClient.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim liType, liStatus As Integer
                Dim abMsg As Byte() = ReadMessage(liType, liStatus)
                If abMsg Is Nothing Then Exit Do
                If m_oSql IsNot Nothing AndAlso (liStatus And &H18) <> 0 Then
                    m_oSql.Reset((liStatus And &H10) <> 0)
                End If
                Dim w As New TdsWriter
                If (liStatus And &H18) <> 0 Then w.EnvChangeBytes(18, New Byte() {}, New Byte() {})
                Select Case liType
                    Case &H12
                        PreLogin(w)
                    Case &H10
                        If Not Login(abMsg, w) Then
                            Send(w)
                            Exit Do
                        End If
                    Case &H1
                        Dim lsSql As String = Encoding.Unicode.GetString(abMsg, HeadersLength(abMsg), abMsg.Length - HeadersLength(abMsg))
                        m_oSql.Execute(lsSql, New Dictionary(Of String, Object()), w, False, "")
                        w.Done(TdsWriter.TOKEN_DONE, If(w.FirstError Is Nothing, 0, TdsWriter.DONE_ERROR), 0, 0)
                    Case &H3
                        Rpc(abMsg, w)
                    Case &HE
                        TransactionRequest(abMsg, w)
                    Case Else
                        ' Any other message type, an attention (cancel) request included, ends the
                        ' session and closes the connection, where SQL Server cancels the running
                        ' request and keeps the connection open.
                        Exit Do
                End Select
                If w.Buf.Length > 0 Then Send(w)
            Loop
        Catch e As Exception When TypeOf e Is IOException OrElse TypeOf e Is SocketException OrElse TypeOf e Is ObjectDisposedException
        Catch e As Exception
            Console.Error.WriteLine("stand-in session ended: " & e.ToString())
        Finally
            If m_oSql IsNot Nothing Then m_oSql.Dispose()
            m_oClient.Close()
        End Try
    End Sub

    ' One message: its packets' payloads up to the one marked end of message
    Private Function ReadMessage(ByRef aiType As Integer, ByRef aiStatus As Integer) As Byte()
        Dim loMsg As New MemoryStream
        Dim lbFirst As Boolean = True
        Do
            Dim abHead As Byte() = ReadExactly(8)
            If abHead Is Nothing Then Return Nothing
            aiType = abHead(0)
            If lbFirst Then aiStatus = abHead(1)
            lbFirst = False
            Dim liLen As Integer = (CInt(abHead(2)) << 8) Or abHead(3)
            Dim abBody As Byte() = ReadExactly(liLen - 8)
            If abBody Is Nothing Then Return Nothing
            loMsg.Write(abBody, 0, abBody.Length)
            If (abHead(1) And 1) = 1 Then Return loMsg.ToArray()
        Loop
    End Function

    Private Function ReadExactly(ByVal aiCount As Integer) As Byte()
        Dim ab(aiCount - 1) As Byte
        Dim liDone As Integer = 0
        While liDone < aiCount
            Dim liRead As Integer = m_oStream.Read(ab, liDone, aiCount - liDone)
            If liRead = 0 Then Return Nothing
            liDone += liRead
        End While
        Return ab
    End Function

    ' The reply as tabular-result packets of the negotiated size
    Private Sub Send(ByVal w As TdsWriter)
        Dim abData As Byte() = w.Buf.ToArray()
        Dim liMax As Integer = m_iPacketSize - 8
        Dim liPos As Integer = 0
        Do
            Dim liLen As Integer = Math.Min(liMax, abData.Length - liPos)
            Dim lbLast As Boolean = liPos + liLen >= abData.Length
            Dim abPacket(liLen + 7) As Byte
            abPacket(0) = 4
            abPacket(1) = CByte(If(lbLast, 1, 0))
            abPacket(2) = CByte((liLen + 8) >> 8)
            abPacket(3) = CByte((liLen + 8) And &HFF)
            abPacket(5) = 51
            abPacket(6) = m_bPacketId
            m_bPacketId = CByte((m_bPacketId + 1) And &HFF)
            Array.Copy(abData, liPos, abPacket, 8, liLen)
            m_oStream.Write(abPacket, 0, abPacket.Length)
            liPos += liLen
            If lbLast Then Exit Do
        Loop
    End Sub

    ' Version 15.0.2000, no encryption, no instance, no MARS
    Private Sub PreLogin(ByVal w As TdsWriter)
        Dim laOptions As Byte()() = {New Byte() {15, 0, &H7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim liOffset As Integer = laOptions.Length * 5 + 1
        For i As Integer = 0 To laOptions.Length - 1
            w.U8(i)
            w.U8(liOffset >> 8) : w.U8(liOffset And &HFF)
            w.U8(0) : w.U8(laOptions(i).Length)
            liOffset += laOptions(i).Length
        Next
        w.U8(&HFF)
        For Each ab As Byte() In laOptions
            w.Bytes(ab)
        Next
    End Sub

    Private Function Login(ByVal ab As Byte(), ByVal w As TdsWriter) As Boolean
        Dim liPacketSize As Integer = BitConverter.ToInt32(ab, 8)
        Dim lsUser As String = LoginString(ab, 40, False)
        Dim lsPass As String = LoginString(ab, 44, True)
        Dim lsDB As String = LoginString(ab, 68, False)
        If lsDB = "" Then lsDB = StandIn.Setting("Database")
        If lsUser <> StandIn.Setting("Login") OrElse lsPass <> StandIn.Setting("Password") Then
            w.ErrorToken(18456, 14, "Login failed for user '" & lsUser & "'.", "", 1)
            w.Done(TdsWriter.TOKEN_DONE, TdsWriter.DONE_ERROR, 0, 0)
            Return False
        End If
        m_oSql = New TSqlSession(StandIn.Database(lsDB))
        w.LoginAck()
        w.EnvChange(1, lsDB, "master")
        w.EnvChangeBytes(7, TdsWriter.Collation, New Byte() {})
        Dim lbNewSize As Boolean = liPacketSize >= 512 AndAlso liPacketSize <= 32767
        If lbNewSize Then
            w.EnvChange(4, CStr(liPacketSize), CStr(m_iPacketSize))
        End If
        w.Done(TdsWriter.TOKEN_DONE, 0, 0, 0)
        Send(w)
        w.Buf.SetLength(0)
        If lbNewSize Then m_iPacketSize = liPacketSize
        Return True
    End Function

    ' A LOGIN7 string by its offset and length at aiAt; the password is scrambled by the protocol
    Private Function LoginString(ByVal ab As Byte(), ByVal aiAt As Integer, ByVal abPassword As Boolean) As String
        Dim liOffset As Integer = BitConverter.ToUInt16(ab, aiAt)
        Dim liLen As Integer = BitConverter.ToUInt16(ab, aiAt + 2) * 2
        Dim abText(liLen - 1) As Byte
        Array.Copy(ab, liOffset, abText, 0, liLen)
        If abPassword Then
            For i As Integer = 0 To liLen - 1
                Dim b As Integer = abText(i) Xor &HA5
                abText(i) = CByte(((b And &HF) << 4) Or (b >> 4))
            Next
        End If
        Return Encoding.Unicode.GetString(abText)
    End Function

    Private Function HeadersLength(ByVal ab As Byte()) As Integer
        Return BitConverter.ToInt32(ab, 0)
    End Function

    ' RPC: sp_executesql, sent by its procedure id: @stmt, @params, @p1 = ..., ...
    Private Sub Rpc(ByVal ab As Byte(), ByVal w As TdsWriter)
        ' The first two bytes are taken to be 0xFFFF and the procedure id is never read, so every
        ' RPC runs as sp_executesql, where SQL Server runs the procedure that the id or name
        ' gives.
        Dim liPos As Integer = HeadersLength(ab) + 6   ' past 0xFFFF, the procedure id and the option flags
        Dim loParams As New Dictionary(Of String, Object())
        Dim lsStmt As String = Nothing
        Dim liIndex As Integer = 0
        While liPos < ab.Length
            Dim lsName As String = Encoding.Unicode.GetString(ab, liPos + 1, ab(liPos) * 2).ToLowerInvariant()
            liPos += 1 + ab(liPos) * 2 + 1
            Dim loParam As Object() = ReadParam(ab, liPos)
            If liIndex = 0 Then
                lsStmt = CStr(loParam(1))
            ElseIf liIndex > 1 Then
                loParams(lsName) = loParam
            End If
            liIndex += 1
        End While

        m_oSql.Execute(lsStmt, loParams, w, True, "sp_executesql")
        w.ReturnStatus(If(w.FirstError Is Nothing, 0, -6))
        w.Done(TdsWriter.TOKEN_DONEPROC, If(w.FirstError Is Nothing, 0, TdsWriter.DONE_ERROR), &HE0, 0)
    End Sub

    ' One parameter's TYPE_INFO and value: {NpgsqlDbType, value or Nothing}
    Private Function ReadParam(ByVal ab As Byte(), ByRef aiPos As Integer) As Object()
        Dim liType As Integer = ab(aiPos)
        aiPos += 1
        Select Case liType
            Case &H26
                Dim liMax As Integer = ab(aiPos)
                Dim liLen As Integer = ab(aiPos + 1)
                aiPos += 2 + liLen
                Select Case liLen
                    Case 0 : Return New Object() {If(liMax = 2, NpgsqlDbType.Smallint, NpgsqlDbType.Integer), Nothing}
                    Case 2 : Return New Object() {NpgsqlDbType.Smallint, BitConverter.ToInt16(ab, aiPos - 2)}
                    Case Else : Return New Object() {NpgsqlDbType.Integer, BitConverter.ToInt32(ab, aiPos - 4)}
                End Select
            Case &HA7, &HAF, &HE7
                Dim lbUnicode As Boolean = liType = &HE7
                Dim liMax As Integer = BitConverter.ToUInt16(ab, aiPos)
                aiPos += 2 + 5
                Dim abText As Byte()
                If liMax = &HFFFF Then
                    abText = ReadPlp(ab, aiPos)
                Else
                    Dim liLen As Integer = BitConverter.ToUInt16(ab, aiPos)
                    aiPos += 2
                    If liLen = &HFFFF Then
                        abText = Nothing
                    Else
                        abText = New Byte(liLen - 1) {}
                        Array.Copy(ab, aiPos, abText, 0, liLen)
                        aiPos += liLen
                    End If
                End If
                Return New Object() {NpgsqlDbType.Varchar, DecodeText(abText, lbUnicode)}
            Case &H63
                aiPos += 4 + 5
                Dim liLen As Integer = BitConverter.ToInt32(ab, aiPos)
                aiPos += 4
                Dim abText As Byte() = Nothing
                If liLen >= 0 Then
                    abText = New Byte(liLen - 1) {}
                    Array.Copy(ab, aiPos, abText, 0, liLen)
                    aiPos += liLen
                End If
                Return New Object() {NpgsqlDbType.Varchar, DecodeText(abText, True)}
            Case Else
                ' Any other parameter type throws, which ends the whole session through Run's
                ' general catch; SQL Server accepts every parameter type.
                Throw New NotSupportedException("parameter type 0x" & liType.ToString("X2"))
        End Select
    End Function

    Private Function DecodeText(ByVal ab As Byte(), ByVal abUnicode As Boolean) As String
        If ab Is Nothing Then Return Nothing
        ' Non-Unicode text is always decoded as code page 1252, whatever collation the parameter
        ' carries, where SQL Server decodes it by that collation.
        Return If(abUnicode, Encoding.Unicode, Encoding.GetEncoding(1252)).GetString(ab)
    End Function

    Private Function ReadPlp(ByVal ab As Byte(), ByRef aiPos As Integer) As Byte()
        Dim llTotal As Long = BitConverter.ToInt64(ab, aiPos)
        aiPos += 8
        If llTotal = -1 Then Return Nothing
        Dim loData As New MemoryStream
        Do
            Dim liChunk As Integer = BitConverter.ToInt32(ab, aiPos)
            aiPos += 4
            If liChunk = 0 Then Exit Do
            loData.Write(ab, aiPos, liChunk)
            aiPos += liChunk
        Loop
        Return loData.ToArray()
    End Function

    ' Begin (with isolation level and name), commit and rollback of the client's transaction
    Private Sub TransactionRequest(ByVal ab As Byte(), ByVal w As TdsWriter)
        Dim liPos As Integer = HeadersLength(ab)
        Dim liRequest As Integer = BitConverter.ToUInt16(ab, liPos)
        Dim abId As Byte() = BitConverter.GetBytes(m_lTranId)
        Try
            Select Case liRequest
                Case 5
                    ' The transaction name that may follow the isolation level is not read, so the
                    ' transaction runs unnamed, unlike in SQL Server.
                    m_oSql.BeginTran(ab(liPos + 2))
                    m_lTranId += 1
                    w.EnvChangeBytes(8, BitConverter.GetBytes(m_lTranId), New Byte() {})
                Case 7, 8
                    ' Commit and rollback ignore the flag that asks for a new transaction to begin
                    ' at once, which SQL Server honors.
                    m_oSql.EndTran(liRequest = 7)
                    w.EnvChangeBytes(If(liRequest = 7, 9, 10), New Byte() {}, abId)
                Case Else
                    ' Save points and the other transaction-manager requests only get an error
                    ' here, where SQL Server carries them out.
                    w.ErrorToken(50000, 16, "Transaction request " & liRequest & " is not supported.", "", 1)
            End Select
        Catch e As Npgsql.PostgresException
            w.ErrorToken(50000, 16, e.MessageText, "", 1)
        End Try
        w.Done(TdsWriter.TOKEN_DONE, If(w.FirstError Is Nothing, 0, TdsWriter.DONE_ERROR), 0, 0)
    End Sub

End Class
