Imports System.Data.SqlClient
Imports VSDCommon
Imports Xunit

' Set-up, log in and version against the SQL Server stand-in
Public Class DBSetUpTests

    <Fact>
    Public Sub InitDBAndSrvSetsUpANewDatabaseOnce()
        Dim loGen As New Gen
        loGen.OpenIniFile(IniFile)
        Dim lsDB As String = loGen.GetIniStrValue("DataBase", "DB")
        SetIni("DataBase", "DB", "VSDDInit" & DateTime.Now.Ticks)
        Try
            Dim lsRet As String = NewDL().InitDBAndSrv(1, "Main catalogue")
            Assert.Equal("O", Val(lsRet, "Sts"))
            Assert.Equal("Y", Val(lsRet, "RunInit"))
            Assert.Equal("1.0.0", Val(lsRet, "DBVer"))
            Assert.Equal("1.0.3", Val(lsRet, "SrvVer_Major") & "." & Val(lsRet, "SrvVer_Minor") & "." & Val(lsRet, "SrvVer_Rel"))

            Assert.Equal("0", Val(NewDL().GetUserID("Admin", "1234"), "UserID"))
            Dim lsCats As String = Unzip(NewDL().GetCategoriesList(0, 1, -1))
            Assert.Equal("0", Val(lsCats, "ID", "Main catalogue"))
            Assert.Equal("1", Val(lsCats, "Count"))

            lsRet = NewDL().InitDBAndSrv(1, "Main catalogue")
            Assert.Equal("O", Val(lsRet, "Sts"))
            Assert.Equal("N", Val(lsRet, "RunInit"))
            Assert.Equal("1", Val(Unzip(NewDL().GetCategoriesList(0, 1, -1)), "Count"))
        Finally
            SetIni("DataBase", "DB", lsDB)
        End Try
    End Sub

    <Fact>
    Public Sub GetUserIDChecksNameAndPassword()
        Dim lsRet As String = NewDB().GetUserID("Admin", "1234")
        Assert.Equal("O", Val(lsRet, "Sts"))
        Assert.Equal("0", Val(lsRet, "UserID"))
        Assert.Equal("1", Val(lsRet, "UserType"))

        lsRet = NewDB().GetUserID("Admin", "4321")
        Assert.Equal("D", Val(lsRet, "Sts"))
        Assert.Equal("Wrong password", Val(lsRet, "Msg"))
        Assert.Equal("-2", Val(lsRet, "UserID"))

        lsRet = NewDB().GetUserID("Nobody", "1234")
        Assert.Equal("D", Val(lsRet, "Sts"))
        Assert.Equal("Wrong user name", Val(lsRet, "Msg"))
        Assert.Equal("-1", Val(lsRet, "UserID"))
    End Sub

    <Fact>
    Public Sub GetVersionGivesDBAndServerVersions()
        Dim lsRet As String = NewDB().GetVersion()
        Assert.Equal("O", Val(lsRet, "Sts"))
        Assert.Equal("1.0.0", Val(lsRet, "DBVer"))
        Assert.Equal(NewDB().StrVersion, Val(lsRet, "SrvVer_Major") & "." & Val(lsRet, "SrvVer_Minor") & "." & Val(lsRet, "SrvVer_Rel"))
    End Sub

    <Fact>
    Public Sub GetErrorsMsgReadsTheServersErrors()
        Using loCn As New SqlConnection(ConnStr())
            loCn.Open()
            Dim loCmd As New SqlCommand("SELECT 1 FROM USERS;" & vbLf & "SELECT NO_SUCH_COLUMN FROM USERS", loCn)
            Dim loErr As SqlException = Assert.Throws(Of SqlException)(Sub() loCmd.ExecuteNonQuery())
            Dim lsMsg As String = NewDB().GetErrorsMsg(loErr)
            Assert.Contains("Index #0", lsMsg)
            Assert.Contains("no_such_column", lsMsg)
            Assert.Contains("LineNumber: 2", lsMsg)
            Assert.Contains("Procedure: ", lsMsg)
        End Using
    End Sub

End Class
