' SQL Server stand-in: writes the TDS tokens of a reply (results, row counts, errors, login).
Imports System.IO
Imports System.Text
Imports Npgsql

Friend Class TdsWriter

    Public Const DONE_MORE As Integer = &H1
    Public Const DONE_ERROR As Integer = &H2
    Public Const DONE_COUNT As Integer = &H10
    Public Const TOKEN_DONE As Byte = &HFD
    Public Const TOKEN_DONEPROC As Byte = &HFE
    Public Const TOKEN_DONEINPROC As Byte = &HFF

    ' SQL_Latin1_General_CP1_CI_AS
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public ReadOnly Buf As New MemoryStream
    Public FirstError As String

    Public Sub U8(ByVal b As Integer)
        Buf.WriteByte(CByte(b And &HFF))
    End Sub

    Public Sub Bytes(ByVal ab As Byte())
        Buf.Write(ab, 0, ab.Length)
    End Sub

    Public Sub U16(ByVal v As Integer)
        Bytes(BitConverter.GetBytes(CUShort(v And &HFFFF)))
    End Sub

    Public Sub I32(ByVal v As Integer)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub I64(ByVal v As Long)
        Bytes(BitConverter.GetBytes(v))
    End Sub

    Public Sub BVarChar(ByVal s As String)
        U8(s.Length)
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    Public Sub USVarChar(ByVal s As String)
        U16(s.Length)
        Bytes(Encoding.Unicode.GetBytes(s))
    End Sub

    ' A token whose body is preceded by its USHORT length
    Private Sub Sized(ByVal abToken As Byte, ByVal aoBody As Action(Of TdsWriter))
        Dim loBody As New TdsWriter
        aoBody(loBody)
        U8(abToken)
        U16(CInt(loBody.Buf.Length))
        Bytes(loBody.Buf.ToArray())
    End Sub

    Public Sub Done(ByVal abToken As Byte, ByVal aiStatus As Integer, ByVal aiCmd As Integer, ByVal alCount As Long)
        U8(abToken)
        U16(aiStatus)
        U16(aiCmd)
        I64(alCount)
    End Sub

    Public Sub EnvChange(ByVal aiType As Integer, ByVal asNew As String, ByVal asOld As String)
        Sized(&HE3, Sub(b)
                        b.U8(aiType)
                        b.BVarChar(asNew)
                        b.BVarChar(asOld)
                    End Sub)
    End Sub

    Public Sub EnvChangeBytes(ByVal aiType As Integer, ByVal abNew As Byte(), ByVal abOld As Byte())
        Sized(&HE3, Sub(b)
                        b.U8(aiType)
                        b.U8(abNew.Length)
                        b.Bytes(abNew)
                        b.U8(abOld.Length)
                        b.Bytes(abOld)
                    End Sub)
    End Sub

    Public Sub LoginAck()
        Sized(&HAD, Sub(b)
                        b.U8(1)
                        b.Bytes(New Byte() {&H74, 0, 0, &H4})
                        b.BVarChar("SQL Server stand-in")
                        b.Bytes(New Byte() {15, 0, &H7, &HD0})
                    End Sub)
    End Sub

    Public Sub ErrorToken(ByVal aiNumber As Integer, ByVal aiClass As Integer, ByVal asMsg As String, ByVal asProc As String, ByVal aiLine As Integer)
        If FirstError Is Nothing Then FirstError = "Msg " & aiNumber & ", line " & aiLine & ": " & asMsg
        Sized(&HAA, Sub(b)
                        b.I32(aiNumber)
                        b.U8(1)
                        b.U8(aiClass)
                        b.USVarChar(asMsg)
                        ' The server name in every error is the fixed STANDIN, where SQL Server
                        ' sends its own instance name.
                        b.BVarChar("STANDIN")
                        b.BVarChar(asProc)
                        b.I32(aiLine)
                    End Sub)
    End Sub

    Public Sub ReturnStatus(ByVal aiValue As Integer)
        U8(&H79)
        I32(aiValue)
    End Sub

    ' COLMETADATA and the ROWs of a result; the names come back as the statement spells them
    Public Function ResultSet(ByVal aoRdr As NpgsqlDataReader, ByVal aoNames As Dictionary(Of String, String)) As Integer
        Dim liCols As Integer = aoRdr.FieldCount
        Dim laTypes(liCols - 1) As Type
        U8(&H81)
        U16(liCols)
        For i As Integer = 0 To liCols - 1
            laTypes(i) = aoRdr.GetFieldType(i)
            I32(0)
            U16(&H1)
            Select Case Type.GetTypeCode(laTypes(i))
                Case TypeCode.Int32, TypeCode.Int64
                    ' Bigint columns are sent as a 4-byte int and their values go through CInt at
                    ' each row, so a value outside the Int32 range does not fit; SQL Server sends
                    ' bigint as 8 bytes.
                    U8(&H26) : U8(4)
                Case TypeCode.Int16
                    U8(&H26) : U8(2)
                Case TypeCode.DateTime
                    U8(&H6F) : U8(8)
                Case Else
                    ' Every other column type, numeric and boolean included, is sent as
                    ' NVARCHAR(MAX) text of the value in the invariant culture, where SQL Server
                    ' keeps the column's own type.
                    U8(&HE7) : U16(&HFFFF) : Bytes(Collation)
            End Select
            Dim lsName As String = aoRdr.GetName(i)
            If lsName = "?column?" Then
                lsName = ""
            ElseIf aoNames.ContainsKey(lsName) Then
                lsName = aoNames(lsName)
            End If
            BVarChar(lsName)
        Next

        Dim liRows As Integer = 0
        While aoRdr.Read()
            liRows += 1
            U8(&HD1)
            For i As Integer = 0 To liCols - 1
                Dim loVal As Object = aoRdr.GetValue(i)
                Dim lbNull As Boolean = loVal Is DBNull.Value
                Select Case Type.GetTypeCode(laTypes(i))
                    Case TypeCode.Int32, TypeCode.Int64
                        If lbNull Then U8(0) Else U8(4) : I32(CInt(loVal))
                    Case TypeCode.Int16
                        If lbNull Then U8(0) Else U8(2) : U16(CShort(loVal))
                    Case TypeCode.DateTime
                        If lbNull Then
                            U8(0)
                        Else
                            Dim ldVal As DateTime = CDate(loVal)
                            U8(8)
                            I32(CInt((ldVal.Date - New DateTime(1900, 1, 1)).TotalDays))
                            I32(CInt(Math.Round(ldVal.TimeOfDay.TotalMilliseconds * 0.3)))
                        End If
                    Case Else
                        If lbNull Then
                            I64(-1)
                        Else
                            Dim abText As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(loVal, Globalization.CultureInfo.InvariantCulture))
                            I64(abText.Length)
                            If abText.Length > 0 Then
                                I32(abText.Length)
                                Bytes(abText)
                            End If
                            I32(0)
                        End If
                End Select
            Next
        End While
        Return liRows
    End Function

End Class
