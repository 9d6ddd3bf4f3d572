Imports System.Globalization
Imports System.Threading
Imports Xunit

' Users, categories and the DB log against the SQL Server stand-in
Public Class UsersCategoriesLogTests

    Private Function UserBwx(ByVal asName As String, ByVal asPass As String, Optional ByVal asUserID As String = "") As String
        Return "<BW_XML><Obj N=""User""><Atr N=""UserID"" V=""" & asUserID & """/><Atr N=""Name"" V=""" & asName &
               """/><Atr N=""FullName"" V=""Full " & asName & """/><Atr N=""Pass"" V=""" & asPass & """/><Atr N=""Type"" V=""2""/></Obj></BW_XML>"
    End Function

    <Fact>
    Public Sub AddEditAndDeleteAUser()
        Dim lsName As String = "u" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim lsRet As String = NewDB().AddUser(0, UserBwx(lsName, "first-pass"))
        Assert.Equal("O", Val(lsRet, "Sts"))
        Dim lsID As String = Val(lsRet, "UserID")
        Assert.Equal(lsID, Val(NewDB().GetUserID(lsName, "first-pass"), "UserID"))

        lsRet = NewDB().AddUser(0, UserBwx(lsName, "other"))
        Assert.Equal("D", Val(lsRet, "Sts"))
        Assert.Equal("User already exists.", Val(lsRet, "Msg"))

        Dim lsList As String = Unzip(NewDB().GetUsersList(CInt(lsID)))
        Assert.Equal("1", Val(lsList, "Count"))
        Assert.Equal("first-pass", Val(lsList, "Pass", lsName))
        Assert.Equal("Full " & lsName, Val(lsList, "FName", lsName))
        Assert.Equal("0", Val(Unzip(NewDB().GetUsersList(-1)), "ID", "Admin"))

        Assert.Equal("O", Val(NewDB().EditUser(0, UserBwx(lsName, "second-pass", lsID)), "Sts"))
        Assert.Equal("O", Val(NewDB().GetUserID(lsName, "second-pass"), "Sts"))
        Assert.Equal("Wrong password", Val(NewDB().GetUserID(lsName, "first-pass"), "Msg"))

        Assert.Equal("O", Val(NewDB().DelUser(0, CInt(lsID)), "Sts"))
        Assert.Equal("Wrong user name", Val(NewDB().GetUserID(lsName, "second-pass"), "Msg"))
    End Sub

    <Fact>
    Public Sub AddListEditAndDeleteCategories()
        Dim lsRoot As String = "c" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim lsRet As String = NewDB().AddCategory(0, 1, -1, lsRoot, "root")
        Assert.Equal("O", Val(lsRet, "Sts"))
        Dim liRoot As Integer = CInt(Val(lsRet, "CatID"))
        lsRet = NewDB().AddCategory(0, 1, -1, lsRoot, "again")
        Assert.Equal("D", Val(lsRet, "Sts"))
        Assert.Equal("Category already exists.", Val(lsRet, "Msg"))

        Dim liShirts As Integer = CInt(Val(NewDB().AddCategory(0, 1, liRoot, "Shirts", ""), "CatID"))
        Dim liCoats As Integer = CInt(Val(NewDB().AddCategory(0, 1, liRoot, "Coats", ""), "CatID"))
        Assert.Equal("2", Val(Unzip(NewDB().GetCategoriesList(0, 1, -1)), "Child", lsRoot))
        Dim lsList As String = Unzip(NewDB().GetCategoriesList(0, 1, liRoot))
        Assert.Equal("2", Val(lsList, "Count"))
        Assert.Equal(CStr(liShirts), Val(lsList, "ID", "Shirts"))

        Assert.Equal("O", Val(NewDB().EditCategory(0, 1, liShirts, "Blouses", "light"), "Sts"))
        Assert.Equal(CStr(liShirts), Val(Unzip(NewDB().GetCategoriesList(0, 1, liRoot)), "ID", "Blouses"))
        lsRet = NewDB().EditCategory(0, 1, liShirts, "Coats", "")
        Assert.Equal("D", Val(lsRet, "Sts"))
        Assert.Equal(CStr(liCoats), Val(lsRet, "CatID"))

        Assert.Equal("D", Val(NewDB().DelCategory(0, 1, liRoot), "Sts"))
        Assert.Equal("O", Val(NewDB().DelCategory(0, 1, liShirts), "Sts"))
        Assert.Equal("1", Val(Unzip(NewDB().GetCategoriesList(0, 1, liRoot)), "Count"))
    End Sub

    <Fact>
    Public Sub GetLogGivesTheLinesBetweenTwoTimes()
        Const FORM As String = "dd MMM yyyy HH:mm:ss:fff"
        NewDB().GetCategoriesList(0, 1, -1)
        Thread.Sleep(50)
        Dim lsFrom As String = DateTime.Now.ToString(FORM, CultureInfo.InvariantCulture)
        NewDB().GetUsersList(-1)
        Dim lsTo As String = DateTime.Now.AddSeconds(1).ToString(FORM, CultureInfo.InvariantCulture)

        Dim lsLog As String = Unzip(NewDB().GetLog(lsFrom, lsTo))
        Assert.Equal("O", Val(lsLog, "Sts"))
        Assert.Equal("44", Val(lsLog, "Func", "----------- GetUsersList(-1)"))
        Assert.Null(Val(lsLog, "Func", "----------- GetCategoriesList(0, 1,-1)"))
        Assert.Equal(Environment.MachineName, NewDB().GetMachineName())
    End Sub

End Class
