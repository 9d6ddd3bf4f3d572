Imports System.Globalization
Imports System.Threading
Imports Xunit

' Users, categories and the DB log against the SQL Server stand-in
Public Class UsersCategoriesLogTests

    ''' <summary>
    ''' Tests the user, category and log jobs of DLGarment on the database that NewDB prepares.
    ''' UserBwx builds the BWX that AddUser and EditUser read, leaving UserID empty for a new user.
    ''' Names get eight GUID hex characters so that repeated runs do not hit the "already exists"
    ''' replies. Each test takes its object through add, duplicate add, list, edit and delete in
    ''' that order, with later steps using the id that the add returned.
    ''' </summary>
    Private Function UserBwx(ByVal asName As String, ByVal asPass As String, Optional ByVal asUserID As String = "") As String
        Return "<BW_XML><Obj N=""User""><Atr N=""UserID"" V=""" & asUserID & """/><Atr N=""Name"" V=""" & asName &
               """/><Atr N=""FullName"" V=""Full " & asName & """/><Atr N=""Pass"" V=""" & asPass & """/><Atr N=""Type"" V=""2""/></Obj></BW_XML>"
    End Function

    <Fact>
    Public Sub AddEditAndDeleteAUser()
        Dim lsName As String = "u" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim lsRet As String = NewDB().AddUser(0, UserBwx(lsName, "first-pass"))
        Assert.Equal("O", ReplyValue(lsRet, "Sts"))
        Dim lsID As String = ReplyValue(lsRet, "UserID")
        ' GetUserID with the right password gives back the id that AddUser returned.
        Assert.Equal(lsID, ReplyValue(NewDB().GetUserID(lsName, "first-pass"), "UserID"))

        lsRet = NewDB().AddUser(0, UserBwx(lsName, "other"))
        Assert.Equal("D", ReplyValue(lsRet, "Sts"))
        Assert.Equal("User already exists.", ReplyValue(lsRet, "Msg"))

        ' Listing by one user's id gives that user alone, with the password.
        Dim lsList As String = Unzip(NewDB().GetUsersList(CInt(lsID)))
        Assert.Equal("1", ReplyValue(lsList, "Count"))
        Assert.Equal("first-pass", ReplyValue(lsList, "Pass", lsName))
        Assert.Equal("Full " & lsName, ReplyValue(lsList, "FName", lsName))
        ' Listing with -1 gives every user, with Admin as id 0 and passwords empty.
        lsList = Unzip(NewDB().GetUsersList(-1))
        Assert.Equal("0", ReplyValue(lsList, "ID", "Admin"))
        Assert.Equal("", ReplyValue(lsList, "Pass", lsName))

        Assert.Equal("O", ReplyValue(NewDB().EditUser(0, UserBwx(lsName, "second-pass", lsID)), "Sts"))
        Assert.Equal("O", ReplyValue(NewDB().GetUserID(lsName, "second-pass"), "Sts"))
        ' After the edit the old password is refused with "Wrong password".
        Assert.Equal("Wrong password", ReplyValue(NewDB().GetUserID(lsName, "first-pass"), "Msg"))

        Assert.Equal("O", ReplyValue(NewDB().DelUser(0, CInt(lsID)), "Sts"))
        ' After the delete the name itself is unknown.
        Assert.Equal("Wrong user name", ReplyValue(NewDB().GetUserID(lsName, "second-pass"), "Msg"))
    End Sub

    ' User data that is not BWX reads as empty values: AddUser's own insert fails and it replies F
    <Fact>
    Public Sub AddUserOfDataThatIsNotBwxReplies()
        Dim lsRet As String = NewDB().AddUser(0, "not xml")
        Assert.Equal("F", ReplyValue(lsRet, "Sts"))
    End Sub

    <Fact>
    Public Sub AddListEditAndDeleteCategories()
        Dim lsRoot As String = "c" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim lsRet As String = NewDB().AddCategory(0, 1, -1, lsRoot, "root")
        Assert.Equal("O", ReplyValue(lsRet, "Sts"))
        Dim liRoot As Integer = CInt(ReplyValue(lsRet, "CatID"))
        lsRet = NewDB().AddCategory(0, 1, -1, lsRoot, "again")
        Assert.Equal("D", ReplyValue(lsRet, "Sts"))
        Assert.Equal("Category already exists.", ReplyValue(lsRet, "Msg"))

        Dim liShirts As Integer = CInt(ReplyValue(NewDB().AddCategory(0, 1, liRoot, "Shirts", ""), "CatID"))
        Dim liCoats As Integer = CInt(ReplyValue(NewDB().AddCategory(0, 1, liRoot, "Coats", ""), "CatID"))
        ' In the top-level list the root reports its two children.
        Assert.Equal("2", ReplyValue(Unzip(NewDB().GetCategoriesList(0, 1, -1)), "Child", lsRoot))
        Dim lsList As String = Unzip(NewDB().GetCategoriesList(0, 1, liRoot))
        Assert.Equal("2", ReplyValue(lsList, "Count"))
        Assert.Equal(CStr(liShirts), ReplyValue(lsList, "ID", "Shirts"))

        Assert.Equal("O", ReplyValue(NewDB().EditCategory(0, 1, liShirts, "Blouses", "light"), "Sts"))
        Assert.Equal(CStr(liShirts), ReplyValue(Unzip(NewDB().GetCategoriesList(0, 1, liRoot)), "ID", "Blouses"))
        ' Renaming to a sibling's name replies D and gives back the sibling's CatID.
        lsRet = NewDB().EditCategory(0, 1, liShirts, "Coats", "")
        Assert.Equal("D", ReplyValue(lsRet, "Sts"))
        Assert.Equal(CStr(liCoats), ReplyValue(lsRet, "CatID"))

        ' A category with children is refused; once Shirts, now Blouses, is deleted, one child
        ' remains.
        Assert.Equal("D", ReplyValue(NewDB().DelCategory(0, 1, liRoot), "Sts"))
        Assert.Equal("O", ReplyValue(NewDB().DelCategory(0, 1, liShirts), "Sts"))
        Assert.Equal("1", ReplyValue(Unzip(NewDB().GetCategoriesList(0, 1, liRoot)), "Count"))
    End Sub

    <Fact>
    Public Sub GetLogGivesTheLinesBetweenTwoTimes()
        Const FORM As String = "dd MMM yyyy HH:mm:ss:fff"
        NewDB().GetCategoriesList(0, 1, -1)
        ' The pause puts the GetCategoriesList line before lsFrom.
        Thread.Sleep(50)
        Dim lsFrom As String = DateTime.Now.ToString(FORM, CultureInfo.InvariantCulture)
        NewDB().GetUsersList(-1)
        ' lsTo is one second ahead so that the GetUsersList line falls inside the range.
        Dim lsTo As String = DateTime.Now.AddSeconds(1).ToString(FORM, CultureInfo.InvariantCulture)

        Dim lsLog As String = Unzip(NewDB().GetLog(lsFrom, lsTo))
        Assert.Equal("O", ReplyValue(lsLog, "Sts"))
        ' Log lines come back as objects named by their text, so only the later call is found and
        ' the earlier one gives Nothing.
        Assert.Equal("44", ReplyValue(lsLog, "Func", "----------- GetUsersList(-1)"))
        Assert.Null(ReplyValue(lsLog, "Func", "----------- GetCategoriesList(0, 1,-1)"))
    End Sub

End Class
