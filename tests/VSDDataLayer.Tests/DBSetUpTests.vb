Imports System.Data.SqlClient
Imports VSDCommon
Imports Xunit

' Set-up, log in and version against the SQL Server stand-in
Public Class DBSetUpTests

    ' On a new database and with no Catalog in the settings file: InitDBAndSrv writes the catalog
    ' into both, and gives the Admin user the settings' AdminPass
    <Fact>
    Public Sub InitDBAndSrvSetsUpANewDatabaseOnce()
        Dim loGen As New Gen
        loGen.OpenIniFile(IniFile)
        Dim lsDB As String = loGen.GetIniStrValue("DataBase", "DB")
        Dim lsCatalog As String = loGen.GetIniStrValue("DataBase", "Catalog")
        Dim lsAdminPass As String = loGen.GetIniStrValue("DataBase", "AdminPass")
        ' The ticks make the database name new on every run, so InitDBAndSrv meets a database with
        ' no catalog; the Finally block drops it again.
        Dim lsNewDB As String = "VSDDInit" & DateTime.Now.Ticks
        SetIni("DataBase", "DB", lsNewDB)
        SetIni("DataBase", "Catalog", "")
        ' The setting holds the encrypted form; the login check further down uses the plain text.
        SetIni("DataBase", "AdminPass", New Encryptor().Encrypt("first-admin"))
        Try
            Dim lsRet As String = NewDL().InitDBAndSrv(3, "Main catalogue")
            Assert.Equal("O", ReplyValue(lsRet, "Sts"))
            Assert.Equal("Y", ReplyValue(lsRet, "RunInit"))
            Assert.Equal("1.0.0", ReplyValue(lsRet, "DBVer"))
            Assert.Equal("1.0.3", ReplyValue(lsRet, "SrvVer_Major") & "." & ReplyValue(lsRet, "SrvVer_Minor") & "." & ReplyValue(lsRet, "SrvVer_Rel"))
            ' Opened again so the catalog setting is read after InitDBAndSrv has run.
            loGen.OpenIniFile(IniFile)
            Assert.Equal("3", loGen.GetIniStrValue("DataBase", "Catalog"))
            Assert.Equal("3", Scalar("SELECT PARAM_VALUE FROM PARAM_VALUES WHERE PARAM_CODE = @p0", "CATALOG"))

            Assert.Equal("0", ReplyValue(NewDL().GetUserID("Admin", "first-admin"), "UserID"))
            Dim lsCats As String = Unzip(NewDL().GetCategoriesList(0, 3, -1))
            Assert.Equal("0", ReplyValue(lsCats, "ID", "Main catalogue"))
            Assert.Equal("1", ReplyValue(lsCats, "Count"))

            ' A second run on the same database must report RunInit N and add no second category,
            ' so the count stays at 1.
            lsRet = NewDL().InitDBAndSrv(3, "Main catalogue")
            Assert.Equal("O", ReplyValue(lsRet, "Sts"))
            Assert.Equal("N", ReplyValue(lsRet, "RunInit"))
            Assert.Equal("1", ReplyValue(Unzip(NewDL().GetCategoriesList(0, 3, -1)), "Count"))
        Finally
            ' The settings are put back before the drop, so later tests use the usual database
            ' even when an assertion above failed.
            SetIni("DataBase", "DB", lsDB)
            SetIni("DataBase", "Catalog", lsCatalog)
            SetIni("DataBase", "AdminPass", lsAdminPass)
            ' Pooled connections still open on the new database would make DROP DATABASE fail, so
            ' the pools are emptied first.
            SqlConnection.ClearAllPools()
            Scalar("DROP DATABASE " & lsNewDB)
        End Try
    End Sub

    <Fact>
    Public Sub GetUserIDChecksNameAndPassword()
        Dim lsRet As String = NewDB().GetUserID("Admin", "1234")
        Assert.Equal("O", ReplyValue(lsRet, "Sts"))
        Assert.Equal("0", ReplyValue(lsRet, "UserID"))
        Assert.Equal("1", ReplyValue(lsRet, "UserType"))

        ' A wrong password and an unknown name are told apart by both message and ID: -2 for the
        ' password, -1 for the name.
        lsRet = NewDB().GetUserID("Admin", "4321")
        Assert.Equal("D", ReplyValue(lsRet, "Sts"))
        Assert.Equal("Wrong password", ReplyValue(lsRet, "Msg"))
        Assert.Equal("-2", ReplyValue(lsRet, "UserID"))

        lsRet = NewDB().GetUserID("Nobody", "1234")
        Assert.Equal("D", ReplyValue(lsRet, "Sts"))
        Assert.Equal("Wrong user name", ReplyValue(lsRet, "Msg"))
        Assert.Equal("-1", ReplyValue(lsRet, "UserID"))
    End Sub

    <Fact>
    Public Sub GetVersionGivesDBAndServerVersions()
        Dim lsRet As String = NewDB().GetVersion()
        Assert.Equal("O", ReplyValue(lsRet, "Sts"))
        Assert.Equal("1.0.0", ReplyValue(lsRet, "DBVer"))
        ' Unlike the set-up test, which pins 1.0.3, the server version is checked against
        ' StrVersion of the same class.
        Assert.Equal(NewDB().StrVersion, ReplyValue(lsRet, "SrvVer_Major") & "." & ReplyValue(lsRet, "SrvVer_Minor") & "." & ReplyValue(lsRet, "SrvVer_Rel"))
    End Sub

    <Fact>
    Public Sub GetErrorsMsgReadsTheServersErrors()
        Using loCn As New SqlConnection(ConnStr())
            loCn.Open()
            ' The error is in the second statement, after a line feed, so the line number must
            ' come through from the server; ExecuteNonQuery reads past the first SELECT's rows.
            Dim loCmd As New SqlCommand("SELECT 1 FROM USERS;" & vbLf & "SELECT NO_SUCH_COLUMN FROM USERS", loCn)
            Dim loErr As SqlException = Assert.Throws(Of SqlException)(Sub() loCmd.ExecuteNonQuery())
            Dim lsMsg As String = NewDB().GetErrorsMsg(loErr)
            Dim loFirst As SqlError = loErr.Errors(0)
            ' Only the start is checked: the first error's index, message and line number, each on
            ' its own CRLF-ended line.
            Assert.StartsWith("Index #0" & vbCrLf & "Message: " & loFirst.Message & vbCrLf & "LineNumber: " & loFirst.LineNumber & vbCrLf, lsMsg)
        End Using
    End Sub

End Class
