' SQL Server stand-in: splits a T-SQL batch into statements and turns each into PostgreSQL,
' translating only what PostgreSQL lacks (see PgSetup.sql for the functions it relies on).
Imports System.Text
Imports NpgsqlTypes

Friend Enum TokKind
    Space
    Word
    Var
    SysVar
    Str
    Num
    Sym
End Enum

Friend Class Tok
    Public Kind As TokKind
    Public Text As String
    Public Pos As Integer

    Public Function IsWord(ParamArray asWords() As String) As Boolean
        Return Kind = TokKind.Word AndAlso Array.IndexOf(asWords, Text.ToUpperInvariant()) >= 0
    End Function

    Public Function IsSym(ByVal asSym As String) As Boolean
        Return Kind = TokKind.Sym AndAlso Text = asSym
    End Function
End Class

' One statement of a batch, as PostgreSQL gets it, or what the stand-in does itself
Friend Class PgStatement
    Public Kind As String          ' SQL, RESEED, NOOP, PREPAREDOC, DECLARE, BEGIN, COMMIT
    Public Sql As String
    Public Command As String       ' the statement's first word, for the DONE token
    Public Line As Integer
    Public Params As New List(Of Object())   ' {NpgsqlDbType, value} for $1, $2, ...
    Public Names As New Dictionary(Of String, String)   ' lower case name -> as written
    Public Target As String        ' PREPAREDOC: the variable set; DECLARE: the variables
    Public Source As String        ' PREPAREDOC: the variable or parameter holding the XML
End Class

Friend Class SqlSyntaxException
    Inherits Exception
    Public ReadOnly Number As Integer
    Public Sub New(ByVal aiNumber As Integer, ByVal asMsg As String)
        MyBase.New(asMsg)
        Number = aiNumber
    End Sub
End Class

