Imports System.IO
Imports System.Text
Imports VSDCommon
Imports Xunit

' The garment file jobs, which need no database on their good path
Public Class FileJobsTests

    ''' <summary>
    ''' Tests the data layer's garment file jobs on the temporary root folder. A file is zipped,
    ''' StartGarmentFilesUpload makes the garment's Images folder, and then the file is written,
    ''' stamped and read back. Deletion is checked against a list of names. ImagesDir rebuilds
    ''' RootDir\Garments\&lt;id&gt;\Images, the folder the tests expect those jobs to use, so each
    ''' test calls StartGarmentFilesUpload before putting files there.
    ''' </summary>
    Private Function ImagesDir(ByVal aiGarmentID As Integer) As String
        Return Path.Combine(RootDir, "Garments", CStr(aiGarmentID), "Images")
    End Function

    <Fact>
    Public Sub UploadWriteAndReadAFile()
        Dim loDL = NewDL()
        ' A new GUID in the content makes each run's bytes differ, so a read-back cannot match a
        ' leftover file.
        Dim abData As Byte() = Encoding.ASCII.GetBytes("picture bytes " & Guid.NewGuid().ToString())
        Dim abZipped As Byte() = Nothing
        Dim lsFile As String = Path.Combine(RootDir, "upload.bin")
        File.WriteAllBytes(lsFile, abData)
        Assert.Equal("OK", VSDShared.ReadAndZip(lsFile, abZipped))

        Assert.Equal("O", ReplyValue(loDL.StartGarmentFilesUpload(101), "Sts"))
        Assert.True(Directory.Exists(ImagesDir(101)))

        Dim lsRet As String = loDL.WriteImgFile(101, "front.jpg", abZipped)
        Assert.Equal("O", ReplyValue(lsRet, "Sts"))
        ' MTIME in the reply must equal the written file's last-write time in ticks, as a decimal
        ' string.
        Assert.Equal(File.GetLastWriteTime(Path.Combine(ImagesDir(101), "front.jpg")).Ticks.ToString(), ReplyValue(lsRet, "MTIME"))

        Dim abRead As Byte() = loDL.ReadImgFile(101, "front.jpg")
        Assert.Equal(abData, Encoding.ASCII.GetBytes(Unzip(abRead)))
    End Sub

    <Fact>
    Public Sub DeleteCountsTheFilesDoneAndFailed()
        Dim loDL = NewDL()
        loDL.StartGarmentFilesUpload(102)
        File.WriteAllText(Path.Combine(ImagesDir(102), "a.jpg"), "a")
        File.WriteAllText(Path.Combine(RootDir, "Garments", "keep.txt"), "k")

        ' Of the three names, a.jpg exists, b.jpg does not, and the third climbs two folders to
        ' Garments\keep.txt. The missing b.jpg still counts as done and only the climbing name
        ' fails, giving 2 and 1.
        Dim lsRet As String = loDL.DeleteImgFiles(102, "<BW_XML><Obj N=""a.jpg""/><Obj N=""b.jpg""/><Obj N=""..\..\keep.txt""/></BW_XML>")

        Assert.Equal("F", ReplyValue(lsRet, "Sts"))
        Assert.Equal("2", ReplyValue(lsRet, "FileOKCount"))
        Assert.Equal("1", ReplyValue(lsRet, "FileErrCount"))
        Assert.Contains("Invalid file name", ReplyValue(lsRet, "Msg"))
        Assert.False(File.Exists(Path.Combine(ImagesDir(102), "a.jpg")))
        Assert.True(File.Exists(Path.Combine(RootDir, "Garments", "keep.txt")))

        ' A list that does not parse as XML also gives F.
        Assert.Equal("F", ReplyValue(loDL.DeleteImgFiles(102, "<BW_XML>"), "Sts"))
    End Sub

    <Fact>
    Public Sub DBNameIsServerDotDatabase()
        Assert.Equal("127.0.0.1,14330.VSDD", NewDL().GetDBName())
    End Sub

End Class
