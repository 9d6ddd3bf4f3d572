Imports System.Data.SqlClient
Imports System.IO
Imports System.Xml
Imports VSDCommon
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The settings file beside the data layer's DLL, pointed at a new temporary folder for
' garment files and logs; and reading the replies as a caller does.
Public Module TestEnv

    Private m_sRootDir As String

    Public ReadOnly Property RootDir() As String
        Get
            SetUpOnce()
            Return m_sRootDir
        End Get
    End Property

    ' Points the settings file at a new folder under the temporary directory for garment files
    ' and logs, before the first DLGarment is made; the folder is removed when the run ends
    Private Sub SetUpOnce()
        If m_sRootDir IsNot Nothing Then Return
        m_sRootDir = Path.Combine(Path.GetTempPath(), "vsdd-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(m_sRootDir)
        SetIni("Files", "RootDir", m_sRootDir)
        SetIni("Files", "LogDir", m_sRootDir)
        AddHandler AppDomain.CurrentDomain.DomainUnload, AddressOf RemoveRootDir
        AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf RemoveRootDir
    End Sub

    Private Sub RemoveRootDir(ByVal sender As Object, ByVal e As EventArgs)
        If Directory.Exists(m_sRootDir) Then Directory.Delete(m_sRootDir, True)
    End Sub

    Public ReadOnly Property IniFile() As String
        Get
            Return Path.Combine(Path.GetDirectoryName(GetType(VSDDataLayer.DLGarment).Assembly.Location), "VSDDLIni.bwx")
        End Get
    End Property

    Public Sub SetIni(ByVal asSection As String, ByVal asKey As String, ByVal asValue As String)
        Dim loGen As New Gen
        Assert.Equal("", loGen.OpenIniFile(IniFile))
        Assert.Equal("", loGen.SetIniStrValue(asSection, asKey, asValue))
        Assert.Equal("", loGen.SaveIniFile())
        loGen.CloseIniFile()
    End Sub

    Public Function NewDL() As VSDDataLayer.DLGarment
        SetUpOnce()
        Return New VSDDataLayer.DLGarment()
    End Function

    Private m_bDBReady As Boolean

    ' The data layer on the stand-in's database, set up once by InitDBAndSrv (catalog 1)
    Public Function NewDB() As VSDDataLayer.DLGarment
        If Not m_bDBReady Then
            Assert.Equal("O", ReplyValue(NewDL().InitDBAndSrv(1, "Catalogue"), "Sts"))
            m_bDBReady = True
        End If
        Return NewDL()
    End Function

    ' The value V of the Atr named asName in the section or object asSection
    Public Function ReplyValue(ByVal asXml As String, ByVal asName As String, Optional ByVal asSection As String = "RetVal") As String
        Dim loDoc As New XmlDocument
        loDoc.LoadXml(asXml)
        Dim loAtr As XmlElement = CType(loDoc.SelectSingleNode("//Obj[@N='" & asSection & "']/Atr[@N='" & asName & "']"), XmlElement)
        Return If(loAtr Is Nothing, Nothing, loAtr.GetAttribute("V"))
    End Function

    ' The stand-in's database, as the settings file names it
    Public Function ConnStr() As String
        Dim loGen As New Gen
        loGen.OpenIniFile(IniFile)
        Return "Data Source=" & loGen.GetIniStrValue("DataBase", "Server") & ";Initial Catalog=" & loGen.GetIniStrValue("DataBase", "DB") &
            ";User=" & loGen.GetIniStrValue("DataBase", "User") & ";Password=" & loGen.GetIniStrValue_Enc("DataBase", "Pass")
    End Function

    ' The first value of a statement run on the database; its values are @p0, @p1, ...
    Public Function Scalar(ByVal asSql As String, ParamArray aoValues() As Object) As Object
        Using loCn As New SqlConnection(ConnStr())
            loCn.Open()
            Dim loCmd As New SqlCommand(asSql, loCn)
            For i As Integer = 0 To aoValues.Length - 1
                loCmd.Parameters.AddWithValue("@p" & i, aoValues(i))
            Next
            Return loCmd.ExecuteScalar()
        End Using
    End Function

    Public Function Zip(ByVal asText As String) As Byte()
        Return VSDShared.Zip(asText, New Gen)
    End Function

    Public Function Unzip(ByVal abData As Byte()) As String
        Dim lsText As String = Nothing
        Assert.Equal("OK", VSDShared.Unzip(abData, lsText, VSDShared.EncodingVals.ANSI))
        Return lsText
    End Function

End Module