Friend Module TSql

    Private ReadOnly StatementStarts As String() = {"INSERT", "UPDATE", "DELETE", "DECLARE", "EXEC", "CREATE"}

    Public Function Tokenize(ByVal s As String) As List(Of Tok)
        Dim loToks As New List(Of Tok)
        Dim i As Integer = 0
        While i < s.Length
            Dim c As Char = s(i)
            Dim liStart As Integer = i
            Dim leKind As TokKind
            If Char.IsWhiteSpace(c) Then
                While i < s.Length AndAlso Char.IsWhiteSpace(s(i))
                    i += 1
                End While
                leKind = TokKind.Space
            ElseIf c = "-"c AndAlso i + 1 < s.Length AndAlso s(i + 1) = "-"c Then
                While i < s.Length AndAlso s(i) <> vbLf
                    i += 1
                End While
                leKind = TokKind.Space
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso i + 1 < s.Length AndAlso s(i + 1) = "'"c) Then
                If c <> "'"c Then
                    i += 1
                    liStart = i
                End If
                i += 1
                While i < s.Length
                    If s(i) = "'"c Then
                        If i + 1 < s.Length AndAlso s(i + 1) = "'"c Then
                            i += 1
                        Else
                            Exit While
                        End If
                    End If
                    i += 1
                End While
                If i >= s.Length Then
                    Throw New SqlSyntaxException(105, "Unclosed quotation mark after the character string '" & s.Substring(liStart) & "'.")
                End If
                i += 1
                leKind = TokKind.Str
            ElseIf c = "@"c Then
                i += 1
                leKind = TokKind.Var
                If i < s.Length AndAlso s(i) = "@"c Then
                    i += 1
                    leKind = TokKind.SysVar
                End If
                While i < s.Length AndAlso IsWordChar(s(i))
                    i += 1
                End While
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "#"c Then
                While i < s.Length AndAlso IsWordChar(s(i))
                    i += 1
                End While
                leKind = TokKind.Word
            ElseIf Char.IsDigit(c) Then
                While i < s.Length AndAlso (Char.IsDigit(s(i)) OrElse s(i) = "."c)
                    i += 1
                End While
                leKind = TokKind.Num
            Else
                i += 1
                If i < s.Length AndAlso "<>!".IndexOf(c) >= 0 AndAlso "=>".IndexOf(s(i)) >= 0 Then
                    i += 1
                End If
                leKind = TokKind.Sym
            End If
            loToks.Add(New Tok With {.Kind = leKind, .Text = s.Substring(liStart, i - liStart), .Pos = liStart})
        End While
        Return loToks
    End Function

    Private Function IsWordChar(ByVal c As Char) As Boolean
        Return Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "#"c OrElse c = "$"c
    End Function

    ' The statements of a batch: cut at ';' and where a new statement begins with no ';' before it
    Public Function Split(ByVal asBatch As String) As List(Of List(Of Tok))
        Dim loStmts As New List(Of List(Of Tok))
        Dim loCur As New List(Of Tok)
        Dim liDepth As Integer = 0
        Dim loToks As List(Of Tok) = Tokenize(asBatch)
        For i As Integer = 0 To loToks.Count - 1
            Dim t As Tok = loToks(i)
            If t.IsSym("(") Then liDepth += 1
            If t.IsSym(")") Then liDepth -= 1
            Dim lbCut As Boolean = False
            If liDepth = 0 AndAlso t.IsSym(";") Then
                AddStatement(loStmts, loCur)
                loCur = New List(Of Tok)
                Continue For
            End If
            If liDepth = 0 AndAlso t.Kind = TokKind.Word AndAlso HasWords(loCur) Then
                If t.IsWord(StatementStarts) AndAlso Not PrevWord(loCur).IsWord("ON") Then
                    lbCut = True
                ElseIf t.IsWord("SET") AndAlso NextWord(loToks, i) IsNot Nothing AndAlso NextWord(loToks, i).IsWord("IDENTITY_INSERT") Then
                    lbCut = True
                End If
            End If
            If lbCut Then
                AddStatement(loStmts, loCur)
                loCur = New List(Of Tok)
            End If
            loCur.Add(t)
        Next
        AddStatement(loStmts, loCur)
        Return loStmts
    End Function

    Private Sub AddStatement(ByVal aoStmts As List(Of List(Of Tok)), ByVal aoCur As List(Of Tok))
        Dim loWords As List(Of Tok) = aoCur
        While loWords.Count > 0 AndAlso loWords(0).Kind = TokKind.Space
            loWords.RemoveAt(0)
        End While
        While loWords.Count > 0 AndAlso loWords(loWords.Count - 1).Kind = TokKind.Space
            loWords.RemoveAt(loWords.Count - 1)
        End While
        If loWords.Count > 0 Then
            aoStmts.Add(loWords)
        End If
    End Sub

    Private Function HasWords(ByVal aoToks As List(Of Tok)) As Boolean
        Return aoToks.Exists(Function(t) t.Kind <> TokKind.Space)
    End Function

    Private Function PrevWord(ByVal aoToks As List(Of Tok)) As Tok
        For i As Integer = aoToks.Count - 1 To 0 Step -1
            If aoToks(i).Kind <> TokKind.Space Then Return aoToks(i)
        Next
        Return New Tok With {.Kind = TokKind.Space, .Text = ""}
    End Function

    Private Function NextWord(ByVal aoToks As List(Of Tok), ByVal i As Integer) As Tok
        For j As Integer = i + 1 To aoToks.Count - 1
            If aoToks(j).Kind <> TokKind.Space Then Return aoToks(j)
        Next
        Return Nothing
    End Function

    ' Turns one statement into PostgreSQL. aoParams: the batch's parameters by lower case name;
    ' aoVars: the batch's variables (DECLARE) by lower case name; aoDocs: prepared XML documents.
    Public Function Translate(ByVal aoToks As List(Of Tok), ByVal asBatch As String,
                              ByVal aoParams As Dictionary(Of String, Object()),
                              ByVal aoVars As Dictionary(Of String, Object),
                              ByVal aoDocs As Dictionary(Of Integer, String)) As PgStatement
        Dim st As New PgStatement
        Dim w As List(Of Tok) = aoToks.FindAll(Function(t) t.Kind <> TokKind.Space)
        st.Command = w(0).Text.ToUpperInvariant()
        st.Line = asBatch.Substring(0, w(0).Pos).Split(ChrW(10)).Length
        st.Kind = "SQL"

        Select Case st.Command
            Case "DECLARE"
                ' Only the variable names are kept; declared types and any initial value are
                ' dropped, and each variable is later bound as an integer, unlike SQL Server,
                ' which keeps the declared type.
                st.Kind = "DECLARE"
                st.Target = String.Join(",", w.FindAll(Function(t) t.Kind = TokKind.Var).ConvertAll(Function(t) t.Text.ToLowerInvariant()))
                Return st
            Case "EXEC"
                If w.Count >= 4 AndAlso w(1).IsWord("SP_XML_PREPAREDOCUMENT") AndAlso w(2).Kind = TokKind.Var Then
                    st.Kind = "PREPAREDOC"
                    st.Target = w(2).Text.ToLowerInvariant()
                    st.Source = w.FindLast(Function(t) t.Kind = TokKind.Var).Text.ToLowerInvariant()
                    Return st
                End If
                ' Only sp_xml_preparedocument is accepted; any other EXEC fails with 2812 here,
                ' even for a procedure SQL Server would run, since no procedure is ever looked up.
                Throw New SqlSyntaxException(2812, "Could not find stored procedure '" & If(w.Count > 1, w(1).Text, "") & "'.")
            Case "SET"
                If w.Count = 4 AndAlso w(1).IsWord("IDENTITY_INSERT") Then
                    ' ON does nothing here, because the identity columns made below are GENERATED
                    ' BY DEFAULT and take explicit values at any time, whereas SQL Server refuses
                    ' explicit identity values unless IDENTITY_INSERT is ON.
                    st.Kind = "NOOP"
                    If w(3).IsWord("OFF") Then
                        st.Kind = "RESEED"
                        st.Params.Add(New Object() {NpgsqlDbType.Text, w(2).Text})
                        st.Sql = "SELECT vsd_reseed($1)"
                    End If
                    Return st
                End If
                If w.Count > 4 AndAlso w(1).IsWord("TRANSACTION") Then
                    st.Sql = "SET SESSION CHARACTERISTICS AS " & String.Join(" ", w.GetRange(1, w.Count - 1).ConvertAll(Function(t) t.Text))
                    Return st
                End If
            Case "BEGIN", "COMMIT"
                If w.Count = 1 OrElse w(1).IsWord("TRAN", "TRANSACTION") Then
                    st.Kind = st.Command
                    Return st
                End If
        End Select

        Dim lbTable As Boolean = st.Command = "CREATE" AndAlso w.Count > 1 AndAlso w(1).IsWord("TABLE")
        Dim sb As New StringBuilder
        Dim i As Integer = 0
        While i < aoToks.Count
            Dim t As Tok = aoToks(i)
            If t.Kind = TokKind.Word Then
                Dim lsLower As String = t.Text.ToLowerInvariant()
                If Not st.Names.ContainsKey(lsLower) Then st.Names(lsLower) = t.Text
            End If
            If lbTable AndAlso t.IsWord("CHAR", "VARCHAR", "NVARCHAR", "TEXT", "NTEXT") Then
                ' a character column compares and sorts as under SQL Server's default collation (PgSetup.sql)
                sb.Append(PgType(t))
                If NextIs(aoToks, i, "(") Then
                    sb.Append("(" & String.Join("", TakeParens(aoToks, i).ConvertAll(Function(x) x.Text)) & ")")
                Else
                    i += 1
                End If
                sb.Append(" COLLATE vsd_ci")
                Continue While
            ElseIf t.IsWord("IDENTITY") AndAlso NextIs(aoToks, i, "(") Then
                Dim loArgs As List(Of Tok) = TakeParens(aoToks, i)
                Dim loNums As List(Of Tok) = loArgs.FindAll(Function(a) a.Kind = TokKind.Num)
                sb.Append("GENERATED BY DEFAULT AS IDENTITY (START WITH " & loNums(0).Text & " INCREMENT BY " & loNums(1).Text & ")")
                Continue While
            ElseIf t.IsWord("CONVERT") AndAlso NextIs(aoToks, i, "(") Then
                ' CONVERT(type, expr, style) -> vsd_convert(expr, style)
                i = SkipTo(aoToks, i, "(")
                Dim liDepth As Integer = 0
                Do
                    i += 1
                    If aoToks(i).IsSym("(") Then liDepth += 1
                    If aoToks(i).IsSym(")") Then liDepth -= 1
                Loop Until liDepth = 0 AndAlso aoToks(i).IsSym(",")
                ' The named type is skipped and never reaches vsd_convert, so the value is not
                ' converted to that type as SQL Server would convert it.
                sb.Append("vsd_convert(")
            ElseIf t.IsWord("DATEDIFF") AndAlso NextIs(aoToks, i, "(") Then
                i = SkipTo(aoToks, i, "(")
                i = SkipTo(aoToks, i, Nothing)
                sb.Append("datediff('" & aoToks(i).Text & "'")
            ElseIf t.IsWord("DELETE") AndAlso Not NextWord(aoToks, i).IsWord("FROM") Then
                sb.Append("DELETE FROM")
            ElseIf t.IsWord("OPENXML") AndAlso NextIs(aoToks, i, "(") Then
                sb.Append(OpenXml(aoToks, i, st, aoVars, aoDocs))
                Continue While
            ElseIf t.Kind = TokKind.SysVar Then
                ' Only @@IDENTITY is known; other system variables such as @@ROWCOUNT or @@ERROR
                ' fail with 137 here, while SQL Server supplies them.
                If t.Text.ToUpperInvariant() <> "@@IDENTITY" Then
                    Throw New SqlSyntaxException(137, "Must declare the scalar variable """ & t.Text & """.")
                End If
                sb.Append("lastval()")
            ElseIf t.Kind = TokKind.Var Then
                Dim lsName As String = t.Text.ToLowerInvariant()
                If aoVars.ContainsKey(lsName) Then
                    st.Params.Add(New Object() {NpgsqlDbType.Integer, aoVars(lsName)})
                    sb.Append("$" & st.Params.Count)
                ElseIf aoParams.ContainsKey(lsName) Then
                    sb.Append(ParamRef(st, lsName, aoParams(lsName)))
                Else
                    Throw New SqlSyntaxException(137, "Must declare the scalar variable """ & t.Text & """.")
                End If
            ElseIf t.Kind = TokKind.Space Then
                sb.Append(" ")
            Else
                sb.Append(PgType(t))
            End If
            i += 1
        End While
        st.Sql = sb.ToString()
        Return st
    End Function

    ' PostgreSQL's name of a T-SQL type that it lacks; any other token as written
    Private Function PgType(ByVal t As Tok) As String
        If t.IsWord("DATETIME") Then Return "timestamp(3)"
        If t.IsWord("NTEXT") Then Return "text"
        If t.IsWord("NVARCHAR") Then Return "varchar"
        Return t.Text
    End Function

    ' $n for a parameter, the same n each time the statement names it
    Private Function ParamRef(ByVal st As PgStatement, ByVal asName As String, ByVal aoParam As Object()) As String
        Dim liIx As Integer = st.Params.IndexOf(aoParam)
        If liIx < 0 Then
            st.Params.Add(aoParam)
            liIx = st.Params.Count - 1
        End If
        Return "$" & (liIx + 1)
    End Function

    Private Function NextIs(ByVal aoToks As List(Of Tok), ByVal i As Integer, ByVal asSym As String) As Boolean
        Dim t As Tok = NextWord(aoToks, i)
        Return t IsNot Nothing AndAlso t.IsSym(asSym)
    End Function

    ' The index of the next token that is not space (and is asSym, when given)
    Private Function SkipTo(ByVal aoToks As List(Of Tok), ByVal i As Integer, ByVal asSym As String) As Integer
        Do
            i += 1
        Loop Until aoToks(i).Kind <> TokKind.Space AndAlso (asSym Is Nothing OrElse aoToks(i).IsSym(asSym))
        Return i
    End Function

    ' The tokens inside the parentheses that follow token i; i moves past the closing one
    Private Function TakeParens(ByVal aoToks As List(Of Tok), ByRef i As Integer) As List(Of Tok)
        i = SkipTo(aoToks, i, "(")
        Dim liStart As Integer = i + 1
        Dim liDepth As Integer = 0
        Do
            If aoToks(i).IsSym("(") Then liDepth += 1
            If aoToks(i).IsSym(")") Then liDepth -= 1
            i += 1
        Loop Until liDepth = 0
        Return aoToks.GetRange(liStart, i - 1 - liStart)
    End Function

    ' OPENXML(@idoc, 'rowpattern', 0) WITH (col type ['pattern'], ...) -> XMLTABLE over the prepared
    ' document, whose elements carry their node id (mpid) and their parent's (mpparentid)
    Private Function OpenXml(ByVal aoToks As List(Of Tok), ByRef i As Integer, ByVal st As PgStatement,
                             ByVal aoVars As Dictionary(Of String, Object), ByVal aoDocs As Dictionary(Of Integer, String)) As String
        Dim loArgs As List(Of Tok) = TakeParens(aoToks, i).FindAll(Function(t) t.Kind <> TokKind.Space)
        Dim lsDocVar As String = loArgs(0).Text.ToLowerInvariant()
        Dim liDoc As Integer
        If Not aoVars.ContainsKey(lsDocVar) OrElse aoVars(lsDocVar) Is Nothing OrElse Not aoDocs.ContainsKey(CInt(aoVars(lsDocVar))) Then
            Throw New SqlSyntaxException(6607, "sp_xml_preparedocument has not been called for the document handle " & loArgs(0).Text & ".")
        End If
        liDoc = CInt(aoVars(lsDocVar))
        ' Index 2 is the row pattern (0 is the handle, 1 the comma). The flags argument is never
        ' read, so a column without a pattern always maps to the attribute of its own name, and
        ' SQL Server's element-centric flag 2 has no effect.
        Dim lsRowPath As String = loArgs(2).Text

        While i < aoToks.Count AndAlso aoToks(i).Kind = TokKind.Space
            i += 1
        End While
        ' SQL Server returns its edge table for OPENXML without WITH; here that form fails with
        ' 102.
        If i >= aoToks.Count OrElse Not aoToks(i).IsWord("WITH") Then
            Throw New SqlSyntaxException(102, "Incorrect syntax near 'OPENXML': only OPENXML ... WITH (...) is supported.")
        End If
        Dim loCols As List(Of Tok) = TakeParens(aoToks, i).FindAll(Function(t) t.Kind <> TokKind.Space)
        loCols.Add(New Tok With {.Kind = TokKind.Sym, .Text = ","})

        Dim sb As New StringBuilder
        Dim loCol As New List(Of Tok)
        Dim liDepth As Integer = 0
        For Each t As Tok In loCols
            If t.IsSym("(") Then liDepth += 1
            If t.IsSym(")") Then liDepth -= 1
            If liDepth = 0 AndAlso t.IsSym(",") Then
                Dim lsName As String = loCol(0).Text
                If Not st.Names.ContainsKey(lsName.ToLowerInvariant()) Then st.Names(lsName.ToLowerInvariant()) = lsName
                Dim lsPath As String
                Dim loType As List(Of Tok)
                If loCol(loCol.Count - 1).Kind = TokKind.Str Then
                    lsPath = loCol(loCol.Count - 1).Text.Replace("@mp:id", "@mpid").Replace("@mp:parentid", "@mpparentid")
                    loType = loCol.GetRange(1, loCol.Count - 2)
                Else
                    lsPath = "'@" & lsName & "'"
                    loType = loCol.GetRange(1, loCol.Count - 1)
                End If
                Dim lsType As String = String.Join("", loType.ConvertAll(AddressOf PgType))
                If sb.Length > 0 Then sb.Append(", ")
                sb.Append(lsName & " " & lsType & " PATH " & lsPath)
                loCol = New List(Of Tok)
            Else
                loCol.Add(t)
            End If
        Next
        Dim loDoc As Object() = {NpgsqlDbType.Text, aoDocs(liDoc)}
        st.Params.Add(loDoc)
        Return "XMLTABLE(" & lsRowPath & " PASSING ($" & st.Params.Count & "::xml) COLUMNS " & sb.ToString() & ") AS vsd_openxml"
    End Function

End Module
