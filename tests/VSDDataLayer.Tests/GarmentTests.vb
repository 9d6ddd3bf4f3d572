Imports System.IO
Imports System.Xml
Imports VSDCommon
Imports Xunit

' Garments against the SQL Server stand-in, in the order a caller follows
Public Class GarmentTests

    ''' <summary>
    ''' Tests DLGarment's garment jobs in the order a caller uses them: get an id, lock it with
    ''' CheckLockStsAndSetAction, save, load, set or clear an action, then unlock and delete.
    ''' GarmentXml builds a garment, Canon compares garments whatever their row order, Load splits
    ''' GetGarment's reply in two, and SavedGarment chains category, id, lock and save into one
    ''' call. Each test makes its own category and ids through fresh calls. Actions counts a
    ''' garment's GARMENTS_ACTIONS rows to show when a lock or action is held or has been cleared.
    ''' </summary>
    Private Const PC As String = "PC1"
    ''' <summary>
    ''' Passed as the process to every lock and action. SetActionRulesAndCleanAction shows that a
    ''' call with another process (7) is refused on an action started with this one.
    ''' </summary>
    Private Const PROC As Integer = 100

    ' A garment: name (476), two colours with IX (274), size (281), a nested closet object with its
    ' picture file (288, a file pointer) and a packed pattern object
    Private Function GarmentXml(ByVal asName As String, Optional ByVal asColor As String = "blue") As String
        ' The Color at IX 0 takes asColor, so a second save can change a repeated attribute and
        ' Canon must still see it.
        Return "<BW_XML><Obj N=""Garment""><Atr N=""Name"" V=""" & asName & """ T=""S""/>" &
               "<Atr N=""Color"" IX=""0"" V=""" & asColor & """ T=""S3""/><Atr N=""Color"" IX=""1"" V=""white"" T=""S3""/>" &
               "<Atr N=""Size"" V=""42"" T=""I""/><Obj N=""Closet""><Atr N=""ClosetPictureFileName"" V=""FRONT.JPG"" T=""S""/></Obj>" &
               "<Obj N=""Pattern""><Pt X=""1"" Y=""2""/><Pt X=""3"" Y=""4""/></Obj></Obj></BW_XML>"
    End Function

    ' Each element with its path and attributes, in an order that does not depend on the rows' order
    Private Function Canon(ByVal asXml As String) As String
        Dim loDoc As New XmlDocument
        loDoc.LoadXml(asXml)
        Dim loLines As New List(Of String)
        ' Each element, walked up to the document, gives a path such as
        ' BW_XML[]/Obj[Garment]/Atr[Name]/, followed by its own attributes as sorted name=value
        ' pairs.
        For Each loEl As XmlElement In loDoc.SelectNodes("//*")
            Dim lsLine As String = ""
            Dim loUp As XmlNode = loEl
            ' The walk stops at the document node, which is not an XmlElement, so BW_XML is the
            ' first step of every path.
            While TypeOf loUp Is XmlElement
                lsLine = loUp.Name & "[" & CType(loUp, XmlElement).GetAttribute("N") & "]/" & lsLine
                loUp = loUp.ParentNode
            End While
            Dim loAttrs As New List(Of String)
            For Each loAttr As XmlAttribute In loEl.Attributes
                loAttrs.Add(loAttr.Name & "=" & loAttr.Value)
            Next
            loAttrs.Sort()
            loLines.Add(lsLine & String.Join(",", loAttrs))
        Next
        ' Sorting the lines drops document order, so the two Pt elements compare equal in either
        ' order, while duplicates stay, so a lost or extra element still shows.
        loLines.Sort()
        Return String.Join(vbLf, loLines)
    End Function

    ' GetGarment's reply: the RetVal document, then the garment's
    Private Function Load(ByVal aiUser As Integer, ByVal aiID As Integer, ByVal aiAction As Integer, ByVal asPC As String, ByVal abFromDB As Boolean, ByRef asGarment As String) As String
        ' The unzipped reply is the RetVal BW_XML followed at once by the garment's BW_XML, or by
        ' nothing. Cutting just after the first closing tag puts the first document in the return
        ' value and the rest in asGarment.
        Dim lsReply As String = Unzip(NewDB().GetGarment(aiUser, aiID, aiAction, asPC, PROC, abFromDB))
        Dim liEnd As Integer = lsReply.IndexOf("</BW_XML>") + "</BW_XML>".Length
        asGarment = lsReply.Substring(liEnd)
        Return lsReply.Substring(0, liEnd)
    End Function

    Private Function NewID() As Integer
        Return CInt(ReplyValue(NewDB().GetNewGarmentID(0, PC, PROC), "IDinDB"))
    End Function

    Private Function NewCategory() As Integer
        ' Eight GUID hex characters make the name new, since AddCategory replies D to a name that
        ' already exists.
        Return CInt(ReplyValue(NewDB().AddCategory(0, 1, -1, "cat" & Guid.NewGuid().ToString("N").Substring(0, 8), ""), "CatID"))
    End Function

    ' A garment saved under a new category of its own, still locked by user 0 on PC1 when abKeepLock
    Private Function SavedGarment(ByVal asName As String, ByRef aiCategory As Integer, Optional ByVal abKeepLock As Boolean = False) As Integer
        aiCategory = NewCategory()
        Dim liID As Integer = NewID()
        ' The lock has to be taken before the save. SaveNewGarment's last argument is Not
        ' abKeepLock, so a caller passing True still holds the lock afterwards.
        Assert.Equal("O", ReplyValue(NewDB().CheckLockStsAndSetAction(0, liID, PC, PROC), "Sts"))
        Assert.Equal("O", ReplyValue(NewDB().SaveNewGarment(0, PC, PROC, liID, aiCategory, Zip(GarmentXml(asName)), Not abKeepLock), "Sts"))
        Return liID
    End Function

    Private Function Actions(ByVal aiID As Integer) As Integer
        Return CInt(Scalar("SELECT COUNT(*) FROM GARMENTS_ACTIONS WHERE GARMENT_ID = @p0", aiID))
    End Function

    <Fact>
    Public Sub NewIdsAndExternalIds()
        Dim lsRet As String = NewDB().GetNewGarmentID(0, PC, PROC)
        Assert.Equal("O", ReplyValue(lsRet, "Sts"))
        Dim liID As Integer = CInt(ReplyValue(lsRet, "IDinDB"))
        ' Each new id is locked at once, as a caller would, so the id is held before anything else
        ' touches it.
        Assert.Equal("O", ReplyValue(NewDB().CheckLockStsAndSetAction(0, liID, PC, PROC), "Sts"))

        Dim liExt As Integer = liID + 7
        ' The external number is asked for under 9. IsGarmentInDB below finds it under 9 and not
        ' under 8, so that argument is part of the key.
        lsRet = NewDB().GetNewGarmentIDExt(0, 9, liExt, PC, PROC)
        Assert.Equal("O", ReplyValue(lsRet, "Sts"))
        Dim lsExtID As String = ReplyValue(lsRet, "IDinDB")
        Assert.Equal("O", ReplyValue(NewDB().CheckLockStsAndSetAction(0, CInt(lsExtID), PC, PROC), "Sts"))
        lsRet = NewDB().IsGarmentInDB(9, liExt)
        Assert.Equal("Y", ReplyValue(lsRet, "IsInDB"))
        Assert.Equal(lsExtID, ReplyValue(lsRet, "IDinDB"))
        Assert.Equal("N", ReplyValue(NewDB().IsGarmentInDB(8, liExt), "IsInDB"))
    End Sub

    <Fact>
    Public Sub DBConvInsGarmentKeepsOrRenewsOldIds()
        ' Adding 1000 to a fresh id gives an old id that the tests expect no garment to hold yet,
        ' so the first insert keeps it.
        Dim liOld As Integer = NewID() + 1000
        Dim lsRet As String = NewDB().DBConvInsGarment(0, PC, PROC, liOld, 1, 0, "Old coat", 0)
        Assert.Equal("N", ReplyValue(lsRet, "GarSts"))
        Assert.Equal(CStr(liOld), ReplyValue(lsRet, "IDinDB"))

        ' While the first insert still holds its lock, a repeat of the same old id replies D.
        Assert.Equal("D", ReplyValue(NewDB().DBConvInsGarment(0, PC, PROC, liOld, 1, 0, "Old coat", 0), "Sts"))
        Assert.Equal("O", ReplyValue(NewDB().UnlockGarment(0, liOld, PC), "Sts"))
        lsRet = NewDB().DBConvInsGarment(0, PC, PROC, liOld, 1, 0, "Old coat", 0)
        ' Once unlocked, the same old id, name and catalog give E with the same id: the existing
        ' garment is reused.
        Assert.Equal("E", ReplyValue(lsRet, "GarSts"))
        Assert.Equal(CStr(liOld), ReplyValue(lsRet, "IDinDB"))
        Assert.Equal("O", ReplyValue(NewDB().CheckLockStsAndSetAction(0, liOld, PC, PROC), "Sts"))
        ' The lock taken just above is given back with SetAction N, leaving the garment free for
        ' the loop's inserts.
        Assert.Equal("O", ReplyValue(NewDB().SetAction("N", liOld, 0, PC, PROC), "Sts"))

        ' a new id: asked for (mode 1), the old id known under another name, the old id of another catalog
        For Each lsRet In {NewDB().DBConvInsGarment(0, PC, PROC, liOld, 1, 0, "Old coat", 1),
                           NewDB().DBConvInsGarment(0, PC, PROC, liOld, 1, 0, "New coat", 0),
                           NewDB().DBConvInsGarment(0, PC, PROC, liOld, 2, 0, "Old coat", 0)}
            Assert.Equal("N", ReplyValue(lsRet, "GarSts"))
            Dim liNew As Integer = CInt(ReplyValue(lsRet, "IDinDB"))
            Assert.NotEqual(liOld, liNew)
            Assert.Equal("O", ReplyValue(NewDB().CheckLockStsAndSetAction(0, liNew, PC, PROC), "Sts"))
        Next

        ' the old id taken by a garment that has no old name: a new id
        Dim liTaken As Integer = NewID()
        lsRet = NewDB().DBConvInsGarment(0, PC, PROC, liTaken, 1, 0, "Taken coat", 0)
        Assert.Equal("N", ReplyValue(lsRet, "GarSts"))
        Assert.NotEqual(CStr(liTaken), ReplyValue(lsRet, "IDinDB"))
    End Sub

    <Fact>
    Public Sub SaveNewThenSaveAndLoadFromTheDB()
        Dim liCat As Integer = NewCategory()
        Dim liID As Integer = NewID()
        Dim lsGarment As String = Nothing

        ' User 1 is refused with D and no action row is made, while user 0's lock next makes
        ' exactly one.
        Assert.Equal("D", ReplyValue(NewDB().CheckLockStsAndSetAction(1, liID, PC, PROC), "Sts"))
        Assert.Equal(0, Actions(liID))
        Assert.Equal("O", ReplyValue(NewDB().CheckLockStsAndSetAction(0, liID, PC, PROC), "Sts"))
        Assert.Equal(1, Actions(liID))

        ' Saving with False as the last argument removes the action row, as the count of 0 shows.
        Dim lsRet As String = NewDB().SaveNewGarment(0, PC, PROC, liID, liCat, Zip(GarmentXml("Blue shirt")), False)
        Assert.Equal("O", ReplyValue(lsRet, "Sts"))
        Assert.Equal(0, Actions(liID))
        lsRet = Load(0, liID, 0, PC, True, lsGarment)
        Assert.Equal("D", ReplyValue(lsRet, "Src"))
        Assert.Equal("W", ReplyValue(lsRet, "Sts"))
        Assert.Equal(Canon(GarmentXml("Blue shirt")), Canon(lsGarment))
        ' Loading from the database leaves an action to clear, so SetAction N follows before the
        ' next lock.
        Assert.Equal("O", ReplyValue(NewDB().SetAction("N", liID, 0, PC, PROC), "Sts"))

        Assert.Equal("O", ReplyValue(NewDB().CheckLockStsAndSetAction(0, liID, PC, PROC), "Sts"))
        ' A truncated XML document fails with F, yet the action row is still removed.
        Assert.Equal("F", ReplyValue(NewDB().SaveGarment(0, PC, PROC, liID, Zip("<BW_XML><Obj"), True), "Sts"))
        Assert.Equal(0, Actions(liID))

        Assert.Equal("O", ReplyValue(NewDB().CheckLockStsAndSetAction(0, liID, PC, PROC), "Sts"))
        Assert.Equal("O", ReplyValue(NewDB().SaveGarment(0, PC, PROC, liID, Zip(GarmentXml("Red shirt", "red")), True), "Sts"))
        Assert.Equal(0, Actions(liID))
        ' Another user on another PC reads the saved red version and gets R.
        lsRet = Load(1, liID, 0, "PC2", True, lsGarment)
        Assert.Equal("R", ReplyValue(lsRet, "Sts"))
        Assert.Equal(Canon(GarmentXml("Red shirt", "red")), Canon(lsGarment))
    End Sub

    <Fact>
    Public Sub GarmentsListShowsNameAttributesAndLock()
        Dim liCat As Integer
        ' The lock is kept so the list can show who holds it.
        Dim liID As Integer = SavedGarment("Green coat", liCat, True)
        Dim lsList As String = Unzip(NewDB().GetGarmentsList(0, 1, liCat))
        Assert.Equal("1", ReplyValue(lsList, "Count"))
        Assert.Equal(CStr(liID), ReplyValue(lsList, "ID", "Green coat"))
        Assert.Equal("42", ReplyValue(lsList, "Size", "Green coat"))
        Assert.Equal("FRONT.JPG", ReplyValue(lsList, "Pic", "Green coat"))
        ' User 0 is listed as Admin, the name GetUsersList gives to user id 0.
        Assert.Equal("Admin", ReplyValue(lsList, "LockedBy", "Green coat"))

        Assert.Equal("O", ReplyValue(NewDB().UnlockGarment(0, liID, PC), "Sts"))
        ' After unlocking, the LockedBy attribute is gone, so ReplyValue returns Nothing.
        Assert.Null(ReplyValue(Unzip(NewDB().GetGarmentsList(0, 1, liCat)), "LockedBy", "Green coat"))
    End Sub

    <Fact>
    Public Sub LoadFromStationLockedOrBeingWritten()
        Dim liCat As Integer
        Dim liID As Integer = SavedGarment("Grey suit", liCat)
        Dim lsGarment As String = Nothing

        ' With abFromDB False, the first request from PC3 sends the garment from the database (D).
        Assert.Equal("D", ReplyValue(Load(1, liID, 0, "PC3", False, lsGarment), "Src"))
        Assert.Equal(Canon(GarmentXml("Grey suit")), Canon(lsGarment))
        ' The same request again gives L, R and no garment, which points the station to the copy
        ' it was already sent.
        Dim lsRet As String = Load(1, liID, 0, "PC3", False, lsGarment)
        Assert.Equal("L", ReplyValue(lsRet, "Src"))
        Assert.Equal("R", ReplyValue(lsRet, "Sts"))
        Assert.Equal("", lsGarment)

        ' Asking with action 1 instead gives W.
        Assert.Equal("W", ReplyValue(Load(1, liID, 1, "PC3", False, lsGarment), "Sts"))
        Assert.Equal("O", ReplyValue(NewDB().CheckLockStsAndSetAction(1, liID, "PC3", PROC), "Sts"))
        ' While user 1 holds the lock on PC3, user 0 gets D.
        Assert.Equal("D", ReplyValue(Load(0, liID, 0, "PC3", True, lsGarment), "Sts"))
        Assert.Equal("O", ReplyValue(NewDB().SetAction("N", liID, 1, "PC3", PROC), "Sts"))

        ' Clearing user 1's action does not free the garment: user 0 still gets D, with a message
        ' starting "Can't view garment".
        lsRet = Load(0, liID, 0, "PC3", True, lsGarment)
        Assert.Equal("D", ReplyValue(lsRet, "Sts"))
        Assert.StartsWith("Can't view garment", ReplyValue(lsRet, "Msg"))
        Assert.Equal("W", ReplyValue(Load(1, liID, 0, "PC3", False, lsGarment), "Sts"))
    End Sub

    ' The data layer with its connection in view
    Private Class DLInView
        Inherits VSDDataLayer.DLGarment
        Public ReadOnly Property ConnState() As ConnectionState
            Get
                ' m_oCn is DLGarment's own connection; reading it after a call shows whether the
                ' call closed it.
                Return m_oCn.State
            End Get
        End Property
    End Class

    ' GetGarment closes its connection, whether it sends the garment or tells the station to use its own copy
    <Fact>
    Public Sub GetGarmentClosesItsConnection()
        Dim liCat As Integer
        Dim liID As Integer = SavedGarment("Brown belt", liCat)
        ' A new DLInView for each pass. The first pass sends the garment (D); the second finds PC4
        ' already has it (L).
        For Each lsSrc As String In {"D", "L"}
            Dim loDL As New DLInView
            Dim lsRet As String = Unzip(loDL.GetGarment(1, liID, 0, "PC4", PROC, False))
            Assert.Contains("<Atr N=""Src"" V=""" & lsSrc & """", lsRet)
            Assert.Equal(ConnectionState.Closed, loDL.ConnState)
        Next
    End Sub

    ' A database that refuses the login: the jobs that open a transaction reply with the error
    <Fact>
    Public Sub GarmentJobsReplyWhenTheLoginFails()
        ' The real user name is read first and put back in Finally, so the tests that follow can
        ' log in again.
        Dim loGen As New Gen
        loGen.OpenIniFile(IniFile)
        Dim lsUser As String = loGen.GetIniStrValue("DataBase", "User")
        SetIni("DataBase", "User", "nobody")
        Try
            ' Each job answers with a reply whose Msg starts "Login failed" instead of throwing.
            Assert.StartsWith("Login failed", ReplyValue(Unzip(NewDL().GetGarment(0, 1, 0, PC, PROC, True)), "Msg"))
            Assert.StartsWith("Login failed", ReplyValue(NewDL().SetAction("N", 1, 0, PC, PROC), "Msg"))
            Assert.StartsWith("Login failed", ReplyValue(NewDL().GetNewGarmentID(0, PC, PROC), "Msg"))
            Assert.StartsWith("Login failed", ReplyValue(NewDL().GetNewGarmentIDExt(0, 9, 1, PC, PROC), "Msg"))
            Assert.StartsWith("Login failed", ReplyValue(NewDL().DelGarment(0, 1, PC, PROC), "Msg"))
            Assert.StartsWith("Login failed", ReplyValue(NewDL().DBConvInsGarment(0, PC, PROC, 1, 1, 0, "Old coat", 0), "Msg"))
        Finally
            SetIni("DataBase", "User", lsUser)
        End Try
    End Sub

    <Fact>
    Public Sub UnlockAndDelete()
        Dim liCat As Integer
        Dim liID As Integer = SavedGarment("Old hat", liCat, True)
        ' The Images folder is made so that the delete can be seen removing the garment's folder.
        NewDB().StartGarmentFilesUpload(liID)

        ' User 1 cannot unlock a garment locked by user 0 on PC1.
        AssertSts("F", NewDB().UnlockGarment(1, liID, PC))
        AssertSts("D", NewDB().DelGarment(1, liID, "PC2", PROC))
        ' A category that still holds a garment is refused with D.
        AssertSts("D", NewDB().DelCategory(0, 1, liCat))
        ' The True fourth argument lets user 1 on PC2 unlock a lock held by someone else.
        AssertSts("O", NewDB().UnlockGarment(1, liID, "PC2", True))
        AssertSts("O", NewDB().DelGarment(0, liID, PC, PROC))

        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM GARMENTS WHERE GARMENT_ID = @p0", liID)))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM ATTRIBUTES WHERE GARMENT_ID = @p0", liID)))
        ' The deleted garment leaves exactly one row in HIS_DELETED_GARMENTS.
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM HIS_DELETED_GARMENTS WHERE GARMENT_ID = @p0", liID)))
        Assert.False(Directory.Exists(Path.Combine(RootDir, "Garments", CStr(liID))))
        ' The expected message has two spaces where a name would be; the text is compared as is.
        Assert.Equal("Garment  was not found.", ReplyValue(NewDB().DelGarment(0, liID, PC, PROC), "Msg"))
        ' With the garment gone, the same category now deletes.
        AssertSts("O", NewDB().DelCategory(0, 1, liCat))
    End Sub

    Private Sub AssertSts(ByVal asSts As String, ByVal asRet As String)
        Assert.Equal(asSts, ReplyValue(asRet, "Sts"))
    End Sub

    <Fact>
    Public Sub SetActionRulesAndCleanAction()
        Dim liCat As Integer
        Dim liID As Integer = SavedGarment("Blue jeans", liCat)

        Assert.Equal("Garment not exists", ReplyValue(NewDB().SetAction("R", -5, 0, PC, PROC), "Msg"))
        ' Two readers, user 0 on PC1 and user 1 on PC2, both set R on the same garment.
        AssertSts("O", NewDB().SetAction("R", liID, 0, PC, PROC))
        AssertSts("O", NewDB().SetAction("R", liID, 1, "PC2", PROC))
        AssertSts("D", NewDB().SetAction("W", liID, 1, "PC2", 7))
        Assert.StartsWith("Action can't be cancelled", ReplyValue(NewDB().SetAction("N", liID, 1, "PC2", 7), "Msg"))
        ' Clearing user 1's R with the right process works, and ACTION_STS stays R because user
        ' 0's R is still there.
        AssertSts("O", NewDB().SetAction("N", liID, 1, "PC2", PROC))
        Assert.Equal("R", Scalar("SELECT ACTION_STS FROM GARMENTS_STS WHERE GARMENT_ID = @p0", liID))

        ' Every action row of the garment is dated to 2000. Scalar is used only to run the UPDATE.
        Scalar("UPDATE GARMENTS_ACTIONS SET ACTION_START_TIME = @p1 WHERE GARMENT_ID = @p0", liID, "01/01/2000")
        AssertSts("O", NewDB().SetAction("R", liID, 1, "PC2", PROC))
        ' CleanAction removes the aged row and keeps the fresh R just set, leaving one row and
        ' status R.
        AssertSts("O", NewDB().CleanAction())
        Assert.Equal(1, Actions(liID))
        Assert.Equal("R", Scalar("SELECT ACTION_STS FROM GARMENTS_STS WHERE GARMENT_ID = @p0", liID))

        Scalar("UPDATE GARMENTS_ACTIONS SET ACTION_START_TIME = @p1 WHERE GARMENT_ID = @p0", liID, "01/01/2000")
        ' Once the remaining row is aged too, CleanAction removes it and the status falls back to
        ' N.
        AssertSts("O", NewDB().CleanAction())
        Assert.Equal(0, Actions(liID))
        Assert.Equal("N", Scalar("SELECT ACTION_STS FROM GARMENTS_STS WHERE GARMENT_ID = @p0", liID))
    End Sub

    <Fact>
    Public Sub BinFileNamesAndFileNamesOutOfTheFolder()
        Dim liCat As Integer
        Dim liID As Integer = SavedGarment("White socks", liCat)
        NewDB().StartGarmentFilesUpload(liID)
        Dim lsFiles As String = Unzip(NewDB().GetBinFileNames(liID))
        ' Before any write, the picture named in the garment is listed with MTIME 0 and FE 0.
        Assert.Contains("<FILE N=""FRONT.JPG"" MTIME=""0"" FE=""0"" />", lsFiles)

        Dim lsRet As String = NewDB().WriteImgFile(liID, "FRONT.JPG", Zip("picture"))
        lsFiles = Unzip(NewDB().GetBinFileNames(liID))
        ' After the write, the list carries the MTIME from WriteImgFile's reply and FE 1.
        Assert.Contains("<FILE N=""FRONT.JPG"" MTIME=""" & ReplyValue(lsRet, "MTIME") & """ FE=""1"" />", lsFiles)

        lsRet = NewDB().WriteImgFile(liID, "..\..\escape.jpg", Zip("x"))
        Assert.Equal("F", ReplyValue(lsRet, "Sts"))
        Assert.StartsWith("Invalid file name", ReplyValue(lsRet, "Msg"))
        File.WriteAllText(Path.Combine(RootDir, "Garments", "outside.jpg"), "x")
        ' A file that really exists outside the garment's folder still reads as Nothing.
        Assert.Null(NewDB().ReadImgFile(liID, "..\..\outside.jpg"))
    End Sub

End Class
