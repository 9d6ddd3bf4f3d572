Imports System.IO
Imports System.Xml
Imports Xunit

' Garments against the SQL Server stand-in, in the order a caller follows
Public Class GarmentTests

    Private Const PC As String = "PC1"
    Private Const PROC As Integer = 100

    ' A garment: name (476), two colours with IX (274), size (281), a nested closet object with its
    ' picture file (288, a file pointer) and a packed pattern object
    Private Function GarmentXml(ByVal asName As String, Optional ByVal asColor As String = "blue") As String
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
        For Each loEl As XmlElement In loDoc.SelectNodes("//*")
            Dim lsLine As String = ""
            Dim loUp As XmlNode = loEl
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
        loLines.Sort()
        Return String.Join(vbLf, loLines)
    End Function

    ' GetGarment's reply: the RetVal document, then the garment's
    Private Function Load(ByVal aiUser As Integer, ByVal aiID As Integer, ByVal aiAction As Integer, ByVal asPC As String, ByVal abFromDB As Boolean, ByRef asGarment As String) As String
        Dim lsReply As String = Unzip(NewDB().GetGarment(aiUser, aiID, aiAction, asPC, PROC, abFromDB))
        Dim liEnd As Integer = lsReply.IndexOf("</BW_XML>") + "</BW_XML>".Length
        asGarment = lsReply.Substring(liEnd)
        Return lsReply.Substring(0, liEnd)
    End Function

    Private Function NewID() As Integer
        Return CInt(Val(NewDB().GetNewGarmentID(0, PC, PROC), "IDinDB"))
    End Function

    Private Function NewCategory() As Integer
        Return CInt(Val(NewDB().AddCategory(0, 1, -1, "cat" & Guid.NewGuid().ToString("N").Substring(0, 8), ""), "CatID"))
    End Function

    ' A garment saved under a new category of its own, still locked by user 0 on PC1 when abKeepLock
    Private Function SavedGarment(ByVal asName As String, ByRef aiCategory As Integer, Optional ByVal abKeepLock As Boolean = False) As Integer
        aiCategory = NewCategory()
        Dim liID As Integer = NewID()
        Assert.Equal("O", Val(NewDB().CheckLockStsAndSetAction(0, liID, PC, PROC), "Sts"))
        Assert.Equal("O", Val(NewDB().SaveNewGarment(0, PC, PROC, liID, aiCategory, Zip(GarmentXml(asName)), Not abKeepLock), "Sts"))
        Return liID
    End Function

    Private Function Actions(ByVal aiID As Integer) As Integer
        Return CInt(Scalar("SELECT COUNT(*) FROM GARMENTS_ACTIONS WHERE GARMENT_ID = @p0", aiID))
    End Function

    <Fact>
    Public Sub NewIdsAndExternalIds()
        Dim lsRet As String = NewDB().GetNewGarmentID(0, PC, PROC)
        Assert.Equal("O", Val(lsRet, "Sts"))
        Dim liID As Integer = CInt(Val(lsRet, "IDinDB"))
        Assert.Equal("O", Val(NewDB().CheckLockStsAndSetAction(0, liID, PC, PROC), "Sts"))

        Dim liExt As Integer = liID + 7
        lsRet = NewDB().GetNewGarmentIDExt(0, 9, liExt, PC, PROC)
        Assert.Equal("O", Val(lsRet, "Sts"))
        Dim lsExtID As String = Val(lsRet, "IDinDB")
        Assert.Equal("O", Val(NewDB().CheckLockStsAndSetAction(0, CInt(lsExtID), PC, PROC), "Sts"))
        lsRet = NewDB().IsGarmentInDB(9, liExt)
        Assert.Equal("Y", Val(lsRet, "IsInDB"))
        Assert.Equal(lsExtID, Val(lsRet, "IDinDB"))
        Assert.Equal("N", Val(NewDB().IsGarmentInDB(9, liExt + 1), "IsInDB"))
        Assert.Equal("N", Val(NewDB().IsGarmentInDB(8, liExt), "IsInDB"))
    End Sub

    <Fact>
    Public Sub DBConvInsGarmentKeepsOrRenewsOldIds()
        Dim liOld As Integer = NewID() + 1000
        Dim lsRet As String = NewDB().DBConvInsGarment(0, PC, PROC, liOld, 1, 0, "Old coat", 0)
        Assert.Equal("N", Val(lsRet, "GarSts"))
        Assert.Equal(CStr(liOld), Val(lsRet, "IDinDB"))
        Assert.True(NewID() > liOld)

        Assert.Equal("D", Val(NewDB().DBConvInsGarment(0, PC, PROC, liOld, 1, 0, "Old coat", 0), "Sts"))
        Assert.Equal("O", Val(NewDB().UnlockGarment(0, liOld, PC), "Sts"))
        lsRet = NewDB().DBConvInsGarment(0, PC, PROC, liOld, 1, 0, "Old coat", 0)
        Assert.Equal("E", Val(lsRet, "GarSts"))
        Assert.Equal(CStr(liOld), Val(lsRet, "IDinDB"))
        Assert.Equal("O", Val(NewDB().CheckLockStsAndSetAction(0, liOld, PC, PROC), "Sts"))
        Assert.Equal("O", Val(NewDB().SetAction("N", liOld, 0, PC, PROC), "Sts"))

        lsRet = NewDB().DBConvInsGarment(0, PC, PROC, liOld, 1, 0, "Old coat", 1)
        Assert.Equal("N", Val(lsRet, "GarSts"))
        Assert.NotEqual(CStr(liOld), Val(lsRet, "IDinDB"))
        Assert.NotEqual(CStr(liOld), Val(NewDB().DBConvInsGarment(0, PC, PROC, liOld, 1, 0, "New coat", 0), "IDinDB"))
        Assert.NotEqual(CStr(liOld), Val(NewDB().DBConvInsGarment(0, PC, PROC, liOld, 2, 0, "Old coat", 0), "IDinDB"))
    End Sub

    <Fact>
    Public Sub SaveNewThenSaveAndLoadFromTheDB()
        Dim liCat As Integer = NewCategory()
        Dim liID As Integer = NewID()
        Dim lsGarment As String = Nothing

        Assert.Equal("D", Val(NewDB().CheckLockStsAndSetAction(1, liID, PC, PROC), "Sts"))
        Assert.Equal("D", Val(NewDB().CheckLockStsAndSetAction(0, liID, "PC2", PROC), "Sts"))
        Assert.Equal(0, Actions(liID))
        Assert.Equal("O", Val(NewDB().CheckLockStsAndSetAction(0, liID, PC, PROC), "Sts"))
        Assert.Equal(1, Actions(liID))

        Dim lsRet As String = NewDB().SaveNewGarment(0, PC, PROC, liID, liCat, Zip(GarmentXml("Blue shirt")), False)
        Assert.Equal("O", Val(lsRet, "Sts"))
        Assert.Equal(0, Actions(liID))
        lsRet = Load(0, liID, 0, PC, True, lsGarment)
        Assert.Equal("D", Val(lsRet, "Src"))
        Assert.Equal("W", Val(lsRet, "Sts"))
        Assert.Equal(Canon(GarmentXml("Blue shirt")), Canon(lsGarment))
        Assert.Equal("O", Val(NewDB().SetAction("N", liID, 0, PC, PROC), "Sts"))

        Assert.Equal("O", Val(NewDB().CheckLockStsAndSetAction(0, liID, PC, PROC), "Sts"))
        Assert.Equal("F", Val(NewDB().SaveGarment(0, PC, PROC, liID, Zip("<BW_XML><Obj"), True), "Sts"))
        Assert.Equal("O", Val(NewDB().SetAction("N", liID, 0, PC, PROC), "Sts"))

        Assert.Equal("O", Val(NewDB().CheckLockStsAndSetAction(0, liID, PC, PROC), "Sts"))
        Assert.Equal("O", Val(NewDB().SaveGarment(0, PC, PROC, liID, Zip(GarmentXml("Red shirt", "red")), True), "Sts"))
        Assert.Equal(0, Actions(liID))
        lsRet = Load(1, liID, 0, "PC2", True, lsGarment)
        Assert.Equal("R", Val(lsRet, "Sts"))
        Assert.Equal(Canon(GarmentXml("Red shirt", "red")), Canon(lsGarment))
    End Sub

    <Fact>
    Public Sub GarmentsListShowsNameAttributesAndLock()
        Dim liCat As Integer
        Dim liID As Integer = SavedGarment("Green coat", liCat, True)
        Dim lsList As String = Unzip(NewDB().GetGarmentsList(0, 1, liCat))
        Assert.Equal("1", Val(lsList, "Count"))
        Assert.Equal(CStr(liID), Val(lsList, "ID", "Green coat"))
        Assert.Equal("42", Val(lsList, "Size", "Green coat"))
        Assert.Equal("FRONT.JPG", Val(lsList, "Pic", "Green coat"))
        Assert.Equal("Admin", Val(lsList, "LockedBy", "Green coat"))

        Assert.Equal("O", Val(NewDB().UnlockGarment(0, liID, PC), "Sts"))
        Assert.Null(Val(Unzip(NewDB().GetGarmentsList(0, 1, liCat)), "LockedBy", "Green coat"))
    End Sub

    <Fact>
    Public Sub LoadFromStationLockedOrBeingWritten()
        Dim liCat As Integer
        Dim liID As Integer = SavedGarment("Grey suit", liCat)
        Dim lsGarment As String = Nothing

        Assert.Equal("D", Val(Load(1, liID, 0, "PC3", False, lsGarment), "Src"))
        Assert.Equal(Canon(GarmentXml("Grey suit")), Canon(lsGarment))
        Dim lsRet As String = Load(1, liID, 0, "PC3", False, lsGarment)
        Assert.Equal("L", Val(lsRet, "Src"))
        Assert.Equal("R", Val(lsRet, "Sts"))
        Assert.Equal("", lsGarment)

        Assert.Equal("W", Val(Load(1, liID, 1, "PC3", False, lsGarment), "Sts"))
        Assert.Equal("O", Val(NewDB().CheckLockStsAndSetAction(1, liID, "PC3", PROC), "Sts"))
        Assert.Equal("D", Val(Load(0, liID, 0, "PC3", True, lsGarment), "Sts"))
        Assert.Equal("O", Val(NewDB().SetAction("N", liID, 1, "PC3", PROC), "Sts"))

        lsRet = Load(0, liID, 0, "PC3", True, lsGarment)
        Assert.Equal("D", Val(lsRet, "Sts"))
        Assert.StartsWith("Can't view garment", Val(lsRet, "Msg"))
        Assert.Equal("W", Val(Load(1, liID, 0, "PC3", False, lsGarment), "Sts"))
    End Sub

    <Fact>
    Public Sub UnlockAndDelete()
        Dim liCat As Integer
        Dim liID As Integer = SavedGarment("Old hat", liCat, True)
        NewDB().StartGarmentFilesUpload(liID)

        lsRetIs("F", NewDB().UnlockGarment(1, liID, PC))
        lsRetIs("D", NewDB().DelGarment(1, liID, "PC2", PROC))
        lsRetIs("D", NewDB().DelCategory(0, 1, liCat))
        lsRetIs("O", NewDB().UnlockGarment(1, liID, "PC2", True))
        lsRetIs("O", NewDB().DelGarment(0, liID, PC, PROC))

        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM GARMENTS WHERE GARMENT_ID = @p0", liID)))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM ATTRIBUTES WHERE GARMENT_ID = @p0", liID)))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM HIS_DELETED_GARMENTS WHERE GARMENT_ID = @p0", liID)))
        Assert.False(Directory.Exists(Path.Combine(RootDir, "Garments", CStr(liID))))
        Assert.Equal("Garment  was not found.", Val(NewDB().DelGarment(0, liID, PC, PROC), "Msg"))
        lsRetIs("O", NewDB().DelCategory(0, 1, liCat))
    End Sub

    Private Sub lsRetIs(ByVal asSts As String, ByVal asRet As String)
        Assert.Equal(asSts, Val(asRet, "Sts"))
    End Sub

    <Fact>
    Public Sub SetActionRulesAndCleanAction()
        Dim liCat As Integer
        Dim liID As Integer = SavedGarment("Blue jeans", liCat)

        Assert.Equal("Garment not exists", Val(NewDB().SetAction("R", -5, 0, PC, PROC), "Msg"))
        lsRetIs("O", NewDB().SetAction("R", liID, 0, PC, PROC))
        lsRetIs("O", NewDB().SetAction("R", liID, 1, "PC2", PROC))
        lsRetIs("D", NewDB().SetAction("W", liID, 1, "PC2", 7))
        Assert.StartsWith("Action can't be cancelled", Val(NewDB().SetAction("N", liID, 1, "PC2", 7), "Msg"))
        lsRetIs("O", NewDB().SetAction("N", liID, 1, "PC2", PROC))
        Assert.Equal("R", Scalar("SELECT ACTION_STS FROM GARMENTS_STS WHERE GARMENT_ID = @p0", liID))

        Scalar("UPDATE GARMENTS_ACTIONS SET ACTION_START_TIME = '01/01/2000' WHERE GARMENT_ID = @p0", liID)
        lsRetIs("O", NewDB().SetAction("R", liID, 1, "PC2", PROC))
        lsRetIs("O", NewDB().CleanAction())
        Assert.Equal(1, Actions(liID))
        Assert.Equal("R", Scalar("SELECT ACTION_STS FROM GARMENTS_STS WHERE GARMENT_ID = @p0", liID))

        Scalar("UPDATE GARMENTS_ACTIONS SET ACTION_START_TIME = '01/01/2000' WHERE GARMENT_ID = @p0", liID)
        lsRetIs("O", NewDB().CleanAction())
        Assert.Equal(0, Actions(liID))
        Assert.Equal("N", Scalar("SELECT ACTION_STS FROM GARMENTS_STS WHERE GARMENT_ID = @p0", liID))
    End Sub

    <Fact>
    Public Sub BinFileNamesAndFileNamesOutOfTheFolder()
        Dim liCat As Integer
        Dim liID As Integer = SavedGarment("White socks", liCat)
        NewDB().StartGarmentFilesUpload(liID)
        Dim lsFiles As String = Unzip(NewDB().GetBinFileNames(liID))
        Assert.Contains("<FILE N=""FRONT.JPG"" MTIME=""0"" FE=""0"" />", lsFiles)

        Dim lsRet As String = NewDB().WriteImgFile(liID, "FRONT.JPG", Zip("picture"))
        lsFiles = Unzip(NewDB().GetBinFileNames(liID))
        Assert.Contains("<FILE N=""FRONT.JPG"" MTIME=""" & Val(lsRet, "MTIME") & """ FE=""1"" />", lsFiles)

        lsRet = NewDB().WriteImgFile(liID, "..\..\escape.jpg", Zip("x"))
        Assert.Equal("F", Val(lsRet, "Sts"))
        Assert.StartsWith("Invalid file name", Val(lsRet, "Msg"))
        File.WriteAllText(Path.Combine(RootDir, "Garments", "outside.jpg"), "x")
        Assert.Null(NewDB().ReadImgFile(liID, "..\..\outside.jpg"))
    End Sub

End Class
