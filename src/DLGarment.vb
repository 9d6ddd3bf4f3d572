Imports VSDCommon
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Xml.Xsl
Imports System.Text
Imports System.IO

''' <summary>
''' Data layer for a garment catalog held in SQL Server plus a folder tree of image files. Each
''' public method first calls Init, which rereads the ini settings, then builds its SQL through one
''' of the Init* helpers, runs it and returns a status reply, sometimes zipped into bytes. Access to
''' a garment is coordinated through GARMENTS_STS, which holds a per-garment lock (GB_LOCK_*) and a
''' short-term action status (ACTION_STS), and GARMENTS_ACTIONS, which holds one row per user,
''' machine and process that registered an action. GARMENTS_USE records, per machine, the lock
''' status and read time last seen, which GetGarment compares with the server's update time.
''' </summary>
Public Class DLGarment
    Inherits MarshalByRefObject

    ''' <summary>
    ''' The three VER_* constants are reported by GetVersion and InitDBAndSrv and joined by
    ''' StrVersion, so 1, 0 and 3 read as "1.0.3".
    ''' </summary>
    Public Const VER_MAJOR As Integer = 1
    Public Const VER_MINOR As Integer = 0
    Public Const VER_RELEASE As Integer = 3


    ''' <summary>
    ''' Scratch DataSet for the list and load methods. Each of them, and several Init* helpers,
    ''' disposes the previous instance and creates a fresh one, so no table or relation left by an
    ''' earlier call is reused.
    ''' </summary>
    Protected m_oDS As DataSet

#Region "Class members "

    ''' <summary>
    ''' Connection shared by the commands of the current call. Most Init* helpers assign a new
    ''' SqlConnection here, and each command keeps the instance that existed when it was created. A
    ''' command is not moved to a connection made later, and anything run in a transaction must use
    ''' the connection that began it. InitCmdsForNewID and InitCmdsForNewIDExt keep an existing
    ''' instance for that reason.
    ''' </summary>
    Protected m_oCn As SqlConnection
    ''' <summary>
    ''' Adapters for the image file list and for the three garment tables, set up by
    ''' InitCmdsGetBinFiles and InitCmdsGetGar.
    ''' </summary>
    Protected m_oDAFiles As SqlDataAdapter
    Protected m_oDAObjects As SqlDataAdapter
    Protected m_oDAAttrs As SqlDataAdapter
    Protected m_oDAPacked As SqlDataAdapter

    ''' <summary>
    ''' m_CmdGetHeader reads this machine's GARMENTS_USE row and m_CheckTimeCmd compares the
    ''' server's last update time with it. GetGarment gives each of them a connection of its own
    ''' just before running it.
    ''' </summary>
    Protected m_CmdGetHeader As SqlCommand
    Protected m_CheckTimeCmd As SqlCommand
    ''' <summary>
    ''' m_LockCmd holds different SQL depending on which helper built it last. InitCmdsGetGar and
    ''' InitCmdsForInsGar make it take the lock when it is 'R'. InitCmdsForDel does the same and
    ''' then counts locks held by the caller. InitCmdsUnlockGar makes it release the lock. Its
    ''' parameters differ too, so it must run right after the helper whose SQL the caller expects.
    ''' </summary>
    Protected m_LockCmd As SqlCommand

    ''' <summary>
    ''' m_sDBName is "server.database" as returned by GetDBName; m_sConnStr is built by Init and
    ''' used for every new connection in the class.
    ''' </summary>
    Private m_sDBName As String
    Private m_sConnStr As String
    ''' <summary>
    ''' Admin password from the ini, read in InitDBAndSrv when it seeds the Admin user.
    ''' </summary>
    Private m_sAdminPass As String

    ''' <summary>
    ''' Set to False by the constructor and by Init on an exception, and to True when Init runs to
    ''' its end.
    ''' </summary>
    Protected m_bInitialized As Boolean

    ''' <summary>
    ''' Root of the file tree; garment files live under RootDir\Garments\&lt;garment id&gt;\Images.
    ''' </summary>
    Private m_sRootDir As String
    ''' <summary>
    ''' Catalog id from the ini. Garments created by _GetNewGarmentID are stamped with it, and
    ''' DBConvInsGarment compares the incoming catalog with it to decide whether an old id may be
    ''' kept.
    ''' </summary>
    Private m_iCurrCatalog As Integer
    ''' <summary>
    ''' Command timeout in seconds for the save and delete statements; 300 when the ini value is
    ''' missing or not numeric.
    ''' </summary>
    Private m_iTimeOut As Integer

    ''' <summary>
    ''' Full path of UnPack.xsl beside the assembly; GetGarment applies it to the garment XML it
    ''' loads.
    ''' </summary>
    Private m_sUnPackXSLName As String

    ''' <summary>
    ''' Gen wraps ini access and the file log; Init sets its LogName.
    ''' </summary>
    Protected m_Gen As New Gen

    ''' <summary>
    ''' m_oCmdCheckLock returns 1 when the garment is locked 'W' by the given user on the given
    ''' machine. Otherwise ExecuteScalar gives Nothing, which callers read as "not the caller's
    ''' lock". Three helpers build it with the same SQL.
    ''' </summary>
    Protected m_oCmdCheckLock As SqlCommand
    Protected m_oCmdCheckExt As SqlCommand
    ''' <summary>
    ''' InitCmdsForSave makes m_oCmdDelGarData delete only a garment's objects, attributes and
    ''' packed data; InitCmdsForDel makes it also delete the GARMENTS and GARMENTS_STS rows.
    ''' </summary>
    Protected m_oCmdDelGarData As SqlCommand
    ''' <summary>
    ''' Definition tables loaded by LoadDefTables and keyed so that TransformSubTree can look
    ''' definitions up by parent and name.
    ''' </summary>
    Protected m_dtObjDef As DataTable
    Protected m_dtAttrDef As DataTable
    Protected m_daObjDef As New SqlDataAdapter
    Protected m_daAttrDef As New SqlDataAdapter
    ''' <summary>
    ''' m_oCmdUnlockGar sets the lock status and update time at the end of a save and returns that
    ''' time. m_oCmdUpdGar prepares a newly created garment for its first save.
    ''' </summary>
    Protected m_oCmdUnlockGar As SqlCommand
    Protected m_oCmdUpdGar As SqlCommand
    ''' <summary>
    ''' m_oCmdNewID inserts a GARMENTS row and returns its identity, and m_oCmdNewID2 completes the
    ''' new garment. InitCmdsForNewID and InitCmdsForNewIDExt build them with different parameter
    ''' sets.
    ''' </summary>
    Protected m_oCmdNewID As SqlCommand
    Protected m_oCmdNewID2 As SqlCommand
    ''' <summary>
    ''' The m_oCmdIns*, GetVer and GetAdmin commands belong to InitCmdsForInitDB and are run only by
    ''' InitDBAndSrv.
    ''' </summary>
    Protected m_oCmdHisDelGar As SqlCommand
    Protected m_oCmdInsMainCat As SqlCommand
    Protected m_oCmdInsCatalog As SqlCommand
    Protected m_oCmdInsAdmin As SqlCommand
    Protected m_oCmdGetVer As SqlCommand
    Protected m_oCmdGetAdmin As SqlCommand
    Protected m_oCmdGetGarSts As SqlCommand
    Protected m_oCmdInsObjAttr As SqlCommand

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Nothing else is set up here; connection settings come from Init, which each public method
    ''' calls before any database work.
    ''' </summary>
    Public Sub New()

        m_bInitialized = False

    End Sub


#End Region

#Region " Init "

    ''' <summary>
    ''' Reads VSDDLIni.bwx from the assembly's folder and prepares the connection string, file root,
    ''' log name, timeout and catalog. Returns "" on success or an error text, and exceptions inside
    ''' are caught and turned into that text. A catalog argument other than -1 is used only when the
    ''' ini holds no numeric Catalog, and is then written back to the ini. With -1, a missing
    ''' Catalog is an error.
    ''' </summary>
    Public Function Init(Optional ByVal aiCatalogID As Integer = -1) As String

        Try

            ' Location is cut at its last separator to get the assembly's folder, e.g.
            ' "...\Srv\DL.dll" gives "...\Srv"; the ini file and the stylesheet are both looked
            ' for there.
            Dim lsExePath As String = System.Reflection.Assembly.GetExecutingAssembly().Location
            Dim liPos As Integer = lsExePath.LastIndexOf(Path.DirectorySeparatorChar)
            Dim lsPath As String = lsExePath.Substring(0, liPos)

            m_sUnPackXSLName = lsPath & "\UnPack.xsl"

            ' An error text from opening the ini ends Init at once, before any setting is read.
            Dim lsRet As String = m_Gen.OpenIniFile(lsPath & "\VSDDLIni.bwx")
            If lsRet <> "" Then
                m_bInitialized = False
                Return lsRet
            End If


            Dim lsServer As String = m_Gen.GetIniStrValue("DataBase", "Server")
            Dim lsDB As String = m_Gen.GetIniStrValue("DataBase", "DB")
            Dim lsUser As String = m_Gen.GetIniStrValue("DataBase", "User")
            ' Pass and AdminPass go through the _Enc reader; the other values are read as plain
            ' strings.
            Dim lsPass As String = m_Gen.GetIniStrValue_Enc("DataBase", "Pass")
            Dim lsTrustConn As String = m_Gen.GetIniStrValue("DataBase", "TrustConn")
            m_sAdminPass = m_Gen.GetIniStrValue_Enc("DataBase", "AdminPass")

            ' With no user name the connection is forced to Windows authentication (Integrated
            ' Security=SSPI). With a user name it logs in with user and password and adds
            ' Integrated Security only when TrustConn is set in the ini.
            If lsUser.Length = 0 Then
                lsTrustConn = "SSPI"
            End If

            m_sDBName = lsServer & "." & lsDB

            ' Persist Security Info=false keeps the password out of the connection string the open
            ' connection reports back.
            m_sConnStr = "Persist Security Info=false;Initial Catalog=" & _
                        lsDB & ";Data Source=" & lsServer

            If lsUser.Length <> 0 Then
                m_sConnStr &= ";User=" & lsUser & ";Password=" & lsPass
            End If

            If lsTrustConn.Length <> 0 Then
                m_sConnStr &= ";Integrated Security=" & lsTrustConn
            End If

            ' RootDir has no trailing separator added, so the paths built elsewhere insert
            ' "\Garments\" themselves.
            m_sRootDir = m_Gen.GetIniStrValue("Files", "RootDir")
            ' One log file per day, named from day, month and year without zero padding; day 5 of
            ' month 3 gives DL_Log_5-3-<year>.txt in LogDir.
            m_Gen.LogName = m_Gen.GetIniStrValue("Files", "LogDir") & "\DL_Log_" & DateAndTime.Now.Day & "-" & DateAndTime.Now.Month & "-" & DateAndTime.Now.Year & ".txt"

            ' The logged string comes from GetLogConnStr, so the password is masked.
            m_Gen.WriteLogLine("Conn String: " & GetLogConnStr())


            Dim lsTimeOut As String = m_Gen.GetIniStrValue("DataBase", "TimeOut")
            ' Any non-numeric TimeOut, including an empty value, falls back to 300 seconds.
            If IsNumeric(lsTimeOut) Then
                m_iTimeOut = CInt(lsTimeOut)
            Else
                m_iTimeOut = 300
            End If

            ' Catalog handling depends on whether the caller passed a catalog id; only
            ' InitDBAndSrv does.
            If aiCatalogID <> -1 Then

                Dim lsVal As String = m_Gen.GetIniStrValue("DataBase", "Catalog")

                ' A numeric Catalog already in the ini wins over the argument, so a second
                ' InitDBAndSrv with a different id does not change the stored catalog.
                If IsNumeric(lsVal) = True Then
                    m_iCurrCatalog = CInt(lsVal)
                Else
                    m_iCurrCatalog = aiCatalogID

                    ' Stores the supplied catalog and saves the ini, so later Init() calls without
                    ' an argument find it; an error text from either step is returned at once.
                    lsRet = m_Gen.SetIniStrValue("DataBase", "Catalog", CStr(aiCatalogID))
                    If lsRet <> "" Then
                        Return lsRet
                    End If

                    lsRet = m_Gen.SaveIniFile()
                    If lsRet <> "" Then
                        Return lsRet
                    End If
                End If

            Else
                ' Ordinary calls require the catalog to be in the ini already.
                Dim lsVal As String = m_Gen.GetIniStrValue("DataBase", "Catalog")

                If IsNumeric(lsVal) = True Then
                    m_iCurrCatalog = CInt(lsVal)
                Else
                    ' The ini is closed before throwing; the catch below turns the exception into
                    ' Init's return text.
                    m_Gen.CloseIniFile()
                    Throw New Exception("Missing ini file value: 'Catalog'")
                End If
            End If

            m_Gen.CloseIniFile()

            m_bInitialized = True
            Return ""

        Catch e As Exception
            ' Any exception, including a missing Catalog, leaves the class not initialized and
            ' returns the message text instead of throwing.
            m_bInitialized = False
            Return VSDShared.GetMsg(e)
        End Try

    End Function

    ' Connection string with the password hidden, for log lines and messages
    Private Function GetLogConnStr() As String
        Try
            ' The string is parsed, so the password is replaced with asterisks wherever it appears
            ' in it; a string the builder cannot parse gives "(hidden)" instead of the raw text.
            Dim loBuilder As New SqlConnectionStringBuilder(m_sConnStr)
            If loBuilder.Password.Length <> 0 Then
                loBuilder.Password = "*****"
            End If
            Return loBuilder.ConnectionString
        Catch e As Exception
            Return "(hidden)"
        End Try
    End Function

#End Region


#Region "Init commands "

    ''' <summary>
    ''' Builds the three commands _SetAction needs for one requested action, all on the current
    ''' m_oCn. aCmdDel is created only for "N" and stays as passed for other actions.
    ''' </summary>
    Private Sub InitCmdsForSetAction(ByVal asAction As String, ByRef aCmdGetGarmentAction As SqlCommand, ByRef aCmdSetAction As SqlCommand, ByRef aCmdDel As SqlCommand)
        Dim lsSQL As String

        ' Returns the garment's ACTION_STS, or 'F' when the garment has no GARMENTS_STS row at
        ' all; _SetAction reads only the first value. A NULL ACTION_STS matches neither branch, so
        ' the result is empty and the status is later rejected as invalid.
        lsSQL = "SELECT ACTION_STS " & _
                "FROM GARMENTS_STS " & _
                "WHERE GARMENT_ID = @GarmentID " & _
                "AND ACTION_STS IN ('N','W','R') " & _
                "UNION SELECT 'F' " & _
                "WHERE NOT EXISTS (SELECT 1 FROM GARMENTS_STS WHERE GARMENT_ID = @GarmentID) " & _
                "UNION SELECT ACTION_STS " & _
                "FROM GARMENTS_STS " & _
                "WHERE GARMENT_ID = @GarmentID " & _
                "AND ACTION_STS NOT IN ('N','W','R')"

        ' All three commands use m_oCn as it is now, which must be the connection of the
        ' transaction _SetAction passes in.
        aCmdGetGarmentAction = New SqlCommand(lsSQL, m_oCn)

        aCmdGetGarmentAction.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
        '----------------------------------

        Dim lsUpdateSts, lsWhere As String

        ' The status update and the WHERE clause over user, machine and process are shared by the
        ' set, cancel and delete statements below.
        lsUpdateSts = "UPDATE GARMENTS_STS " & _
                    "SET ACTION_STS = @ActionID " & _
                    "WHERE GARMENT_ID = @GarmentID"

        lsWhere = " WHERE GARMENT_ID = @GarmentID " & _
                    "AND USER_ID = @UserID " & _
                    "AND MACHINE_NAME = @Machine " & _
                    "AND PROCESS_ID = @Process"

        ' For "N" the status returns to 'N' only when no GARMENTS_ACTIONS row is left for the
        ' garment. Example: two readers registered 'R'; the first cancels, its row is deleted, one
        ' row remains and the status stays 'R'.
        If asAction = "N" Then
            lsSQL = lsUpdateSts & " AND NOT EXISTS (SELECT 1 FROM GARMENTS_ACTIONS WHERE GARMENT_ID = @GarmentID)"
        Else
            ' For other actions the caller's row is added once (NOT EXISTS over garment, user,
            ' machine and process), and the status is then set to the requested action in every
            ' case.
            lsSQL = " INSERT INTO GARMENTS_ACTIONS(GARMENT_ID, USER_ID, MACHINE_NAME, PROCESS_ID, ACTION_ID) " & _
                       "SELECT @GarmentID, @UserID, @Machine, @Process, @ActionID " & _
                       "WHERE NOT EXISTS (SELECT 1 FROM GARMENTS_ACTIONS" & lsWhere & ");" & lsUpdateSts
        End If

        aCmdSetAction = New SqlCommand(lsSQL, m_oCn)

        ' Parameters are filled by name in _SetAction, so their order here does not matter.
        aCmdSetAction.Parameters.Add("@ActionID", SqlDbType.Char, 1)
        aCmdSetAction.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
        aCmdSetAction.Parameters.Add("@UserID", SqlDbType.Int, 4)
        aCmdSetAction.Parameters.Add("@Machine", SqlDbType.VarChar, 256)
        aCmdSetAction.Parameters.Add("@Process", SqlDbType.Int, 4)
        '----------------------------------

        If asAction = "N" Then

            ' The cancel deletes only the row matching all four of garment, user, machine and
            ' process, so one process cannot cancel another's action.
            lsSQL = "DELETE FROM GARMENTS_ACTIONS" & lsWhere

            aCmdDel = New SqlCommand(lsSQL, m_oCn)

            aCmdDel.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
            aCmdDel.Parameters.Add("@UserID", SqlDbType.Int, 4)
            aCmdDel.Parameters.Add("@Machine", SqlDbType.VarChar, 256)
            aCmdDel.Parameters.Add("@Process", SqlDbType.Int, 4)
            '----------------------------------
        End If


    End Sub

    ''' <summary>
    ''' Creates, on a fresh connection, the commands InitDBAndSrv runs in one transaction to seed an
    ''' empty database. Each insert is guarded by NOT EXISTS, so running them again leaves existing
    ''' rows alone.
    ''' </summary>
    Private Sub InitCmdsForInitDB()

        m_oCn = New SqlConnection(m_sConnStr)

        ' Gives 'N' when user 0 exists and Nothing from ExecuteScalar when it does not;
        ' InitDBAndSrv seeds only in the second case and reports the value as RunInit.
        Dim lsSQL As String = "SELECT 'N' " & _
                                "FROM USERS " & _
                                "WHERE USER_ID = 0"
        '------------------------------------

        m_oCmdGetAdmin = New SqlCommand(lsSQL, m_oCn)
        '--------------------------------------


        lsSQL = "SET IDENTITY_INSERT CATEGORIES ON;" & _
                "INSERT INTO CATEGORIES(CATALOG_ID, CATEGORY_ID, CATEGORY_NAME, CATEGORY_PARENT_ID,SYS_USER_ID) " & _
                "SELECT @CatalogID, 0, @CatalogName, NULL, -1 " & _
                "WHERE NOT EXISTS (SELECT 1 FROM CATEGORIES WHERE CATALOG_ID = @CatalogID AND CATEGORY_ID = 0);" & _
                "SET IDENTITY_INSERT CATEGORIES OFF;"
        '--------------------------------------

        m_oCmdInsMainCat = New SqlCommand(lsSQL, m_oCn)

        ' The root category gets the fixed id 0 and no parent; IDENTITY_INSERT is switched on
        ' around the insert so the explicit id is accepted.
        m_oCmdInsMainCat.Parameters.Add("@CatalogID", SqlDbType.Int, 4)
        m_oCmdInsMainCat.Parameters.Add("@CatalogName", SqlDbType.NVarChar, 50)
        '------------------------------------

        lsSQL = "UPDATE PARAM_VALUES  SET PARAM_VALUE = @CatalogID WHERE PARAM_CODE = 'CATALOG'; " & _
                "INSERT INTO PARAM_VALUES(PARAM_CODE, PARAM_VALUE) " & _
                "SELECT 'CATALOG', @CatalogID " & _
                "WHERE NOT EXISTS (SELECT 1 FROM PARAM_VALUES WHERE PARAM_CODE = 'CATALOG')"
        '--------------------------------------

        m_oCmdInsCatalog = New SqlCommand(lsSQL, m_oCn)

        ' The CATALOG parameter is written by an update followed by an insert that runs only when
        ' no row exists, so afterwards a CATALOG row holds @CatalogID either way.
        m_oCmdInsCatalog.Parameters.Add("@CatalogID", SqlDbType.Int, 4)
        '------------------------------------

        lsSQL = "SET IDENTITY_INSERT USERS ON;" & _
               "INSERT INTO USERS(USER_ID, USER_NAME, USER_PASS,USER_TYPE,SYS_USER_ID) " & _
               "SELECT 0,'Admin',@Pass,1,-1 " & _
               "WHERE NOT EXISTS (SELECT 1 FROM USERS WHERE USER_ID = 0)" & _
               "SET IDENTITY_INSERT USERS OFF;"
        '--------------------------------------

        m_oCmdInsAdmin = New SqlCommand(lsSQL, m_oCn)

        ' Admin is inserted as user 0 with USER_TYPE 1 and the encrypted password InitDBAndSrv
        ' passes in.
        m_oCmdInsAdmin.Parameters.Add("@Pass", SqlDbType.NVarChar, 50)
        '------------------------------------

        lsSQL = "SELECT PARAM_VALUE FROM PARAM_VALUES WHERE PARAM_CODE = 'DB_VER'"
        '------------------------------------

        m_oCmdGetVer = New SqlCommand(lsSQL, m_oCn)
        '------------------------------------

    End Sub

    ''' <summary>
    ''' Builds, on a fresh connection, every command and adapter GetGarment uses: the local-use
    ''' header, the lock check, the time check, the lock taker and the three data adapters.
    ''' </summary>
    Private Sub InitCmdsGetGar()
        '-------------------------
        m_oDAObjects = New SqlDataAdapter
        m_oDAAttrs = New SqlDataAdapter
        m_oDAPacked = New SqlDataAdapter
        '------------------------------------

        m_oCn = New SqlConnection(m_sConnStr)

        Dim lsSQL As String

        ' The read time comes back as text in convert style 113, the same text m_CheckTimeCmd
        ' casts back to DATETIME for its comparison, so a stored time round-trips unchanged.
        lsSQL = "SELECT GB_LOCK_STS,CONVERT(VARCHAR,LAST_READ_TIME,113) " & _
                "FROM GARMENTS_USE " & _
                "WHERE GARMENT_ID = @GarmentID " & _
                "AND MACHINE_NAME = @MachineName"

        ' Keyed by garment and machine, so each machine has its own view of the garment.
        m_CmdGetHeader = New SqlCommand(lsSQL, m_oCn)
        m_CmdGetHeader.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
        m_CmdGetHeader.Parameters.Add("@MachineName", SqlDbType.VarChar, 256)
        '------------------------------------

        lsSQL = "SELECT 1 FROM GARMENTS_STS " & _
                "WHERE GARMENT_ID = @GarmentID " & _
                        "AND GB_LOCK_USER_ID = @UserID " & _
                        "AND GB_LOCK_MACHINE_NAME = @MachineName " & _
                        "AND GB_LOCK_STS = 'W'"

        ' Same lock check as InitCheckLockCmd and InitCmdsUnlockGar; GetGarment runs it inside its
        ' transaction.
        m_oCmdCheckLock = New SqlCommand(lsSQL, m_oCn)

        m_oCmdCheckLock.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
        m_oCmdCheckLock.Parameters.Add("@UserID", SqlDbType.Int, 4)
        m_oCmdCheckLock.Parameters.Add("@MachineName", SqlDbType.VarChar)
        '-----------------------------------

        lsSQL = "SELECT CONVERT(VARCHAR,GB_LOCK_LAST_UPD_TIME,113), " & _
                        "CASE " & _
                            "WHEN (GB_LOCK_STS ='W' AND GB_LOCK_MACHINE_NAME = @MachineName)   " & _
                            "THEN CASE " & _
                                    "WHEN (GB_LOCK_USER_ID = @UserID)          " & _
                                    "THEN 'W' " & _
                                    "ELSE 'D' " & _
                                "END   " & _
                             "ELSE 'R' " & _
                        "END " & _
                    "AS STS, " & _
                        "CASE " & _
                            "WHEN (GB_LOCK_LAST_UPD_TIME > CAST( @LocalTimeStamp AS DATETIME))   " & _
                            "THEN 1 " & _
                            "ELSE 0 " & _
                        "END " & _
                    "AS NEWER, GB_LOCK_USER_ID  " & _
                "FROM" & vbTab & "GARMENTS_STS " & _
                "WHERE GARMENT_ID = @GarmentID "

        ' STS is 'W' when this user holds the write lock on this machine, 'D' when another user
        ' holds it on this machine, and 'R' otherwise, including a lock held on another machine.
        ' NEWER is 1 when the server's last update is later than the local time stamp passed in; a
        ' local stamp holding the placeholder date gives NEWER 1 against any real update time.
        m_CheckTimeCmd = New SqlCommand(lsSQL, m_oCn)

        m_CheckTimeCmd.Parameters.Add("@UserID", SqlDbType.Int, 4)
        m_CheckTimeCmd.Parameters.Add("@MachineName", SqlDbType.VarChar)
        m_CheckTimeCmd.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
        m_CheckTimeCmd.Parameters.Add("@LocalTimeStamp", SqlDbType.VarChar)

        '------------------------------------

        lsSQL = "UPDATE GARMENTS_STS " & _
                "SET GB_LOCK_USER_ID = @UserID, " & _
                "    GB_LOCK_MACHINE_NAME = @MachineName, " & _
                "    GB_LOCK_STS = 'W' " & _
                "WHERE GARMENT_ID  = @GarmentID  " & _
                " AND GB_LOCK_STS = 'R'"

        ' Takes the write lock for this user and machine only while the garment is 'R'. A lock
        ' held by someone else is left untouched and no error is raised; the outcome is seen later
        ' through STS.
        m_LockCmd = New SqlCommand(lsSQL, m_oCn)

        m_LockCmd.Parameters.Add("@UserID", SqlDbType.Int, 4)
        m_LockCmd.Parameters.Add("@MachineName", SqlDbType.VarChar)
        m_LockCmd.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
        '------------------------------------


        lsSQL = "SELECT " & _
                "OBJ_DEF_NAME AS N, OBJ_LIST_IX AS IX, OBJ_ID AS ID, PARENT_OBJ_ID AS PID " & _
                "FROM OBJECTS OO INNER JOIN OBJECTS_DEFINITION OD " & _
                "ON OO.OBJ_DEF_ID = OD.OBJ_DEF_ID " & _
                "WHERE GARMENT_ID = @GarmentID"

        ' Obj rows carry the definition name N, list index IX, object id ID and parent id PID,
        ' which GetGarment turns into nested XML.
        m_oDAObjects.SelectCommand = New SqlCommand(lsSQL, m_oCn)
        m_oDAObjects.SelectCommand.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
        '------------------------------------

        lsSQL = "SELECT " & _
                    "OBJ_ID AS OID, ATTR_DEF_NAME AS N, ATTR_LIST_IX AS IX, ATTR_VALUE AS V, " & _
                    "ATTR_TYPE + CASE ATTR_DIMENSION " & _
                    "              WHEN 1 THEN '' " & _
                    "              ELSE CAST(ATTR_DIMENSION AS VARCHAR) " & _
                    "            END AS T " & _
                "FROM ATTRIBUTES AA INNER JOIN ATTRIBUTES_DEFINITION AD ON AA.ATTR_DEF_ID = AD.ATTR_DEF_ID " & _
                "WHERE GARMENT_ID = @GarmentID ORDER BY OID, AD.DISPLAY_ORDER"

        ' T is ATTR_TYPE with the dimension appended when it is not 1, e.g. type "S" with
        ' dimension 3 gives "S3". Rows are ordered by object and display order, so attributes come
        ' out in that order under each object.
        m_oDAAttrs.SelectCommand = New SqlCommand(lsSQL, m_oCn)
        m_oDAAttrs.SelectCommand.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
        '------------------------------------

        lsSQL = "SELECT " & _
                    "OBJ_ID AS OID, PACKED_DATA AS PDATA " & _
                "FROM OBJECTS_PACKED_DATA " & _
                "WHERE GARMENT_ID = @GarmentID"

        ' Packed data is returned per object and ends up as the text of a Pdata element under it.
        m_oDAPacked.SelectCommand = New SqlCommand(lsSQL, m_oCn)
        m_oDAPacked.SelectCommand.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
        '------------------------------------

    End Sub

    ''' <summary>
    ''' Builds the file-name adapter for GetBinFileNames on a fresh connection.
    ''' </summary>
    Private Sub InitCmdsGetBinFiles()

        m_oDAFiles = New SqlDataAdapter

        Dim lsSQL As String


        m_oCn = New SqlConnection(m_sConnStr)

        ' Returns the upper-cased values of attributes flagged IS_FILE_PTR, skipping NULL and
        ' blank values; MTIME and FE come back as 0 for GetBinFileNames to fill in.
        lsSQL = _
            "SELECT UPPER(ATTR_VALUE) AS N, 0 AS MTIME, 0 AS FE " & _
            "FROM ATTRIBUTES " & _
            "WHERE GARMENT_ID = @GarmentID " & _
                "AND ATTR_DEF_ID IN (" & _
                    "SELECT ATTR_DEF_ID FROM ATTRIBUTES_DEFINITION " & _
                    "WHERE IS_FILE_PTR = 1) " & _
                "AND ATTR_VALUE IS NOT NULL " & _
                "AND LTRIM(ATTR_VALUE) <> '' " & _
            "ORDER BY N"


        m_oDAFiles.SelectCommand = New SqlCommand(lsSQL, m_oCn)
        m_oDAFiles.SelectCommand.Parameters.Add("@GarmentID", SqlDbType.Int, 4)

        ' Clearing m_oCn does not affect the adapter, whose select command keeps the connection it
        ' was given.
        m_oCn = Nothing

    End Sub

    ''' <summary>
    ''' Fresh connection plus the lock check alone, for CheckLockStsAndSetAction.
    ''' </summary>
    Private Sub InitCheckLockCmd()

        m_oCn = New SqlConnection(m_sConnStr)

        Dim lsSQL As String = "SELECT 1 FROM GARMENTS_STS " & _
                                "WHERE GARMENT_ID = @GarmentID AND GB_LOCK_USER_ID = @UserID " & _
                                "AND GB_LOCK_MACHINE_NAME = @MachineName AND GB_LOCK_STS = 'W'"

        m_oCmdCheckLock = New SqlCommand(lsSQL, m_oCn)

        m_oCmdCheckLock.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
        m_oCmdCheckLock.Parameters.Add("@UserID", SqlDbType.Int, 4)
        m_oCmdCheckLock.Parameters.Add("@MachineName", SqlDbType.VarChar)
    End Sub

    ''' <summary>
    ''' Looks up an internal garment id by external catalog and garment id, for IsGarmentInDB.
    ''' </summary>
    Private Sub InitCheckExtCmd()

        m_oCn = New SqlConnection(m_sConnStr)

        Dim lsSQL As String = "SELECT GARMENT_ID FROM GARMENTS " & _
                                "WHERE EXT_CATALOG_ID = @ExtCatalogID " & _
                                "AND EXT_GARMENT_ID = @ExtGarmentID"

        m_oCmdCheckExt = New SqlCommand(lsSQL, m_oCn)

        m_oCmdCheckExt.Parameters.Add("@ExtCatalogID", SqlDbType.Int, 4)
        m_oCmdCheckExt.Parameters.Add("@ExtGarmentID", SqlDbType.Int, 4)
    End Sub

    ''' <summary>
    ''' Builds the lock check and the release command for UnlockGarment on a fresh connection.
    ''' </summary>
    Private Sub InitCmdsUnlockGar()

        Dim lsSQL As String

        m_oCn = New SqlConnection(m_sConnStr)


        ' Same check as m_oCmdCheckLock elsewhere; UnlockGarment skips it for an explicit unlock.
        lsSQL = "SELECT 1 FROM GARMENTS_STS " & _
                "WHERE GARMENT_ID  = @GarmentID  " & _
                "  AND GB_LOCK_STS = 'W' " & _
                "  AND GB_LOCK_USER_ID = @UserID " & _
                "  AND GB_LOCK_MACHINE_NAME = @MachineName"

        m_oCmdCheckLock = New SqlCommand(lsSQL, m_oCn)

        m_oCmdCheckLock.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
        m_oCmdCheckLock.Parameters.Add("@UserID", SqlDbType.Int, 4)
        m_oCmdCheckLock.Parameters.Add("@MachineName", SqlDbType.VarChar)
        '------------------------------------


        lsSQL = "UPDATE GARMENTS_USE SET GB_LOCK_STS = 'R'," & _
                " LAST_READ_TIME = CAST('01/01/1910' AS DATETIME) " & _
                "WHERE GARMENT_ID = @GarmentID " & _
                "AND MACHINE_NAME = (" & _
                    "SELECT GB_LOCK_MACHINE_NAME " & _
                    "                    FROM GARMENTS_STS " & _
                    "                    WHERE GARMENT_ID  = @GarmentID);" & _
                "UPDATE GARMENTS_STS SET GB_LOCK_STS = 'R' " & _
                "WHERE GARMENT_ID  = @GarmentID"

        ' The release runs two statements. First the GARMENTS_USE row of the machine that held the
        ' lock is set to 'R' with the placeholder read time, so that machine's next GetGarment
        ' sees NEWER and reloads from the database. Then the garment goes back to 'R'. The SQL
        ' itself has no user check.
        m_LockCmd = New SqlCommand(lsSQL, m_oCn)

        m_LockCmd.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
        '-------------------------------------

    End Sub


    ''' <summary>
    ''' Builds the commands DBConvInsGarment needs and returns four of them through ByRef arguments;
    ''' it also replaces m_LockCmd with the take-lock form.
    ''' </summary>
    Public Sub InitCmdsForInsGar(ByRef aoCmdCheckGarment As SqlCommand, ByRef aoCmdOldName As SqlCommand, ByRef aoCmdUpdGar As SqlCommand, ByRef aoCmdInsGarOldID As SqlCommand)
        Dim lsSQL As String

        m_oCn = New SqlConnection(m_sConnStr)

        ' The CASE tests in order. An old id already recorded with the same name gives
        ' GARMENT_EXISTS, and one recorded with another name gives GET_NEW_ID. An id not yet in
        ' GARMENTS gives CAN_USE_ID, anything else GET_NEW_ID. Example: id 120 recorded as "Coat"
        ' gives GARMENT_EXISTS for "Coat" and GET_NEW_ID for "Shirt".
        lsSQL = "SELECT " & _
                    "CASE WHEN EXISTS (" & _
                      "SELECT 1 FROM VSG_OLD_GARMENTS VOG " & _
                      "             WHERE GARMENT_OLD_NAME = @Name AND GARMENT_ID = @OldID) " & _
                    "THEN 'GARMENT_EXISTS' " & _
                    "WHEN EXISTS (" & _
                      "SELECT 1 FROM VSG_OLD_GARMENTS VOG " & _
                      "             WHERE GARMENT_OLD_NAME <> @Name AND GARMENT_ID = @OldID) " & _
                    "THEN 'GET_NEW_ID'" & vbTab & _
                    "WHEN NOT EXISTS (SELECT 1 FROM GARMENTS GG " & _
                        "                 WHERE GG.GARMENT_ID = @OldID) " & _
                    "THEN 'CAN_USE_ID'" & vbTab & _
                    "ELSE 'GET_NEW_ID' END"

        aoCmdCheckGarment = New SqlCommand(lsSQL, m_oCn)

        aoCmdCheckGarment.Parameters.Add("@Name", SqlDbType.NVarChar, 100)
        aoCmdCheckGarment.Parameters.Add("@OldID", SqlDbType.Int, 4)
        '------------------------------------

        lsSQL = "UPDATE GARMENTS_STS " & _
                    "SET GB_LOCK_USER_ID = @UserID, " & _
                    "    GB_LOCK_MACHINE_NAME = @MachineName, " & _
                    "    GB_LOCK_STS = 'W' " & _
                    "WHERE GARMENT_ID  = @GarmentID  " & _
                    " AND GB_LOCK_STS = 'R'"

        ' Take-lock form: sets W for this user and machine only while the garment is 'R', so zero
        ' affected rows means someone else holds it.
        m_LockCmd = New SqlCommand(lsSQL, m_oCn)

        m_LockCmd.Parameters.Add("@UserID", SqlDbType.Int, 4)
        m_LockCmd.Parameters.Add("@MachineName", SqlDbType.VarChar, 256)
        m_LockCmd.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
        '-------------------------------------

        lsSQL = "UPDATE GARMENTS SET SYS_USER_ID = @UserID, SYS_UPDATE_DATE = (convert(varchar,getdate(),106)) WHERE GARMENT_ID = @GarmentID"

        ' Stamps the user and a day-level update date (style 106) on a garment being re-imported.
        aoCmdUpdGar = New SqlCommand(lsSQL, m_oCn)

        aoCmdUpdGar.Parameters.Add("@UserID", SqlDbType.Int, 4)
        aoCmdUpdGar.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
        '------------------------------------

        lsSQL = "SET IDENTITY_INSERT GARMENTS ON;" & _
                "INSERT INTO GARMENTS(GARMENT_ID,EXT_CATALOG_ID,EXT_GARMENT_ID, MAIN_CATEGORY, SYS_USER_ID) " & _
                "VALUES(@GarmentID,@Catalog,@GarmentID,@Category,@UserID);" & _
                "INSERT INTO GARMENTS_STS(GARMENT_ID,GB_LOCK_STS,GB_LOCK_LAST_UPD_TIME,GB_LOCK_USER_ID, GB_LOCK_MACHINE_NAME)  " & _
                "VALUES(@GarmentID,'W',convert(varchar,getdate(),113),@UserID, @MachineName);" & _
                "INSERT INTO VSG_OLD_GARMENTS(GARMENT_ID,GARMENT_OLD_NAME) VALUES(@GarmentID,@Name);" & _
                "SET IDENTITY_INSERT GARMENTS OFF;"

        ' Inserts a garment under the given id, also used as its EXT_GARMENT_ID, creates its
        ' status row already locked 'W' by the caller and records the old name, all in one batch
        ' with IDENTITY_INSERT on.
        aoCmdInsGarOldID = New SqlCommand(lsSQL, m_oCn)

        aoCmdInsGarOldID.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
        aoCmdInsGarOldID.Parameters.Add("@Catalog", SqlDbType.Int, 4)
        aoCmdInsGarOldID.Parameters.Add("@Category", SqlDbType.Int, 4)
        aoCmdInsGarOldID.Parameters.Add("@UserID", SqlDbType.Int, 4)
        aoCmdInsGarOldID.Parameters.Add("@MachineName", SqlDbType.VarChar, 256)
        aoCmdInsGarOldID.Parameters.Add("@Name", SqlDbType.NVarChar, 100)
        '------------------------------------

        lsSQL = "INSERT INTO VSG_OLD_GARMENTS(GARMENT_ID,GARMENT_OLD_NAME) VALUES(@GarmentID,@Name)"

        ' Records the old name against a garment id, used after a new id has been generated.
        aoCmdOldName = New SqlCommand(lsSQL, m_oCn)

        aoCmdOldName.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
        aoCmdOldName.Parameters.Add("@Name", SqlDbType.NVarChar, 100)
        '------------------------------------

    End Sub

    ''' <summary>
    ''' Fresh connection, fresh m_oDS and every command _SaveGarment needs, including the two
    ''' definition adapters LoadDefTables fills.
    ''' </summary>
    Private Sub InitCmdsForSave()

        m_oCn = New SqlConnection(m_sConnStr)

        If Not m_oDS Is Nothing Then
            m_oDS.Dispose()
        End If

        m_oDS = New DataSet

        Dim lsSQL As String

        m_daObjDef = New SqlDataAdapter

        ' Object definitions joined with their hierarchy, so a definition appears once for each
        ' parent it may have; LoadDefTables keys these rows by parent and name.
        m_daObjDef.SelectCommand = New SqlCommand( _
            "SELECT PARENT_OBJ_DEF_ID, OBJ_DEF_NAME, OD.OBJ_DEF_ID, OBJ_DEF_TYPE" & _
            " FROM OBJECTS_DEFINITION OD" & _
             " INNER JOIN OBJECTS_DEF_HIERARCHY ODH ON OD.OBJ_DEF_ID = ODH.OBJ_DEF_ID" & _
            " ORDER BY PARENT_OBJ_DEF_ID, OBJ_DEF_NAME", m_oCn)


        '------------------------------------
        m_daAttrDef = New SqlDataAdapter

        ' Attribute definitions, keyed later by owning object definition and name.
        m_daAttrDef.SelectCommand = New SqlCommand( _
            "SELECT OBJ_DEF_ID, ATTR_DEF_NAME, ATTR_DEF_ID" & _
            " FROM ATTRIBUTES_DEFINITION", m_oCn)


        '------------------------------------

        lsSQL = "DELETE OBJECTS WHERE GARMENT_ID = @GarmentID;" & _
                "DELETE FROM ATTRIBUTES WHERE GARMENT_ID = @GarmentID;" & _
                "DELETE OBJECTS_PACKED_DATA WHERE GARMENT_ID = @GarmentID"

        ' Clears a garment's objects, attributes and packed data before a full rewrite; the
        ' GARMENTS and GARMENTS_STS rows stay.
        m_oCmdDelGarData = New SqlCommand(lsSQL, m_oCn)
        m_oCmdDelGarData.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
        '------------------------------------

        lsSQL = _
                " DECLARE @idoc INT;" & _
                " EXEC sp_xml_preparedocument @idoc OUTPUT, @doc;" & _
                " INSERT INTO OBJECTS(GARMENT_ID,OBJ_ID,OBJ_DEF_ID,PARENT_OBJ_ID,OBJ_LIST_IX)" & _
                " SELECT " & _
                   "   @GarmentID,*" & _
                    " FROM OPENXML (@idoc, '/BW_XML//Obj',0)" & _
                    " WITH (OBJ_ID  INT '@mp:id'," & _
                      "       ODID INT," & _
                      "       PARENT_OBJ_ID INT '@mp:parentid'," & _
                      "       IX INT);" & _
                " UPDATE OBJECTS SET PARENT_OBJ_ID = NULL" & _
                " WHERE GARMENT_ID = @GarmentID AND PARENT_OBJ_ID = 0;" & _
                " INSERT INTO ATTRIBUTES(GARMENT_ID,OBJ_ID,ATTR_ID,ATTR_DEF_ID,ATTR_VALUE,ATTR_LIST_IX)" & _
                " SELECT " & _
                    "   @GarmentID,*" & _
                    " FROM OPENXML (@idoc, '/BW_XML//Atr',0)" & _
                    " WITH (OBJ_ID  INT '@mp:parentid'," & _
                        "       ATTR_ID INT '@mp:id'," & _
                        "       ADID INT," & _
                        "       V Varchar(100)," & _
                        "       IX INT);" & _
                " INSERT INTO OBJECTS_PACKED_DATA(GARMENT_ID,OBJ_ID,PACKED_DATA)" & _
                " SELECT " & _
                    "   @GarmentID,*" & _
                    " FROM OPENXML (@idoc, '/BW_XML//Pdata',0)" & _
                    " WITH (OBJ_ID  INT '@mp:parentid'," & _
                        "       PDATA ntext  '.');"

        ' Parses the transformed XML with OPENXML in attribute-centric mode (flag 0). Object ids
        ' come from the @mp:id metaproperty and parent ids from @mp:parentid, so an Atr or Pdata
        ' element's parent id equals the id of its enclosing Obj and the rows join up. Objects
        ' whose parent id is 0 are then stored with a NULL parent, which GetGarment's ObjHier
        ' relation treats as having no parent.
        m_oCmdInsObjAttr = New SqlCommand(lsSQL, m_oCn)

        m_oCmdInsObjAttr.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
        m_oCmdInsObjAttr.Parameters.Add("@doc", SqlDbType.NText)
        '------------------------------------

        lsSQL = "UPDATE GARMENTS_STS SET GB_LOCK_STS = @Sts, GB_LOCK_LAST_UPD_TIME = (convert(varchar,getdate(),113)) " & _
                    "WHERE GARMENT_ID = @GarmentID; SELECT convert(varchar,GB_LOCK_LAST_UPD_TIME,113) FROM GARMENTS_STS" & _
                    " WHERE GARMENT_ID = @GarmentID"

        ' Sets the lock to @Sts, stamps the update time and returns that time in style 113 as the
        ' scalar result of the same batch.
        m_oCmdUnlockGar = New SqlCommand(lsSQL, m_oCn)

        m_oCmdUnlockGar.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
        m_oCmdUnlockGar.Parameters.Add("@Sts", SqlDbType.Char, 1)
        '------------------------------------

        lsSQL = "UPDATE GARMENTS SET MAIN_CATEGORY = @Category, IN_USE = 1 " & _
                "WHERE GARMENT_ID = @GarmentID;"

        ' Also sets IN_USE to 1, which GetGarmentsList requires to list a garment and DelCategory
        ' counts when refusing a delete.
        m_oCmdUpdGar = New SqlCommand(lsSQL, m_oCn)

        m_oCmdUpdGar.Parameters.Add("@Category", SqlDbType.Int, 4)
        m_oCmdUpdGar.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
        '------------------------------------


    End Sub

    ''' <summary>
    ''' Keeps an existing m_oCn because _GetNewGarmentID runs these commands inside a transaction
    ''' its caller already began on that connection; a new connection would not carry that
    ''' transaction.
    ''' </summary>
    Private Sub InitCmdsForNewID()
        If m_oCn Is Nothing Then
            m_oCn = New SqlConnection(m_sConnStr)
        End If

        ' m_oDS is reset here although these commands do not fill it.
        If Not m_oDS Is Nothing Then
            m_oDS.Dispose()
        End If

        m_oDS = New DataSet

        Dim lsSQL As String

        ' The current catalog is concatenated as an integer, and the new identity is read with
        ' SELECT @@IDENTITY in the same batch.
        lsSQL = "INSERT INTO GARMENTS(EXT_CATALOG_ID, SYS_USER_ID) VALUES(" & CStr(m_iCurrCatalog) & ",@UserID);SELECT @@IDENTITY;"

        m_oCmdNewID = New SqlCommand(lsSQL, m_oCn)

        m_oCmdNewID.Parameters.Add("@UserID", SqlDbType.Int, 4)

        ' The new garment becomes its own external id and gets a status row locked 'W' by the
        ' caller, so it starts out locked to its creator.
        lsSQL = _
            "UPDATE GARMENTS SET EXT_GARMENT_ID=@NewID " & _
                "WHERE GARMENT_ID = @NewID;" & _
                "INSERT INTO GARMENTS_STS(GARMENT_ID,GB_LOCK_STS,GB_LOCK_LAST_UPD_TIME,GB_LOCK_USER_ID,GB_LOCK_MACHINE_NAME)  " & _
                    "VALUES(@NewID,'W',convert(varchar,getdate(),113),@UserID,@MachineName);"

        m_oCmdNewID2 = New SqlCommand(lsSQL, m_oCn)

        m_oCmdNewID2.Parameters.Add("@NewID", SqlDbType.Int, 4)
        m_oCmdNewID2.Parameters.Add("@UserID", SqlDbType.Int, 4)
        m_oCmdNewID2.Parameters.Add("@MachineName", SqlDbType.VarChar)

    End Sub


    ''' <summary>
    ''' Like InitCmdsForNewID, but the external catalog and garment id come from the caller, so the
    ''' status insert is the only second step.
    ''' </summary>
    Private Sub InitCmdsForNewIDExt()
        If m_oCn Is Nothing Then
            m_oCn = New SqlConnection(m_sConnStr)
        End If

        If Not m_oDS Is Nothing Then
            m_oDS.Dispose()
        End If

        m_oDS = New DataSet

        Dim lsSQL As String

        lsSQL = _
            "INSERT INTO GARMENTS(EXT_CATALOG_ID,EXT_GARMENT_ID,SYS_USER_ID) " & _
                "VALUES(@ExtCatalogID,@ExtGarmentID,@UserID);SELECT @@IDENTITY;"

        ' Both external values are stored as given, so IsGarmentInDB can later find the garment by
        ' them.
        m_oCmdNewID = New SqlCommand(lsSQL, m_oCn)

        m_oCmdNewID.Parameters.Add("@ExtCatalogID", SqlDbType.Int, 4)
        m_oCmdNewID.Parameters.Add("@ExtGarmentID", SqlDbType.Int, 4)
        m_oCmdNewID.Parameters.Add("@UserID", SqlDbType.Int, 4)

        lsSQL = _
             "INSERT INTO GARMENTS_STS(GARMENT_ID,GB_LOCK_STS,GB_LOCK_LAST_UPD_TIME,GB_LOCK_USER_ID,GB_LOCK_MACHINE_NAME)  " & _
                    "VALUES (@NewID,'W',convert(varchar,getdate(),113),@UserID,@MachineName);"

        ' Creates the status row locked 'W' by the caller.
        m_oCmdNewID2 = New SqlCommand(lsSQL, m_oCn)

        m_oCmdNewID2.Parameters.Add("@NewID", SqlDbType.Int, 4)
        m_oCmdNewID2.Parameters.Add("@UserID", SqlDbType.Int, 4)
        m_oCmdNewID2.Parameters.Add("@MachineName", SqlDbType.VarChar)

    End Sub

    ''' <summary>
    ''' Builds, on a fresh connection, the commands DelGarment runs in its two transactions.
    ''' </summary>
    Private Sub InitCmdsForDel()

        Dim lsSQL As String

        m_oCn = New SqlConnection(m_sConnStr)

        If Not m_oDS Is Nothing Then
            m_oDS.Dispose()
        End If

        m_oDS = New DataSet

        ' Returns the garment id when a status row exists and -1 otherwise, so ExecuteScalar
        ' yields a value in both cases.
        lsSQL = "SELECT GARMENT_ID FROM GARMENTS_STS WHERE GARMENT_ID = @GarmentID " & _
                "UNION SELECT -1 WHERE NOT EXISTS (" & _
                    "SELECT 1 FROM GARMENTS_STS WHERE GARMENT_ID = @GarmentID)"

        m_oCmdGetGarSts = New SqlCommand(lsSQL, m_oCn)
        m_oCmdGetGarSts.Parameters.Add("@GarmentID", SqlDbType.Int, 4)

        '------------------------------------
        lsSQL = "UPDATE GARMENTS_STS " & _
                "SET GB_LOCK_USER_ID = @UserID, " & _
                "    GB_LOCK_MACHINE_NAME = @MachineName, " & _
                "    GB_LOCK_STS = 'W' " & _
                "WHERE GARMENT_ID  = @GarmentID  " & _
                " AND GB_LOCK_STS = 'R';" & _
                " SELECT COUNT(*) FROM GARMENTS_STS WHERE GARMENT_ID  = @GarmentID" & _
                " AND GB_LOCK_STS = 'W' AND GB_LOCK_USER_ID = @UserID" & _
                " AND GB_LOCK_MACHINE_NAME = @MachineName"

        ' Tries to take the lock, then counts locks held by this user on this machine. 0 means the
        ' garment is locked by someone else or on another station; 1 means the caller holds it,
        ' whether just taken or held before.
        m_LockCmd = New SqlCommand(lsSQL, m_oCn)

        m_LockCmd.Parameters.Add("@UserID", SqlDbType.Int, 4)
        m_LockCmd.Parameters.Add("@MachineName", SqlDbType.VarChar)
        m_LockCmd.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
        '-------------------------------------

        lsSQL = "DELETE OBJECTS WHERE GARMENT_ID = @GarmentID;" & _
                "DELETE ATTRIBUTES WHERE GARMENT_ID = @GarmentID;" & _
                "DELETE OBJECTS_PACKED_DATA WHERE GARMENT_ID = @GarmentID;" & _
                "DELETE GARMENTS WHERE  GARMENT_ID = @GarmentID;" & _
                "DELETE GARMENTS_STS WHERE  GARMENT_ID = @GarmentID;"

        ' Deletes the garment's data, the garment row and finally its status row.
        m_oCmdDelGarData = New SqlCommand(lsSQL, m_oCn)
        m_oCmdDelGarData.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
        '------------------------------------

        lsSQL = "INSERT INTO HIS_DELETED_GARMENTS(GARMENT_ID, DEL_TIME, DEL_USER_ID, DEL_MACHINE_NAME) " & _
                "VALUES (@GarmentID, convert(varchar,getdate(),113), @UserID,@Machine)"

        ' History row written in the same transaction as the deletion, so both happen or neither.
        m_oCmdHisDelGar = New SqlCommand(lsSQL, m_oCn)

        m_oCmdHisDelGar.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
        m_oCmdHisDelGar.Parameters.Add("@UserID", SqlDbType.Int, 4)
        m_oCmdHisDelGar.Parameters.Add("@Machine", SqlDbType.VarChar)

    End Sub

    ''' <summary>
    ''' Only creates the connection; nothing else is prepared.
    ''' </summary>
    Private Sub InitConnection()

        m_oCn = New SqlConnection(m_sConnStr)

    End Sub

#End Region

#Region "GetCategoriesList"
    ''' <summary>
    ''' Returns zipped BWX listing categories. With aiCategoryID -1 these are the root categories of
    ''' all catalogs, otherwise the children of that category in aiCatalogID. Each entry carries ID,
    ''' Catalog and Child, the number of direct children.
    ''' </summary>
    Public Function GetCategoriesList(ByVal aiUserID As Integer, ByVal aiCatalogID As Integer, ByVal aiCategoryID As Integer) As Byte()

        Dim lsRet As String = Init()

        If lsRet <> "" Then
            Return VSDShared.Zip(VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1), m_Gen)
        End If

        WriteDBLogLine(eFuncNames.GetCategoriesList, "----------- GetCategoriesList(" & aiUserID & ", " & aiCatalogID & "," & aiCategoryID & ")")


        If Not m_oDS Is Nothing Then
            m_oDS.Dispose()
        End If

        m_oDS = New DataSet
        Dim loDA As New SqlDataAdapter
        Dim lsSQL As String

        m_oCn = New SqlConnection(m_sConnStr)

        ' For -1 the query filters only on a NULL parent; the catalog argument plays no part.
        If aiCategoryID = -1 Then

            ' CHILD_COUNT counts rows whose parent is this category id.
            lsSQL = "SELECT CATALOG_ID AS CID, CATEGORY_ID AS OID, CATEGORY_NAME AS N," & _
                        " (SELECT COUNT(*) FROM CATEGORIES C WHERE C.CATEGORY_PARENT_ID = CATEGORIES.CATEGORY_ID) AS CHILD_COUNT" & _
                        " FROM CATEGORIES WHERE CATEGORY_PARENT_ID IS NULL" & _
                        " ORDER BY CATEGORY_NAME"

            loDA.SelectCommand = New SqlCommand(lsSQL, m_oCn)

            loDA.SelectCommand.Parameters.Add("@Category", SqlDbType.Int, 4)

            loDA.SelectCommand.Parameters(0).Value = aiCategoryID
        Else

            lsSQL = "SELECT CATALOG_ID AS CID, CATEGORY_ID AS OID, CATEGORY_NAME AS N," & _
                                " (SELECT COUNT(*) FROM CATEGORIES C WHERE C.CATEGORY_PARENT_ID = CATEGORIES.CATEGORY_ID) AS CHILD_COUNT" & _
                                " FROM CATEGORIES WHERE CATALOG_ID = @Catalog AND CATEGORY_PARENT_ID = @Category" & _
                                " ORDER BY CATEGORY_NAME"

            loDA.SelectCommand = New SqlCommand(lsSQL, m_oCn)

            loDA.SelectCommand.Parameters.Add("@Catalog", SqlDbType.Int, 4)
            loDA.SelectCommand.Parameters.Add("@Category", SqlDbType.Int, 4)

            loDA.SelectCommand.Parameters(0).Value = aiCatalogID
            loDA.SelectCommand.Parameters(1).Value = aiCategoryID
        End If

        Try
            ' Fill opens and closes the connection itself; a failure is logged and returned as a
            ' zipped failure reply.
            loDA.Fill(m_oDS)
        Catch e As Exception
            m_oCn = Nothing
            loDA = Nothing
            WriteDBLogLine(eFuncNames.GetCategoriesList, "ERROR: " & VSDShared.GetMsg(e))
            lsRet = VSDShared.GetFailRetVal(VSDShared.GetMsg(e))
            Return VSDShared.Zip(lsRet, m_Gen)
        End Try

        ' The reply has a RetVal section with Sts O and the row count, then a Results section with
        ' one object per row, named after the category.
        Dim bxh As New BwxHandler
        Dim liLast As Integer = m_oDS.Tables(0).Rows.Count - 1
        Dim liLoop As Integer
        bxh.CreateBWXDoc()

        bxh.InsertSection("RetVal")
        bxh.InsertSecAttr("Sts", "O", "S")
        bxh.InsertSecAttr("Count", m_oDS.Tables(0).Rows.Count, "I")
        bxh.InsertSection("Results")

        ' Rows keep the ORDER BY CATEGORY_NAME order of the query.
        For liLoop = 0 To liLast Step 1
            Dim lRow As DataRow = m_oDS.Tables(0).Rows(liLoop)
            bxh.InsertObject(CStr(lRow.Item("N")))
            bxh.InsertObjAttr("ID", CStr(lRow.Item("OID")), "I")
            bxh.InsertObjAttr("Catalog", CStr(lRow.Item("CID")), "I")
            bxh.InsertObjAttr("Child", CStr(lRow.Item("CHILD_COUNT")), "I")
        Next

        lsRet = bxh.GetOuterXml()
        Return VSDShared.Zip(lsRet, m_Gen)

    End Function
#End Region

#Region "GetGarmentsList"

    ''' <summary>
    ''' Returns zipped BWX with one Obj per in-use garment of the given catalog and category, each
    ''' holding its summary attributes as nested Atr elements.
    ''' </summary>
    Public Function GetGarmentsList(ByVal aiUserID As Integer, ByVal aiCatalogID As Integer, ByVal aiCategoryID As Integer) As Byte()

        Dim lsRet As String = Init()

        If lsRet <> "" Then
            Return VSDShared.Zip(VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1), m_Gen)
        End If

        WriteDBLogLine(eFuncNames.GetGarmentsList, "----------- GetGarmentsList(" & aiUserID & ", " & aiCatalogID & "," & aiCategoryID & ")")

        If Not m_oDS Is Nothing Then
            m_oDS.Dispose()
        End If

        m_oDS = New DataSet
        Dim loDA As New SqlDataAdapter
        Dim lsSQL As String

        m_oCn = New SqlConnection(m_sConnStr)

        ' Shared filter for every part of both queries: catalog, main category and IN_USE = 1.
        Dim lsWhere As String = " GG.EXT_CATALOG_ID = @Catalog AND GG.MAIN_CATEGORY = @Category AND GG.IN_USE = 1"

        ' The first result set names each garment from attribute definition 476, so a garment
        ' without that attribute is left out. The second gathers definitions 281, 288 and 274,
        ' with ClosetPictureFileName renamed Pic. It adds a synthetic ID attribute and, when
        ' GB_LOCK_STS is 'W', a LockedBy attribute naming the user ('Unknown' when the user row is
        ' missing). UNION drops duplicate rows across the parts.
        lsSQL = _
                "SELECT GG.GARMENT_ID AS OID, " & _
                 " ATTR_VALUE AS N" & _
                " FROM GARMENTS GG" & _
                 " INNER JOIN ATTRIBUTES AA ON AA.GARMENT_ID = GG.GARMENT_ID" & _
                  "  AND AA.ATTR_DEF_ID = 476 WHERE" & lsWhere & _
                 "; SELECT AA.GARMENT_ID AS OID," & _
                  "CASE ATTR_DEF_NAME WHEN 'ClosetPictureFileName' THEN 'Pic' ELSE ATTR_DEF_NAME END" & _
                  " AS N, ATTR_VALUE AS V, ATTR_TYPE AS T" & _
                 " FROM GARMENTS GG" & _
                  " INNER JOIN ATTRIBUTES AA ON AA.GARMENT_ID = GG.GARMENT_ID" & _
                  " INNER JOIN ATTRIBUTES_DEFINITION AD ON AA.ATTR_DEF_ID = AD.ATTR_DEF_ID" & _
                 " WHERE AA.ATTR_DEF_ID IN (281,288,274)" & _
                 " AND" & lsWhere & _
                 " UNION" & _
                 " SELECT GARMENT_ID AS OID, 'ID' AS N, CAST(GARMENT_ID AS VARCHAR) AS V," & _
                 " 'I' AS T FROM GARMENTS GG WHERE" & lsWhere & _
                 " UNION" & _
                 " SELECT GG.GARMENT_ID AS OID, 'LockedBy' AS N, CASE WHEN USER_NAME IS NULL THEN 'Unknown'" & _
                 " ELSE USER_NAME END AS V, 'S' AS T" & _
                 " FROM" & vbTab & "GARMENTS GG" & _
                  " INNER JOIN GARMENTS_STS GS ON GG.GARMENT_ID = GS.GARMENT_ID" & _
                  " LEFT JOIN USERS ON USER_ID = GB_LOCK_USER_ID" & _
                 " WHERE" & lsWhere & _
                 " AND GB_LOCK_STS = 'W'" & _
                 " ORDER BY OID"

        loDA.SelectCommand = New SqlCommand(lsSQL, m_oCn)

        loDA.SelectCommand.Parameters.Add("@Catalog", SqlDbType.Int, 4)
        loDA.SelectCommand.Parameters.Add("@Category", SqlDbType.Int, 4)

        loDA.SelectCommand.Parameters(0).Value = aiCatalogID
        loDA.SelectCommand.Parameters(1).Value = aiCategoryID

        Try
            loDA.Fill(m_oDS)
        Catch e As Exception
            m_oCn = Nothing
            loDA = Nothing
            lsRet = VSDShared.GetFailRetVal(VSDShared.GetMsg(e), 0, "F")
            Return VSDShared.Zip(lsRet, m_Gen)
        End Try

        ' The tables are renamed so GetXml writes <Obj> and <Atr> elements.
        m_oDS.Tables(0).TableName = "Obj"
        m_oDS.Tables(1).TableName = "Atr"

        ' N, V and T become XML attributes and OID is hidden, so a garment's id shows only through
        ' nesting and the synthetic ID attribute.
        m_oDS.Tables("Obj").Columns("N").ColumnMapping = MappingType.Attribute
        m_oDS.Tables("Obj").Columns("OID").ColumnMapping = MappingType.Hidden

        m_oDS.Tables("Atr").Columns("OID").ColumnMapping = MappingType.Hidden
        m_oDS.Tables("Atr").Columns("N").ColumnMapping = MappingType.Attribute
        m_oDS.Tables("Atr").Columns("V").ColumnMapping = MappingType.Attribute
        m_oDS.Tables("Atr").Columns("T").ColumnMapping = MappingType.Attribute

        Dim relGarAttr As DataRelation
        ' Adding the relation enforces its constraints on the loaded rows: each OID in Obj must be
        ' unique and each Atr row needs a matching Obj row, otherwise Relations.Add throws.
        relGarAttr = New DataRelation("ObjectsAttrs", m_oDS.Tables("Obj").Columns("OID"), m_oDS.Tables("Atr").Columns("OID"))


        ' Nested makes GetXml place each garment's Atr elements inside its Obj element.
        relGarAttr.Nested = True
        m_oDS.Relations.Add(relGarAttr)


        Dim bxh As New BwxHandler
        bxh.CreateBWXDoc()

        bxh.InsertSection("RetVal")
        bxh.InsertSecAttr("Sts", "O", "S")
        bxh.InsertSecAttr("Count", m_oDS.Tables(0).Rows.Count, "I")
        bxh.InsertSection("Results")
        ' The DataSet's XML becomes the inner content of the Results section.
        bxh.InsertSectionInnerXml(m_oDS.GetXml())

        lsRet = bxh.GetOuterXml()
        Return VSDShared.Zip(lsRet, m_Gen)

    End Function

#End Region

#Region "GetGarment"

    ''' <summary>
    ''' Decides whether the calling machine may use its local copy of a garment or must take the
    ''' data from the database, and can take the write lock. It registers a read action, checks
    ''' locks and time stamps, and returns a zipped reply. The reply is either a RetVal header alone
    ''' (Src L) or the header followed by the garment XML after UnPack.xsl (Src D). aiAction 1 asks
    ''' for the lock, and abGetFromDB True forces a database load.
    ''' </summary>
    Public Function GetGarment(ByVal aiUserID As Integer, ByVal aiGarmentID As Integer, ByVal aiAction As Integer, ByVal asMachineName As String, ByVal aiProcessID As Integer, ByVal abGetFromDB As Boolean) As Byte()

        Dim lsRet As String = Init()

        If lsRet <> "" Then
            Return VSDShared.Zip(VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1), m_Gen)
        End If

        WriteDBLogLine(eFuncNames.GetGarment, "----------- GetGarment(" & aiUserID & "," & aiGarmentID & ", " & aiAction & "," & asMachineName & ")")

        ' m_oCn stays open for the whole call: after the first commit, each _SetAction("N") below
        ' starts its own transaction on it.
        InitCmdsGetGar()

        Dim lsGarSts, lsGarSrc, lsGTMS, lsStsOnEntrance As String

        Dim lbReadSts, lbOpenLock, lbNewer As Boolean
        Dim loRowsReader As SqlDataReader

        '------------------------------

        Dim loTrans As SqlTransaction
        Try

            ' The connection is opened here and closed on each return path below.
            m_oCn.Open()
            ' RepeatableRead keeps the rows read by _SetAction stable until commit.
            loTrans = m_oCn.BeginTransaction(IsolationLevel.RepeatableRead, "SetAction")

            ' Registers this process as a reader. While another process is writing, _SetAction
            ' throws VSDException and sets lsStsOnEntrance to 'D'.
            _SetAction("R", aiGarmentID, aiUserID, asMachineName, aiProcessID, loTrans, lsStsOnEntrance)

        Catch leException As VSDException

            ' loTrans.Connection becomes Nothing once a transaction is committed or rolled back,
            ' so this test avoids a second rollback after _SetAction has rolled back. The same
            ' test guards rollbacks throughout the class.
            If Not loTrans.Connection Is Nothing Then

                loTrans.Rollback()
            End If

            m_oCn.Close()
            m_oCn = Nothing

            WriteDBLogLine(eFuncNames.GetGarment, leException.Message)

            ' A write in progress is reported with status 'D' and a retry message rather than as a
            ' plain failure.
            If lsStsOnEntrance = "D" Then 'garment updated - tell the application to try again
                lsGarSts = VSDShared.GetStsRetVal("Load garment was denied. Garment is currently being updated." & System.Environment.NewLine & "Please try again later.", lsStsOnEntrance)
                Return VSDShared.Zip(lsGarSts, m_Gen)
            End If

            lsGarSts = VSDShared.GetStsRetVal(leException.Message, lsStsOnEntrance)
            Return VSDShared.Zip(lsGarSts, m_Gen)

        Catch e As Exception
            ' Here loTrans may still be Nothing if opening the connection failed, hence the extra
            ' test.
            If Not loTrans Is Nothing AndAlso Not loTrans.Connection Is Nothing Then
                loTrans.Rollback()
            End If
            m_oCn.Close()
            m_oCn = Nothing

            WriteDBLogLine(eFuncNames.SetAction, "ERROR: " & VSDShared.GetMsg(e))
            lsGarSts = VSDShared.GetStsRetVal(VSDShared.GetMsg(e), lsStsOnEntrance)
            Return VSDShared.Zip(lsGarSts, m_Gen)

        End Try

        ' Only when the client may use local data: if the caller already holds the write lock on
        ' this machine, its local copy is taken as current.
        If abGetFromDB = False Then

            Try

                ' Runs inside the same transaction as the read registration.
                m_oCmdCheckLock.Transaction = loTrans
                m_oCmdCheckLock.Parameters("@GarmentID").Value = aiGarmentID
                m_oCmdCheckLock.Parameters("@UserID").Value = aiUserID
                m_oCmdCheckLock.Parameters("@MachineName").Value = asMachineName
                Dim loVal As Object
                loVal = m_oCmdCheckLock.ExecuteScalar()
                ' Not the caller's lock: go on to the optional lock request and the time check.
                If loVal Is Nothing Then
                    lbOpenLock = False
                    GoTo SKIP_LOCK
                End If

                lbOpenLock = True

                ' Records in GARMENTS_USE that this machine holds the garment as 'W', leaving its
                ' stored read time as it is.
                SetGarLocalUse(aiGarmentID, asMachineName, "L", "W", aiUserID, "", loTrans)

                WriteDBLogLine(eFuncNames.GetGarment, "----------- Return: 'GET_LOCAL', Sts:W (Garment Already locked)")
                ' Releases the read action inside the same transaction, so registration and
                ' release commit together.
                _SetAction("N", aiGarmentID, aiUserID, asMachineName, aiProcessID, loTrans, lsStsOnEntrance)

                loTrans.Commit()

                ' Header with Sts W, Src L and no time stamp, with OldSts W.
                lsGarSts = GetRetVal("W", "L", "", "W")
                m_oCn.Close()
                Return VSDShared.Zip(lsGarSts, m_Gen)

            Catch e As Exception
                If Not loTrans.Connection Is Nothing Then

                    loTrans.Rollback()
                End If

                WriteDBLogLine(eFuncNames.GetGarment, "ERROR While checking lock: " & VSDShared.GetMsg(e))
                lsGarSts = VSDShared.GetFailRetVal(VSDShared.GetMsg(e))
                m_oCn.Close()
                Return VSDShared.Zip(lsGarSts, m_Gen)

            End Try

        End If


SKIP_LOCK:

        ' aiAction 1 asks for the write lock. m_LockCmd takes it only from 'R', so not getting it
        ' raises no error here and shows up as STS 'D' or 'R' in the time check.
        If aiAction = 1 Then

            Try

                m_LockCmd.Transaction = loTrans
                m_LockCmd.Parameters("@UserID").Value = aiUserID
                m_LockCmd.Parameters("@MachineName").Value = asMachineName
                m_LockCmd.Parameters("@GarmentID").Value = aiGarmentID
                ' The affected row count is not checked; the time check below reports who holds
                ' the lock.
                m_LockCmd.ExecuteNonQuery()

            Catch e As Exception
                If Not loTrans.Connection Is Nothing Then

                    loTrans.Rollback()
                End If

                WriteDBLogLine(eFuncNames.GetGarment, "ERROR In lock garment. " & VSDShared.GetMsg(e))
                lsRet = VSDShared.GetFailRetVal(VSDShared.GetMsg(e))
                m_oCn.Close()
                Return VSDShared.Zip(lsRet, m_Gen)

            End Try
        End If

        ' Commits the read registration and any lock taken; everything after runs on separate
        ' connections or without an outer transaction.
        loTrans.Commit()
        ' With loTrans Nothing, each _SetAction("N") below begins and commits its own transaction
        ' on m_oCn.
        loTrans = Nothing

        '-----------------------------------

        Try

            m_CmdGetHeader.Parameters("@MachineName").Value = asMachineName
            m_CmdGetHeader.Parameters("@GarmentID").Value = aiGarmentID
            ' The header and time commands get fresh connections, so m_oCn stays free for
            ' _SetAction.
            m_CmdGetHeader.Connection = New SqlConnection(m_sConnStr)
            m_CmdGetHeader.Connection.Open()
            loRowsReader = m_CmdGetHeader.ExecuteReader()

            ' No GARMENTS_USE row for this machine: the placeholder stamp is compared and lsGarSrc
            ' stays Nothing, which never equals "R", so local use is ruled out below.
            If Not loRowsReader.HasRows Then
                lbReadSts = False

                lsGTMS = "01/01/1910"
            Else
                lbReadSts = True

                ' Reads the single row for this garment and machine: the lock status last recorded
                ' and the read time.
                loRowsReader.Read()
                lsGarSrc = loRowsReader.GetString(0)
                lsGTMS = loRowsReader.GetString(1) ' time stamp for compare
            End If

            loRowsReader.Close()
            m_CmdGetHeader.Connection.Close()


            m_CheckTimeCmd.Parameters("@UserID").Value = aiUserID
            m_CheckTimeCmd.Parameters("@MachineName").Value = asMachineName
            m_CheckTimeCmd.Parameters("@GarmentID").Value = aiGarmentID
            ' The local time string goes into the query as text and is cast to DATETIME there.
            m_CheckTimeCmd.Parameters("@LocalTimeStamp").Value = lsGTMS

            m_CheckTimeCmd.Connection = New SqlConnection(m_sConnStr)
            m_CheckTimeCmd.Connection.Open()
            loRowsReader = m_CheckTimeCmd.ExecuteReader()
            ' A garment without a GARMENTS_STS row gives no rows; the read action is released and
            ' a failure returned.
            If Not loRowsReader.HasRows Then
                loRowsReader.Close()
                m_CheckTimeCmd.Connection.Close()
                WriteDBLogLine(eFuncNames.GetGarment, "Check Time returned no answer.")
                _SetAction("N", aiGarmentID, aiUserID, asMachineName, aiProcessID, loTrans, lsStsOnEntrance)
                lsRet = VSDShared.GetFailRetVal("Check Time returned no answer.", 0)
                m_oCn.Close()
                Return VSDShared.Zip(lsRet, m_Gen)
            End If

            loRowsReader.Read()

            ' lsGTMS now holds the server's last update time, which is returned to the client and
            ' saved for this machine.
            lsGTMS = loRowsReader.GetString(0)
            lsGarSts = loRowsReader.GetString(1)
            ' NEWER arrives as an integer 0 or 1.
            lbNewer = loRowsReader.GetInt32(2) <> 0

            loRowsReader.Close()
            m_CheckTimeCmd.Connection.Close()

            ' 'D' means another user holds the write lock on this same machine; the read is
            ' refused with status 'D' after releasing the read action.
            If lsGarSts = "D" Then ' locked by another user on the same station
                WriteDBLogLine(eFuncNames.GetGarment, "Can't view garment. Garment is currently locked by another user on current station.")
                _SetAction("N", aiGarmentID, aiUserID, asMachineName, aiProcessID, loTrans, lsStsOnEntrance)
                lsRet = VSDShared.GetFailRetVal("Can't view garment. Garment is currently locked by another user on current station", 0, "D")
                m_oCn.Close()
                Return VSDShared.Zip(lsRet, m_Gen)
            End If

            ' Src L requires four things: no forced reload, no newer server update, 'R' as this
            ' machine's last recorded status, and the garment now 'R' or locked 'W' by a caller
            ' who asked for the lock. Example: this machine recorded a read at T, the server's
            ' last update is T and STS is 'R', giving L. If another machine saved after T, NEWER
            ' is 1 and the result is D.
            If abGetFromDB = True Then
                lsRet = "D"
            ElseIf lbNewer Then
                lsRet = "D"
            ElseIf lsGarSrc = "R" And (lsGarSts = "R" Or (aiAction = 1 And lsGarSts = "W")) Then
                lsRet = "L"
            Else
                lsRet = "D"
            End If

            If lsRet = "L" Then

                ' With Src L, SetGarLocalUse writes only for status 'W'; for 'R' GARMENTS_USE is
                ' left as it is.
                SetGarLocalUse(aiGarmentID, asMachineName, "L", lsGarSts, aiUserID, "", Nothing)
                WriteDBLogLine(eFuncNames.GetGarment, "----------- Return: 'GET_LOCAL' Sts:" & lsGarSts.Substring(0, 1))

                _SetAction("N", aiGarmentID, aiUserID, asMachineName, aiProcessID, loTrans, lsStsOnEntrance)
                ' Header with the current status, Src L and no time stamp; OldSts carries this
                ' machine's previously recorded status.
                lsGarSts = GetRetVal(lsGarSts.Substring(0, 1), "L", "", lsGarSrc)
                m_oCn.Close()
                Return VSDShared.Zip(lsGarSts, m_Gen)
            End If

        Catch e As Exception
            ' Any failure after the commit releases the read action and returns a failure reply.
            WriteDBLogLine(eFuncNames.GetGarment, "ERROR In Check Time. " & VSDShared.GetMsg(e))
            _SetAction("N", aiGarmentID, aiUserID, asMachineName, aiProcessID, loTrans, lsStsOnEntrance)
            lsGarSts = VSDShared.GetFailRetVal(VSDShared.GetMsg(e))
            m_oCn.Close()
            Return VSDShared.Zip(lsGarSts, m_Gen)

        End Try
        ' Only the database path reaches this point; the local path has returned.
        If Not m_oDS Is Nothing Then
            m_oDS.Dispose()
        End If

        m_oDS = New DataSet


        Try

            ' The three fills share m_oDS and name the tables Obj, Atr and Pdata that the
            ' relations below refer to.
            m_oDAObjects.SelectCommand.Parameters(0).Value = aiGarmentID
            m_oDAObjects.Fill(m_oDS, "Obj")

            m_oDAAttrs.SelectCommand.Parameters(0).Value = aiGarmentID
            m_oDAAttrs.Fill(m_oDS, "Atr")

            m_oDAPacked.SelectCommand.Parameters(0).Value = aiGarmentID
            m_oDAPacked.Fill(m_oDS, "Pdata")

        Catch e As Exception
            WriteDBLogLine(eFuncNames.GetGarment, "ERROR In Getting garment data. " & VSDShared.GetMsg(e))
            _SetAction("N", aiGarmentID, aiUserID, asMachineName, aiProcessID, loTrans, lsStsOnEntrance)
            lsGarSts = VSDShared.GetFailRetVal(VSDShared.GetMsg(e))
            m_oCn.Close()
            Return VSDShared.Zip(lsGarSts, m_Gen)
        End Try

        Dim relObjAttr, relObjPacked, relObjHier As DataRelation

        ' Attributes are nested under their object by object id.
        relObjAttr = New DataRelation("ObjectsAttrs", m_oDS.Tables("Obj").Columns("ID"), m_oDS.Tables("Atr").Columns("OID"))
        relObjAttr.Nested = True
        m_oDS.Relations.Add(relObjAttr)

        ' Packed data is nested under its object the same way.
        relObjPacked = New DataRelation("ObjectsPacked", m_oDS.Tables("Obj").Columns("ID"), m_oDS.Tables("Pdata").Columns("OID"))
        relObjPacked.Nested = True
        m_oDS.Relations.Add(relObjPacked)

        ' Objects are nested under their parent object. Root objects have a NULL PID and appear at
        ' the top level.
        relObjHier = New DataRelation("ObjHier", m_oDS.Tables("Obj").Columns("ID"), m_oDS.Tables("Obj").Columns("PID"))
        relObjHier.Nested = True
        m_oDS.Relations.Add(relObjHier)

        ' Names and indexes become attributes, and ids are hidden, so the tree shape alone carries
        ' the structure.
        m_oDS.Tables("Obj").Columns("N").ColumnMapping = MappingType.Attribute
        m_oDS.Tables("Obj").Columns("IX").ColumnMapping = MappingType.Attribute
        m_oDS.Tables("Obj").Columns("ID").ColumnMapping = MappingType.Hidden
        m_oDS.Tables("Obj").Columns("PID").ColumnMapping = MappingType.Hidden

        m_oDS.Tables("Atr").Columns("OID").ColumnMapping = MappingType.Hidden
        m_oDS.Tables("Atr").Columns("N").ColumnMapping = MappingType.Attribute
        m_oDS.Tables("Atr").Columns("IX").ColumnMapping = MappingType.Attribute
        m_oDS.Tables("Atr").Columns("V").ColumnMapping = MappingType.Attribute
        m_oDS.Tables("Atr").Columns("T").ColumnMapping = MappingType.Attribute

        m_oDS.Tables("Pdata").Columns("OID").ColumnMapping = MappingType.Hidden
        ' The packed text becomes the content of the Pdata element itself.
        m_oDS.Tables("Pdata").Columns("PDATA").ColumnMapping = MappingType.SimpleContent

        ' Sets the root element name of GetXml to BW_XML.
        m_oDS.DataSetName = "BW_XML"

        Dim docNew As New XmlDocument
        Dim nNode As XmlNode

        ' The DataSet's XML is reloaded as an XmlDocument so the root attribute can be removed
        ' before the transform.
        docNew.LoadXml(m_oDS.GetXml())

        nNode = docNew.FirstChild

        ' Drops the xmlns:xsi attribute from the root element before the stylesheet runs.
        nNode.Attributes.Remove(nNode.Attributes("xmlns:xsi"))


        Dim xslt As New XslTransform
        Dim sw As New StringWriter

        ' The stylesheet is loaded from the assembly's folder on every call.
        xslt.Load(m_sUnPackXSLName)
        xslt.Transform(docNew, Nothing, sw, Nothing)

        WriteDBLogLine(eFuncNames.GetGarment, "----------- Return: Garment Data. Sts:" & lsGarSts.Substring(0, 1))

        ' Records the server time stamp against this machine with status lsGarSts, so a later call
        ' with no update in between sees NEWER 0 and can return Src L.
        SetGarLocalUse(aiGarmentID, asMachineName, lsRet, lsGarSts, aiUserID, lsGTMS, Nothing)

        ' Header with Src D and the time stamp, followed directly by the transformed XML in one
        ' string.
        lsRet = GetRetVal(lsGarSts.Substring(0, 1), "D", lsGTMS, lsGarSrc) & sw.ToString()

        m_oCn.Close()
        Return VSDShared.Zip(lsRet, m_Gen)

    End Function

#End Region

#Region "SetGarLocalUse"

    ''' <summary>
    ''' Upserts this machine's GARMENTS_USE row: an update, then an insert when no row exists. Src
    ''' "L" with a status other than 'W' writes nothing. Src "L" with 'W' sets status and user but
    ''' keeps the stored read time, and a new row gets the placeholder date. Any other Src also
    ''' stores asLastTime as the read time. It runs on m_oCn, which must be open, inside aTrans when
    ''' one is given, returns "OK", and errors surface as exceptions.
    ''' </summary>
    Private Function SetGarLocalUse(ByVal aiGarmentID As Integer, ByVal asMachineName As String, ByVal asGarmentSrc As String, ByVal asGarmentSts As String, ByVal aiUserID As Integer, ByVal asLastTime As String, ByRef aTrans As SqlTransaction) As String

        Dim lsSQL As String
        Dim lsTime As String

        ' "L" means the caller kept its local copy.
        If asGarmentSrc = "L" Then

            If asGarmentSts = "W" Then

                lsTime = ""
                ' The placeholder is used only when a new row has to be inserted.
                asLastTime = "01/01/1910"
            Else
                Return "OK"
            End If

        Else        ' from DB
            lsTime = " , LAST_READ_TIME = @Time"

        End If

        ' The update and the conditional insert run in one batch, so either path leaves one row
        ' for the garment and machine.
        lsSQL = "UPDATE GARMENTS_USE SET GB_LOCK_STS = @Sts, USER_ID = @UserID" & lsTime & _
                    " WHERE GARMENT_ID = @GarmentID AND MACHINE_NAME = @MachineName;" & _
                    "INSERT INTO GARMENTS_USE(GARMENT_ID, MACHINE_NAME, USER_ID, GB_LOCK_STS, LAST_READ_TIME)" & _
                    " SELECT @GarmentID,@MachineName,@UserID,@Sts,@Time" & _
                    " WHERE NOT EXISTS (SELECT 1 FROM GARMENTS_USE WHERE GARMENT_ID = @GarmentID AND MACHINE_NAME = @MachineName)"

        Dim loCmdSetGarLocalUse As SqlCommand

        loCmdSetGarLocalUse = New SqlCommand(lsSQL, m_oCn)

        loCmdSetGarLocalUse.Parameters.Add("@Sts", SqlDbType.Char, 1)
        loCmdSetGarLocalUse.Parameters.Add("@UserID", SqlDbType.Int, 4)
        loCmdSetGarLocalUse.Parameters.Add("@Time", SqlDbType.VarChar)
        loCmdSetGarLocalUse.Parameters.Add("@GarmentID", SqlDbType.Int, 4)
        loCmdSetGarLocalUse.Parameters.Add("@MachineName", SqlDbType.VarChar, 256)

        loCmdSetGarLocalUse.Parameters("@Sts").Value = asGarmentSts
        loCmdSetGarLocalUse.Parameters("@UserID").Value = aiUserID
        loCmdSetGarLocalUse.Parameters("@Time").Value = asLastTime
        loCmdSetGarLocalUse.Parameters("@GarmentID").Value = aiGarmentID
        loCmdSetGarLocalUse.Parameters("@MachineName").Value = asMachineName

        '----------------------------------------


        If Not aTrans Is Nothing Then
            ' With a transaction on m_oCn the command must join it; without one it runs on its
            ' own.
            loCmdSetGarLocalUse.Transaction = aTrans
        End If

        loCmdSetGarLocalUse.ExecuteNonQuery()

        Return "OK"

    End Function

#End Region

    ''' <summary>
    ''' Lists index, message, line, source and procedure for each SqlError. With an empty collection
    ''' the result is Nothing, since sMsg is never assigned.
    ''' </summary>
    Public Function GetErrorsMsg(ByVal e As SqlException) As String

        Dim sMsg As String
        Dim i As Integer
        For i = 0 To e.Errors.Count - 1
            sMsg = sMsg & _
            "Index #" & i & vbCrLf & _
            "Message: " & e.Errors(i).Message & vbCrLf & _
            "LineNumber: " & e.Errors(i).LineNumber & vbCrLf & _
            "Source: " & e.Errors(i).Source & vbCrLf & _
            "Procedure: " & e.Errors(i).Procedure & vbCrLf
        Next i

        Return sMsg

    End Function


#Region " GetBinFileNames "

    ''' <summary>
    ''' Returns zipped XML &lt;FILES&gt; listing the garment's referenced image files. Files found
    ''' in the Images folder get FE 1 and MTIME in ticks, the others 0. A failure returns "FAIL: "
    ''' and the message, also zipped.
    ''' </summary>
    Public Function GetBinFileNames(ByVal aiGarmentID As Integer) As Byte()

        Dim lsRet As String = Init()

        If lsRet <> "" Then
            Return VSDShared.Zip(VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1), m_Gen)
        End If

        Dim loDS As New DataSet
        Dim lsFile As String
        Dim lsFolder As String
        Try

            InitCmdsGetBinFiles()

            Dim loTable As New DataTable("FILE")

            Dim loCol As New DataColumn("N", System.Type.GetType("System.String"))
            loCol.ColumnMapping = MappingType.Attribute
            ' Because N is unique, two attributes pointing at the same file name make Fill throw,
            ' which lands in the catch below.
            loCol.Unique = True

            loTable.Columns.Add(loCol)

            loCol = New DataColumn("MTIME", System.Type.GetType("System.Int64"))
            loCol.ColumnMapping = MappingType.Attribute
            loTable.Columns.Add(loCol)

            loCol = New DataColumn("FE", System.Type.GetType("System.Byte"))
            loCol.ColumnMapping = MappingType.Attribute
            loTable.Columns.Add(loCol)

            loDS.Tables.Add(loTable)

            m_oDAFiles.SelectCommand.Parameters(0).Value = aiGarmentID

            ' Fill maps the query columns N, MTIME and FE onto the three columns defined above by
            ' name.
            m_oDAFiles.Fill(loTable)

            lsFolder = m_sRootDir & "\Garments\" & aiGarmentID & "\Images"

            ' Without the folder every row keeps FE 0 and MTIME 0.
            If Directory.Exists(lsFolder) = True Then

                Dim loRow As DataRow

                For Each loRow In loTable.Rows
                    ' Names are upper-cased by the query, so the lookup relies on Windows file
                    ' names ignoring case.
                    lsFile = lsFolder & "\" & CStr(loRow.Item("N"))
                    If File.Exists(lsFile) = True Then
                        ' MTIME is the ticks of the file's last write time, the same measure
                        ' WriteImgFile returns, so client and server values compare directly.
                        loRow.Item("MTIME") = File.GetLastWriteTime(lsFile).Ticks
                        loRow.Item("FE") = 1
                    End If
                Next

            End If

            ' Sets the root element of GetXml to <FILES>, with one <FILE> element per row.
            loDS.DataSetName = "FILES"

            lsRet = loDS.GetXml()

            Return VSDShared.Zip(lsRet, m_Gen)

        Catch e As Exception
            ' This failure reply is a plain text prefix rather than the VSDShared failure format
            ' the other methods use.
            lsRet = "FAIL: " & VSDShared.GetMsg(e)
            Return VSDShared.Zip(lsRet, m_Gen)
        End Try

    End Function


#End Region

#Region " ReadImgFile "

    ''' <summary>
    ''' Returns the zipped bytes of one image file of the garment, or Nothing on any failure,
    ''' including a name that resolves outside the Images folder. Unlike most methods it returns no
    ''' status XML; failures are only logged.
    ''' </summary>
    Public Function ReadImgFile(ByVal aiGarmentID As Integer, ByVal asFileName As String) As Byte()

        Dim lsFileName, lsRet As String

        lsRet = Init()

        If lsRet <> "" Then
            lsRet = VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)

            Return VSDShared.Zip(lsRet, m_Gen)
        End If


        lsFileName = m_sRootDir & "\Garments\" & aiGarmentID & "\Images\" & asFileName
        Dim loBuf As Byte()

        Try

            ' Names such as "..\x.jpg" resolve outside the Images folder and are refused before
            ' any file access.
            If Not IsInFolder(m_sRootDir & "\Garments\" & aiGarmentID & "\Images", lsFileName) Then
                Throw New Exception("Invalid file name: " & asFileName)
            End If

            ' ReadAndZip fills loBuf and reports "OK" on success; any other text is logged and
            ' Nothing is returned.
            lsRet = VSDShared.ReadAndZip(lsFileName, loBuf)

            If lsRet <> "OK" Then
                WriteDBLogLine(eFuncNames.ReadImgFile, "ERROR in REadAndZip: " & lsRet)
                Return Nothing
            End If

        Catch e As Exception
            WriteDBLogLine(eFuncNames.ReadImgFile, "ERROR in ReadImgFile(" & aiGarmentID & ", " & asFileName & "). " & VSDShared.GetMsg(e))
            Return Nothing
        End Try

        Return loBuf

    End Function

#End Region

#Region " WriteImgFile "

    ''' <summary>
    ''' Unzips the data into the garment's Images folder and returns Sts O with the file's new MTIME
    ''' in ticks, or a failure reply.
    ''' </summary>
    Public Function WriteImgFile(ByVal aiGarmentID As Integer, ByVal asFileName As String, ByRef aZipedFileData() As Byte) As String

        Dim lsFileName, lsRet As String

        lsRet = Init()

        If lsRet <> "" Then
            lsRet = VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)

            Return lsRet
        End If

        lsFileName = m_sRootDir & "\Garments\" & aiGarmentID & "\Images\" & asFileName

        Try

            If Not IsInFolder(m_sRootDir & "\Garments\" & aiGarmentID & "\Images", lsFileName) Then
                Throw New Exception("Invalid file name: " & asFileName)
            End If

            ' Text other than "OK" from UnzipAndWrite becomes a failure reply with code 1.
            lsRet = VSDShared.UnzipAndWrite(aZipedFileData, lsFileName)

            If lsRet <> "OK" Then
                WriteDBLogLine(eFuncNames.WriteImgFile, lsRet)
                Return VSDShared.GetFailRetVal(lsRet, 1)
            End If

        Catch e As Exception
            WriteDBLogLine(eFuncNames.WriteImgFile, "ERROR in WriteImgFile(" & aiGarmentID & ", " & asFileName & "): " & VSDShared.GetMsg(e))
            Return VSDShared.GetFailRetVal(VSDShared.GetMsg(e))
        End Try

        Dim saRet() As String = New String() {"Sts", "MTIME"}
        ' MTIME is read after the write, so it reflects the file just written.
        Dim saVal() As String = New String() {"O", CStr(File.GetLastWriteTime(lsFileName).Ticks)}
        Dim saTyp() As String = New String() {"S", "L"}

        Return VSDShared.GetRetVal(1, saRet, saVal, saTyp)

    End Function

    ' True when asFile resolves to a location inside asFolder
    Private Function IsInFolder(ByVal asFolder As String, ByVal asFile As String) As Boolean
        ' Both paths are resolved with GetFullPath, so ".." segments are applied before comparing,
        ' and the base gets exactly one trailing separator. Example: folder ...\7\Images and file
        ' ...\7\Images\..\..\8\a.jpg resolve to ...\8\a.jpg, which is refused. The separator also
        ' keeps ...\7\Images2\a.jpg out, and the comparison ignores case.
        Dim lsBase As String = Path.GetFullPath(asFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim lsFull As String = Path.GetFullPath(asFile)
        Return lsFull.StartsWith(lsBase, StringComparison.OrdinalIgnoreCase)
    End Function

#End Region

#Region "StartGarmentFilesUpload"
    ''' <summary>
    ''' Makes sure the garment's Images folder exists before files are uploaded; an existing folder
    ''' is left as it is.
    ''' </summary>
    Public Function StartGarmentFilesUpload(ByVal aiGarmentID As Integer) As String
        Dim lsPath As String

        Dim lsRet As String = Init()

        If lsRet <> "" Then
            Return VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)
        End If

        lsPath = m_sRootDir & "\Garments\" & aiGarmentID & "\Images"

        ' CreateDirectory also creates the missing Garments and garment folders above Images.
        If Not Directory.Exists(lsPath) Then
            Try
                Directory.CreateDirectory(lsPath)
            Catch e As System.IO.IOException
                WriteDBLogLine(eFuncNames.StartGarmentFilesUpload, "Error in creating directory for garment " & aiGarmentID & ". IOException: " & VSDShared.GetMsg(e))
                Return VSDShared.GetFailRetVal("Error in creating directory for garment " & aiGarmentID & ". IOException: " & VSDShared.GetMsg(e))
            Catch e As System.UnauthorizedAccessException
                WriteDBLogLine(eFuncNames.StartGarmentFilesUpload, "Error in creating directory for garment " & aiGarmentID & ". UnauthorizedAccessException: " & VSDShared.GetMsg(e))
                Return VSDShared.GetFailRetVal("Error in creating directory for garment " & aiGarmentID & ". UnauthorizedAccessException: " & VSDShared.GetMsg(e))
            Catch e As Exception
                WriteDBLogLine(eFuncNames.StartGarmentFilesUpload, "Error in creating directory for garment " & aiGarmentID & ". " & VSDShared.GetMsg(e))
                Return VSDShared.GetFailRetVal("Error in creating directory for garment " & aiGarmentID & ". " & VSDShared.GetMsg(e))
            End Try
        End If

        ' Sts O with an empty message.
        Return VSDShared.GetStsRetVal("", "O")
    End Function

#End Region


#Region "GetMachineName"
    ''' <summary>
    ''' Returns the name of the machine this code runs on, not the caller's.
    ''' </summary>
    Public Function GetMachineName() As String

        Return Environment.MachineName

    End Function

#End Region


#Region "GetDBName"
    ''' <summary>
    ''' Returns "server.database" after Init, or a failure reply when Init fails.
    ''' </summary>
    Public Function GetDBName() As String

        Dim lsRet As String = Init()

        If lsRet <> "" Then
            lsRet = VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)
            Return lsRet
        End If

        Return m_sDBName
    End Function

#End Region

    ''' <summary>
    ''' Builds the RetVal object GetGarment sends: Sts, Src ("L" for a local result, "D" when data
    ''' follows), the GTMS time stamp and OldSts. It is wrapped in BW_XML unless abFull is False,
    ''' and the values are inserted as given.
    ''' </summary>
    Private Function GetRetVal(ByVal asSts As String, ByVal asSrc As String, ByVal asTime As String, ByVal asOldSts As String, Optional ByVal abFull As Boolean = True) As String
        Dim szRet As String

        szRet = "<Obj N=""RetVal""><Atr N=""Sts"" V=""" & asSts & _
                """/><Atr N=""Src"" V=""" & asSrc & _
                """/><Atr N=""GTMS"" V=""" & asTime & _
                """/><Atr N=""OldSts"" V=""" & asOldSts & _
                """/></Obj>"

        ' GetGarment always uses the wrapped form.
        If abFull Then
            Return "<BW_XML>" & szRet & "</BW_XML>"
        End If

        Return szRet

    End Function


#Region " GetUserID "

    ''' <summary>
    ''' Checks a user name and password against USERS. A match returns Sts O with UserID and
    ''' UserType. An unknown name returns Sts D with UserID -1, and a wrong password Sts D with
    ''' UserID -2.
    ''' </summary>
    Public Function GetUserID(ByVal asUserName As String, ByVal asUserPass As String) As String

        Dim lsRet As String = Init()

        If lsRet <> "" Then
            Return VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)
        End If

        Dim loCrypt As New Encryptor

        m_oCn = New SqlConnection(m_sConnStr)
        m_Gen.WriteLogLine("Conn String (GetUserID): " & GetLogConnStr())

        ' The name is passed as a parameter; at most the first matching row is read.
        Dim lsSQL As String = "SELECT USER_ID, USER_PASS, USER_TYPE FROM USERS WHERE USER_NAME = @Name"

        Dim loCmd As New SqlCommand(lsSQL, m_oCn)

        loCmd.Parameters.Add("@Name", SqlDbType.VarChar, 50)

        loCmd.Parameters("@Name").Value = asUserName

        Dim lsMsg, lsSts, lsPass As String
        Dim liID, liUserType As Integer
        Dim loRdr As SqlDataReader

        liUserType = 0

        Try

            loCmd.Connection.Open()
            loRdr = loCmd.ExecuteReader()

            ' No row for the name: UserType stays 0.
            If loRdr.HasRows = False Then
                lsSts = "D"
                lsMsg = "Wrong user name"
                liID = -1
            Else
                loRdr.Read()
                liID = loRdr.GetInt32(0)
                ' The stored password is decrypted and trimmed before an exact, case-sensitive
                ' comparison. AddUser stores a blank password as three spaces, which trims back to
                ' "" and so matches an empty password.
                lsPass = Trim(loCrypt.Decrypt(loRdr.GetString(1)))
                liUserType = CInt(loRdr.Item(2))

                If lsPass = asUserPass Then
                    lsSts = "O"
                    lsMsg = ""
                Else
                    lsSts = "D"
                    lsMsg = "Wrong password"
                    ' -2 tells a wrong password apart from an unknown name (-1).
                    liID = -2
                End If
            End If

            loRdr.Close()
            loCmd.Connection.Close()

        Catch e As Exception
            m_oCn = Nothing
            Return VSDShared.GetFailRetVal(VSDShared.GetMsg(e))
        End Try

        Dim saRet() As String = New String() {"Sts", "Msg", "UserID", "UserType"}
        Dim saVal() As String = New String() {lsSts, lsMsg, CStr(liID), CStr(liUserType)}
        Dim saTyp() As String = New String() {"S", "S", "I", "I"}

        Return VSDShared.GetRetVal(3, saRet, saVal, saTyp)

    End Function
#End Region

#Region " AddCategory "

    ''' <summary>
    ''' Adds a category under aiParentCategory, or at root level when it is -1, unless a sibling
    ''' with the same name exists. Returns Sts O with the new CatID, or Sts D with the existing
    ''' CatID.
    ''' </summary>
    Public Function AddCategory(ByVal aiUserID As Integer, ByVal aiCatalogID As Integer, ByVal aiParentCategory As Integer, ByVal asNewName As String, ByVal asNewDesc As String) As String

        Dim lsCheckSql, lsSQL As String
        Dim loCmdCheck As SqlCommand

        Dim lsRet As String = Init()

        If lsRet <> "" Then
            Return VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)
        End If
        m_oCn = New SqlConnection(m_sConnStr)

        ' A parent of -1 matches rows with a NULL parent, so duplicates among root categories are
        ' found too.
        lsCheckSql = " SELECT CATEGORY_ID FROM CATEGORIES WHERE CATALOG_ID = @Catalog" & _
        " AND (CATEGORY_PARENT_ID = @ParentID OR (CATEGORY_PARENT_ID IS NULL AND @ParentID = -1))" & _
        " AND CATEGORY_NAME = @Name"

        loCmdCheck = New SqlCommand(lsCheckSql, m_oCn)

        loCmdCheck.Parameters.Add("@Catalog", SqlDbType.Int, 4)
        loCmdCheck.Parameters.Add("@ParentID", SqlDbType.Int, 4)
        loCmdCheck.Parameters.Add("@Name", SqlDbType.VarChar, 50)

        loCmdCheck.Parameters("@Catalog").Value = aiCatalogID
        loCmdCheck.Parameters("@Name").Value = asNewName
        loCmdCheck.Parameters("@ParentID").Value = aiParentCategory
        '----------------------

        lsSQL = "INSERT INTO CATEGORIES(CATALOG_ID, CATEGORY_NAME, CATEGORY_PARENT_ID,SYS_USER_ID,CATEGORY_DESC)" & _
             " VALUES(@Catalog, @Name, @ParentID, @UserID, @Desc);" & _
             " SELECT CATEGORY_ID FROM CATEGORIES WHERE CATALOG_ID = @Catalog AND CATEGORY_ID = @@IDENTITY"

        ' The new id is read back with @@IDENTITY in the same batch and returned as CatID.
        Dim loCmd As New SqlCommand(lsSQL, m_oCn)

        loCmd.Parameters.Add("@Catalog", SqlDbType.Int, 4)
        loCmd.Parameters.Add("@Name", SqlDbType.VarChar, 50)
        loCmd.Parameters.Add("@ParentID", SqlDbType.Int, 4)
        loCmd.Parameters.Add("@UserID", SqlDbType.Int, 4)
        loCmd.Parameters.Add("@Desc", SqlDbType.VarChar, 256)

        loCmd.Parameters("@Catalog").Value = aiCatalogID
        loCmd.Parameters("@Name").Value = asNewName

        ' -1 is stored as a NULL parent, the same form GetCategoriesList uses for root categories.
        If aiParentCategory <> -1 Then
            loCmd.Parameters("@ParentID").Value = aiParentCategory
        Else
            loCmd.Parameters("@ParentID").Value = DBNull.Value
        End If

        loCmd.Parameters("@UserID").Value = aiUserID
        loCmd.Parameters("@Desc").Value = asNewDesc

        Dim loRetVal As Object
        Try

            m_oCn.Open()
            loRetVal = loCmdCheck.ExecuteScalar()
            m_oCn.Close()

            ' A duplicate found: returns Sts D with the existing id and inserts nothing.
            If Not loRetVal Is Nothing Then

                Dim saRet() As String = New String() {"Sts", "Msg", "CatID"}
                Dim saVal() As String = New String() {"D", "Category already exists.", CStr(loRetVal)}
                Dim saTyp() As String = New String() {"S", "S", "I"}

                Return VSDShared.GetRetVal(2, saRet, saVal, saTyp)
            End If

            m_oCn.Open()
            loRetVal = loCmd.ExecuteScalar()
            m_oCn.Close()

        Catch e As Exception

            m_oCn = Nothing
            Return VSDShared.GetFailRetVal(VSDShared.GetMsg(e))

        End Try

        Dim saRet2() As String = New String() {"Sts", "CatID"}
        Dim saVal2() As String = New String() {"O", CStr(loRetVal)}
        Dim saTyp2() As String = New String() {"S", "I"}

        Return VSDShared.GetRetVal(1, saRet2, saVal2, saTyp2)

    End Function

#End Region

#Region " EditCategory "

    ''' <summary>
    ''' Renames and redescribes a category unless another category with the same parent in the
    ''' catalog already has the new name; Sts D returns that sibling's id.
    ''' </summary>
    Public Function EditCategory(ByVal aiUserID As Integer, ByVal aiCatalogID As Integer, ByVal aiCategoryID As Integer, ByVal asNewName As String, ByVal asNewDesc As String) As String

        Dim lsCheckSql, lsSQL As String
        Dim loCmdCheck As SqlCommand

        Dim lsRet As String = Init()

        If lsRet <> "" Then
            Return VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)
        End If

        m_oCn = New SqlConnection(m_sConnStr)

        ' Parents are compared through COALESCE(-1) so root categories count as siblings of each
        ' other, and the category itself is excluded, so saving an unchanged name passes. An
        ' unknown category id also passes; the update then changes no row and the call still
        ' reports O.
        lsCheckSql = "SELECT CATEGORY_ID FROM CATEGORIES WHERE CATALOG_ID = @Catalog" & _
                     "   AND COALESCE(CATEGORY_PARENT_ID, -1) =" & _
                     "        (SELECT COALESCE(CATEGORY_PARENT_ID, -1)" & _
                     "        FROM CATEGORIES" & _
                     "       WHERE CATALOG_ID = @Catalog" & _
                     "         AND CATEGORY_ID = @CategoryID)" & _
                     "   AND CATEGORY_NAME = @Name" & _
                     "   AND CATEGORY_ID <> @CategoryID"

        loCmdCheck = New SqlCommand(lsCheckSql, m_oCn)
        loCmdCheck.Parameters.Add("@Catalog", SqlDbType.Int, 4)
        loCmdCheck.Parameters.Add("@CategoryID", SqlDbType.Int, 4)
        loCmdCheck.Parameters.Add("@Name", SqlDbType.VarChar, 50)

        loCmdCheck.Parameters("@Catalog").Value = aiCatalogID
        loCmdCheck.Parameters("@Name").Value = asNewName
        loCmdCheck.Parameters("@CategoryID").Value = aiCategoryID
        '------------------------------------

        lsSQL = "UPDATE CATEGORIES " & _
                "SET CATEGORY_NAME = @Name, " & _
                "CATEGORY_DESC = @Desc," & _
                "SYS_USER_ID = @UserID, " & _
                "SYS_UPDATE_DATE=(convert(varchar,getdate(),106)) " & _
                "WHERE CATALOG_ID = @Catalog AND CATEGORY_ID = @CatID"

        Dim loCmd As New SqlCommand(lsSQL, m_oCn)

        loCmd.Parameters.Add("@Name", SqlDbType.VarChar, 50)
        loCmd.Parameters.Add("@Catalog", SqlDbType.Int, 4)
        loCmd.Parameters.Add("@CatID", SqlDbType.Int, 4)
        loCmd.Parameters.Add("@UserID", SqlDbType.Int, 4)
        loCmd.Parameters.Add("@Desc", SqlDbType.VarChar, 256)

        ' Parameters are set by position, in the order they were added above.
        loCmd.Parameters(0).Value = asNewName
        loCmd.Parameters(1).Value = aiCatalogID
        loCmd.Parameters(2).Value = aiCategoryID
        loCmd.Parameters(3).Value = aiUserID
        loCmd.Parameters(4).Value = asNewDesc
        '-------------------------------------

        Dim loRetVal As Object
        Try

            m_oCn.Open()
            loRetVal = loCmdCheck.ExecuteScalar()
            m_oCn.Close()

            ' A clash returns Sts D and leaves the category unchanged.
            If Not loRetVal Is Nothing Then

                Dim saRet() As String = New String() {"Sts", "Msg", "CatID"}
                Dim saVal() As String = New String() {"D", "Category already exists.", CStr(loRetVal)}
                Dim saTyp() As String = New String() {"S", "S", "I"}

                Return VSDShared.GetRetVal(2, saRet, saVal, saTyp)
            End If

            m_oCn.Open()
            loCmd.ExecuteNonQuery()
            m_oCn.Close()

        Catch e As Exception

            m_oCn = Nothing
            Return VSDShared.GetFailRetVal(VSDShared.GetMsg(e))
        End Try

        Return VSDShared.GetStsRetVal("", "O")

    End Function

#End Region

#Region " DelCategory "

    ''' <summary>
    ''' Deletes a category only when it has no child categories and no in-use garments with it as
    ''' main category.
    ''' </summary>
    Public Function DelCategory(ByVal aiUserID As Integer, ByVal aiCatalogID As Integer, ByVal aiCategoryID As Integer) As String

        Dim lsSQL As String
        Dim loCmd As SqlCommand

        Dim lsRet As String = Init()

        If lsRet <> "" Then
            Return VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)
        End If

        m_oCn = New SqlConnection(m_sConnStr)

        ' One conditional DELETE does both checks, so an unknown id, child categories and in-use
        ' garments all leave zero affected rows.
        lsSQL = "DELETE CATEGORIES WHERE CATALOG_ID = @Catalog AND " & _
                "CATEGORY_ID = @CatID AND " & _
                "NOT EXISTS (SELECT 1 FROM CATEGORIES WHERE CATEGORY_PARENT_ID = @CatID AND CATALOG_ID = @Catalog)" & _
                   " AND NOT EXISTS (SELECT 1 FROM GARMENTS WHERE MAIN_CATEGORY = @CatID AND EXT_CATALOG_ID = @Catalog AND IN_USE = 1)"

        loCmd = New SqlCommand(lsSQL, m_oCn)

        loCmd.Parameters.Add("@Catalog", SqlDbType.Int, 4)
        loCmd.Parameters.Add("@CatID", SqlDbType.Int, 4)

        loCmd.Parameters(0).Value = aiCatalogID
        loCmd.Parameters(1).Value = aiCategoryID

        Try

            m_oCn.Open()

            ' Zero rows is reported as Sts D with the children-or-garments message.
            If loCmd.ExecuteNonQuery() < 1 Then
                m_oCn.Close()
                Return VSDShared.GetFailRetVal("Category cannot be deleted because it has child categories or garments.", 0, "D")
            End If

            m_oCn.Close()
            Return VSDShared.GetStsRetVal("", "O")
        Catch e As Exception
            m_oCn = Nothing
            Return VSDShared.GetFailRetVal(VSDShared.GetMsg(e))
        End Try

    End Function


#End Region

#Region " GetNewGarmentID "

    ''' <summary>
    ''' Creates a garment stamped with the current catalog, makes the new id its own external id and
    ''' creates its status row locked 'W' by the caller. It must run on the open m_oCn inside
    ''' aTrans, which InitCmdsForNewID keeps.
    ''' </summary>
    Private Function _GetNewGarmentID(ByVal aiUserID As Integer, ByVal asMachineName As String, ByVal aiProcessID As Integer, ByRef aTrans As SqlTransaction) As Integer

        Dim liID As Integer


        ' Rebuilds both commands on the current m_oCn each call.
        InitCmdsForNewID()

        m_oCmdNewID.Parameters(0).Value = aiUserID
        m_oCmdNewID.Transaction = aTrans

        ' The batch ends with SELECT @@IDENTITY, so the scalar is the new garment id.
        liID = CInt(m_oCmdNewID.ExecuteScalar())

        m_oCmdNewID2.Transaction = aTrans
        m_oCmdNewID2.Parameters("@UserID").Value = aiUserID
        m_oCmdNewID2.Parameters("@NewID").Value = liID
        m_oCmdNewID2.Parameters("@MachineName").Value = asMachineName

        ' Completes the garment in the same transaction, so a failure leaves neither row behind
        ' once the caller rolls back.
        m_oCmdNewID2.ExecuteNonQuery()

        Return liID

    End Function

    ''' <summary>
    ''' Wraps _GetNewGarmentID in a transaction of its own and returns Sts O with IDinDB; the new
    ''' garment starts locked 'W' by the caller on asMachineName.
    ''' </summary>
    Public Function GetNewGarmentID(ByVal aiUserID As Integer, ByVal asMachineName As String, ByVal aiProcessID As Integer) As String

        Dim loTrans As SqlTransaction
        Dim lsRet As String
        Dim liID As Integer

        lsRet = Init()

        If lsRet <> "" Then
            Return VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)
        End If

        WriteDBLogLine(eFuncNames.GetNewGarmentID, "----------- GetNewGarmentID(" & aiUserID & ")")

        Try

            m_oCn = New SqlConnection(m_sConnStr)

            m_oCn.Open()

            ' The named transaction uses the default isolation level.
            loTrans = m_oCn.BeginTransaction("NewID")
            liID = _GetNewGarmentID(aiUserID, asMachineName, aiProcessID, loTrans)
            loTrans.Commit()

            m_oCn.Close()

        Catch ve As VSDException
            If Not loTrans.Connection Is Nothing Then
                loTrans.Rollback()
            End If

            m_oCn = Nothing
            WriteDBLogLine(eFuncNames.GetNewGarmentID, "ERROR: " & ve.Message)
            Return VSDShared.GetFailRetVal(ve.Message)
        Catch e As Exception

            If Not loTrans Is Nothing AndAlso Not loTrans.Connection Is Nothing Then
                loTrans.Rollback()
            End If

            m_oCn = Nothing

            WriteDBLogLine(eFuncNames.GetNewGarmentID, "ERROR: " & VSDShared.GetMsg(e))

            Return VSDShared.GetFailRetVal(VSDShared.GetMsg(e))
        End Try

        Dim saRet() As String = New String() {"Sts", "IDinDB"}
        Dim saVal() As String = New String() {"O", CStr(liID)}
        Dim saTyp() As String = New String() {"S", "I"}

        Return VSDShared.GetRetVal(1, saRet, saVal, saTyp)

    End Function


#End Region

#Region " GetNewGarmentIDExt "

    ' Creates a garment that keeps the external catalog and garment id
    Private Function _GetNewGarmentIDExt(ByVal aiUserID As Integer, ByVal aiExtCatalog As Integer, ByVal aiExtGarmentID As Integer, ByVal asMachineName As String, ByVal aiProcessID As Integer, ByRef aTrans As SqlTransaction) As Integer

        Dim liID As Integer

        ' Rebuilds the commands on every call and keeps m_oCn, so aTrans must belong to it.
        InitCmdsForNewIDExt()

        m_oCmdNewID.Transaction = aTrans
        m_oCmdNewID.Parameters("@UserID").Value = aiUserID
        m_oCmdNewID.Parameters("@ExtCatalogID").Value = aiExtCatalog
        m_oCmdNewID.Parameters("@ExtGarmentID").Value = aiExtGarmentID

        liID = CInt(m_oCmdNewID.ExecuteScalar())

        m_oCmdNewID2.Transaction = aTrans
        m_oCmdNewID2.Parameters("@UserID").Value = aiUserID
        m_oCmdNewID2.Parameters("@NewID").Value = liID
        m_oCmdNewID2.Parameters("@MachineName").Value = asMachineName

        m_oCmdNewID2.ExecuteNonQuery()
        Return liID

    End Function

    ''' <summary>
    ''' Like GetNewGarmentID, but keeps the caller's external catalog and garment id on the new
    ''' garment; returns Sts O with IDinDB.
    ''' </summary>
    Public Function GetNewGarmentIDExt(ByVal aiUserID As Integer, ByVal aiExtCatalog As Integer, ByVal aiExtGarmentID As Integer, ByVal asMachineName As String, ByVal aiProcessID As Integer) As String

        Dim loTrans As SqlTransaction
        Dim lsRet As String
        Dim liID As Integer

        lsRet = Init()

        If lsRet <> "" Then
            Return VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)
        End If

        WriteDBLogLine(eFuncNames.GetNewGarmentIDExt, "----------- GetNewGarmentIDExt(" & aiUserID & ", " & aiExtCatalog & ", " & aiExtGarmentID & ")")

        Try

            m_oCn = New SqlConnection(m_sConnStr)

            m_oCn.Open()

            loTrans = m_oCn.BeginTransaction("NewID")
            liID = _GetNewGarmentIDExt(aiUserID, aiExtCatalog, aiExtGarmentID, asMachineName, aiProcessID, loTrans)
            loTrans.Commit()

            m_oCn.Close()

        Catch ve As VSDException
            If Not loTrans.Connection Is Nothing Then
                loTrans.Rollback()
            End If

            m_oCn = Nothing
            WriteDBLogLine(eFuncNames.GetNewGarmentIDExt, "ERROR: " & ve.Message)
            Return VSDShared.GetFailRetVal(ve.Message)
        Catch e As Exception

            If Not loTrans Is Nothing AndAlso Not loTrans.Connection Is Nothing Then
                loTrans.Rollback()
            End If

            m_oCn = Nothing

            WriteDBLogLine(eFuncNames.GetNewGarmentIDExt, "ERROR: " & VSDShared.GetMsg(e))

            Return VSDShared.GetFailRetVal(VSDShared.GetMsg(e))
        End Try

        ' Closing an already closed connection has no effect.
        m_oCn.Close()

        Dim saRet() As String = New String() {"Sts", "IDinDB"}
        Dim saVal() As String = New String() {"O", CStr(liID)}
        Dim saTyp() As String = New String() {"S", "I"}

        Return VSDShared.GetRetVal(1, saRet, saVal, saTyp)


    End Function


#End Region

#Region "Save Garment"

    ''' <summary>
    ''' Loads both definition tables and gives each a two-column primary key: parent definition and
    ''' name for objects, object definition and attribute name for attributes. TransformSubTree can
    ''' then find a definition with Rows.Find on a two-value array. Fill opens and closes the
    ''' connection itself, which is why this runs before m_oCn.Open in _SaveGarment.
    ''' </summary>
    Private Sub LoadDefTables()

        ' load def tables
        m_dtObjDef = New DataTable
        m_daObjDef.Fill(m_dtObjDef)
        Dim loaDefCols(1) As DataColumn
        loaDefCols(0) = m_dtObjDef.Columns("PARENT_OBJ_DEF_ID")
        loaDefCols(1) = m_dtObjDef.Columns("OBJ_DEF_NAME")
        ' Setting the key throws if the loaded rows repeat a key pair.
        m_dtObjDef.PrimaryKey = loaDefCols

        m_dtAttrDef = New DataTable
        m_daAttrDef.Fill(m_dtAttrDef)
        loaDefCols(0) = m_dtAttrDef.Columns("OBJ_DEF_ID")
        loaDefCols(1) = m_dtAttrDef.Columns("ATTR_DEF_NAME")
        ' The same array is filled again with the attribute table's columns for its key.
        m_dtAttrDef.PrimaryKey = loaDefCols

    End Sub


#Region " SaveNewGarment "

    ''' <summary>
    ''' Saves the first data of a garment created by GetNewGarmentID: sets its main category and
    ''' IN_USE and then inserts the data, all through _SaveGarment.
    ''' </summary>
    Public Function SaveNewGarment(ByVal aiUserID As Integer, ByVal asMachineName As String, ByVal aiProcessID As Integer, ByVal aiGarmentID As Integer, ByVal aiCategory As Integer, ByVal aArrData As Byte(), ByVal abUnlockGarment As Boolean) As String
        Dim lsRet As String

        lsRet = Init()

        If lsRet <> "" Then
            Return VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)
        End If

        WriteDBLogLine(eFuncNames.SaveNewGarment, "----------- SaveNewGarment(" & aiUserID & "," & aiGarmentID & ", " & aiCategory & ")")
        Return _SaveGarment(eFuncNames.SaveNewGarment, aiUserID, asMachineName, aiProcessID, aiGarmentID, aiCategory, aArrData, abUnlockGarment)
    End Function
#End Region

    ''' <summary>
    ''' Creates the BW_XML root in aNewDoc and converts the uploaded tree beneath it, starting from
    ''' parent definition 0 and no parent object.
    ''' </summary>
    Private Sub TransformDoc(ByRef aDoc As XmlDataDocument, ByRef aNewDoc As XmlDocument)

        Dim nEl As XmlElement = aNewDoc.CreateElement("BW_XML")

        aNewDoc.AppendChild(nEl)

        ' The document's first child is taken as the uploaded root element, so the uploaded XML is
        ' expected to begin with it.
        Dim lnChild As XmlNode = aDoc.FirstChild

        TransformSubTree(aDoc, aNewDoc, lnChild, nEl, 0, -1)

    End Sub

    ''' <summary>
    ''' Walks the children of one uploaded element and rewrites them with definition ids in place of
    ''' names. Obj elements are looked up by (parent definition id, N) and Atr elements by (owning
    ''' object definition id, N). An element whose definition is missing is logged and dropped with
    ''' everything inside it, and other element names are ignored.
    ''' </summary>
    Private Sub TransformSubTree(ByRef aOldDoc As XmlDataDocument, ByRef aNewDoc As XmlDocument, ByVal alOldParent As XmlNode, ByRef alNewParent As XmlNode, ByVal aiParentDefID As Integer, ByVal aiParentID As Integer)

        ' loaVals is the lookup key for both kinds of child; slot 0 stays the parent definition id
        ' for the whole loop and slot 1 takes each name.
        Dim loaVals() As Object = New Object() {aiParentDefID, ""}

        Dim nEl, nText As XmlNode

        Dim lnChild As XmlNode = alOldParent.FirstChild
        Dim drFind As DataRow

        ' Siblings are visited in document order, so the new tree keeps the uploaded order.
        While (Not lnChild Is Nothing)
            If lnChild.Name = "Obj" Then
                loaVals(1) = lnChild.Attributes("N").Value

                ' Find uses the two-column primary key set by LoadDefTables.
                drFind = m_dtObjDef.Rows.Find(loaVals)

                ' An unknown name at any level drops that whole subtree from the save.
                If drFind Is Nothing Then
                    WriteDBLogLine(eFuncNames.TransformSubTree, "Can't find Obj definition. Parent Def:" & loaVals(0) & ", Name:" & loaVals(1))
                Else
                    nEl = aNewDoc.CreateElement("Obj")

                    nEl.Attributes.Append(aNewDoc.CreateAttribute("ODID"))
                    nEl.Attributes.Append(aNewDoc.CreateAttribute("Par_Id"))

                    nEl.Attributes("ODID").Value = CStr(drFind.Item("OBJ_DEF_ID"))
                    ' Par_Id is the parent object's row id, blank at the top level; IIf returns an
                    ' Object, hence CStr.
                    nEl.Attributes("Par_Id").Value = CStr(IIf(aiParentID = -1, "", aiParentID))


                    ' IX is copied only when present in the upload.
                    If Not lnChild.Attributes("IX") Is Nothing Then
                        nEl.Attributes.Append(aNewDoc.CreateAttribute("IX"))
                        nEl.Attributes("IX").Value = lnChild.Attributes("IX").Value
                    End If

                    If lnChild.HasChildNodes Then
                        ' Objects of definition type 1 keep their children as packed data: the
                        ' inner XML is stored as CDATA in a Pdata element and not mapped. Example:
                        ' a type 1 object containing <Atr N="x" V="1"/> is saved as that text.
                        ' Other objects are converted recursively.
                        If drFind.Item("OBJ_DEF_TYPE") = 1 Then
                            nText = aNewDoc.CreateElement("Pdata")
                            Dim tn As XmlNode

                            tn = aNewDoc.CreateNode(XmlNodeType.CDATA, "", "")
                            tn.InnerText = lnChild.InnerXml

                            nText.AppendChild(tn)
                            nEl.AppendChild(nText)
                        Else

                            ' GetRowFromElement gives the Obj row the XmlDataDocument created for
                            ' this element; its auto-increment Obj_Id becomes the Par_Id of the
                            ' children.
                            Dim rRow As DataRow = aOldDoc.GetRowFromElement(CType(lnChild, XmlElement))

                            ' Children are looked up with this object's definition id as parent.
                            TransformSubTree(aOldDoc, aNewDoc, lnChild, nEl, CInt(drFind.Item("OBJ_DEF_ID")), CInt(rRow.Item("Obj_Id")))
                        End If
                    End If

                    ' The object is appended after its children are built, so an object without a
                    ' definition never reaches the new document.
                    alNewParent.AppendChild(nEl)
                End If

            ElseIf lnChild.Name = "Atr" Then
                ' Attribute definitions are looked up under the owning object's definition id,
                ' already in slot 0.
                loaVals(1) = lnChild.Attributes("N").Value
                drFind = m_dtAttrDef.Rows.Find(loaVals)
                If drFind Is Nothing Then
                    WriteDBLogLine(eFuncNames.TransformSubTree, "Can't find attr definition. Obj:" & loaVals(0) & ", Name:" & loaVals(1))
                Else
                    nEl = aNewDoc.CreateElement("Atr")

                    nEl.Attributes.Append(aNewDoc.CreateAttribute("ADID"))
                    nEl.Attributes.Append(aNewDoc.CreateAttribute("V"))

                    nEl.Attributes("ADID").Value = CStr(drFind.Item("ATTR_DEF_ID"))
                    ' V and IX are copied unchanged; only N is replaced by ADID.
                    nEl.Attributes("V").Value = lnChild.Attributes("V").Value

                    If Not lnChild.Attributes("IX") Is Nothing Then
                        nEl.Attributes.Append(aNewDoc.CreateAttribute("IX"))
                        nEl.Attributes("IX").Value = lnChild.Attributes("IX").Value
                    End If

                    alNewParent.AppendChild(nEl)
                End If
            End If

            ' NextSibling is Nothing after the last child, which ends the loop.
            lnChild = lnChild.NextSibling

        End While

    End Sub


#Region "_SaveGarment"

    ''' <summary>
    ''' Shared body of SaveGarment and SaveNewGarment. A first transaction clears old data
    ''' (SaveGarment) or marks the new garment in use (SaveNewGarment), then unzips, transforms and
    ''' inserts the upload. A second transaction releases the caller's action, leaves the lock 'R'
    ''' or 'W' and records the new time stamp for this machine. An action must have been registered
    ''' beforehand, e.g. by CheckLockStsAndSetAction, since _SetAction("N") fails when no action row
    ''' belongs to this user, machine and process.
    ''' </summary>
    Private Function _SaveGarment(ByVal aiFuncID As eFuncNames, ByVal aiUserID As Integer, ByVal asMachineName As String, ByVal aiProcessID As Integer, ByVal aiGarmentID As Integer, ByVal aiCategory As Integer, ByVal aArrData As Byte(), ByVal abUnlockGarment As Boolean) As String
        Dim lsRet, lsGarTM, lsTmp, lsUnzipped As String
        ' Step timings are kept in slots 0 to 2 and written to the log at the end.
        Dim aiStepTimes(20) As Integer
        Dim aszStepNames(20) As String

        Dim ldStart, ldEnd As DateTime
        Dim loTrans As SqlTransaction

        ' Builds a fresh connection, data set and all save commands before anything runs.
        InitCmdsForSave()

        ' Loads the definition tables through their adapters while the connection is still closed.
        LoadDefTables()
        m_oCn.Open()


        ' The named transaction uses the default isolation level.
        loTrans = m_oCn.BeginTransaction("SaveGarment")

        Try
            ' aiFuncID chooses the first step.
            If aiFuncID = eFuncNames.SaveGarment Then 'save garment

                ldStart = DateAndTime.Now

                m_oCmdDelGarData.Transaction = loTrans
                m_oCmdDelGarData.CommandTimeout = m_iTimeOut
                m_oCmdDelGarData.Parameters(0).Value = aiGarmentID

                ' Full rewrite: the old data is deleted inside the transaction, so a failed insert
                ' restores it on rollback.
                m_oCmdDelGarData.ExecuteNonQuery()

                ldEnd = DateAndTime.Now

                ' Whole seconds; CInt rounds half to even, so 2.5 s is logged as 2.
                aiStepTimes(0) = CInt(ldEnd.Subtract(ldStart).TotalSeconds)
                aszStepNames(0) = "DB Delete"
            ElseIf aiFuncID = eFuncNames.SaveNewGarment Then
                m_oCmdUpdGar.Parameters("@Category").Value = aiCategory
                m_oCmdUpdGar.Parameters("@GarmentID").Value = aiGarmentID
                m_oCmdUpdGar.Transaction = loTrans
                m_oCmdUpdGar.CommandTimeout = m_iTimeOut
                m_oCmdUpdGar.ExecuteNonQuery()
            Else
                ' Any other caller id is refused before touching data.
                If Not loTrans.Connection Is Nothing Then
                    loTrans.Rollback()
                End If

                m_oCn = Nothing
                Return VSDShared.GetFailRetVal("Wrong caller function ID: " & CInt(aiFuncID), 1)
            End If

            '-------------------------------
            ' UNzip

            ldStart = DateAndTime.Now

            ' The XmlDataDocument keeps a DataSet in step with the loaded XML, which
            ' TransformSubTree reads row ids from.
            Dim xmlDataDoc As New XmlDataDocument

            ' The schema must be in place before loading so elements land in the Obj and Atr
            ' tables with generated ids.
            SetGarmentSchema(xmlDataDoc.DataSet)

            ' The data arrives zipped and is read as ANSI text; any text other than "OK" becomes
            ' an exception.
            lsRet = VSDShared.Unzip(aArrData, lsUnzipped, VSDShared.EncodingVals.ANSI)
            If lsRet <> "OK" Then
                Throw New Exception(lsRet)
            End If

            Try

                ' A load failure is logged here and rethrown to the outer catch.
                xmlDataDoc.LoadXml(lsUnzipped)

            Catch e As Exception

                ' Rolls back here; the outer catch then skips its own rollback because Connection
                ' is already Nothing.
                If Not loTrans.Connection Is Nothing Then
                    loTrans.Rollback()
                End If
                WriteDBLogLine(aiFuncID, "ERROR while loading garment XML: " & VSDShared.GetMsg(e))
                ' The outer catch builds the failure reply and releases the action.
                Throw

            End Try

            ' Target document for the transform; TransformDoc adds its BW_XML root.
            Dim xmlDoc As New XmlDocument

            '----------------------------------------
            ' Transform
            TransformDoc(xmlDataDoc, xmlDoc)

            ldEnd = DateAndTime.Now
            aiStepTimes(1) = CInt(ldEnd.Subtract(ldStart).TotalSeconds)
            aszStepNames(1) = "Transform XML data"

            '-------------------------------
            ' INSERT
            ldStart = DateAndTime.Now

            ' The insert can be long, so it uses the configured timeout.
            m_oCmdInsObjAttr.Transaction = loTrans
            m_oCmdInsObjAttr.CommandTimeout = m_iTimeOut
            m_oCmdInsObjAttr.Parameters("@GarmentID").Value = aiGarmentID
            ' The whole transformed document goes in as one NText parameter.
            m_oCmdInsObjAttr.Parameters("@doc").Value = xmlDoc.OuterXml

            m_oCmdInsObjAttr.ExecuteNonQuery()

            ldEnd = DateAndTime.Now
            aiStepTimes(2) = CInt(ldEnd.Subtract(ldStart).TotalSeconds)
            aszStepNames(2) = "DB Insert"

            ' Commits the data; releasing the action and the lock follow in a second transaction.
            loTrans.Commit()


        Catch e As Exception

            ' A timeout gets a friendlier message; the test looks only at the message prefix.
            If e.Message.StartsWith("Timeout expired", StringComparison.Ordinal) Then
                lsTmp = "Can't save garment. The server is busy. Please try again later"
            Else
                lsTmp = VSDShared.GetMsg(e)
            End If

            If Not loTrans.Connection Is Nothing Then
                loTrans.Rollback()
            End If

            ' Clearing loTrans makes _SetAction start its own transaction on the still-open
            ' connection to release the action.
            loTrans = Nothing
            ' An exception from this release leaves the method.
            _SetAction("N", aiGarmentID, aiUserID, asMachineName, aiProcessID, loTrans, lsRet)

            m_oCn.Close()
            m_oCn = Nothing
            Return VSDShared.GetFailRetVal(lsTmp)

        End Try

        '------------------------------------

        Try
            ' Second transaction, RepeatableRead like the other action work.
            loTrans = m_oCn.BeginTransaction(IsolationLevel.RepeatableRead, "Unlock")

            ' Releases this process's action first; it fails when no action was registered.
            _SetAction("N", aiGarmentID, aiUserID, asMachineName, aiProcessID, loTrans, lsRet)

            m_oCmdUnlockGar.Transaction = loTrans
            m_oCmdUnlockGar.Parameters("@GarmentID").Value = aiGarmentID

            ' abUnlockGarment releases the lock ('R'); otherwise the caller keeps it ('W').
            If abUnlockGarment Then
                m_oCmdUnlockGar.Parameters("@Sts").Value = "R"
            Else
                m_oCmdUnlockGar.Parameters("@Sts").Value = "W"
            End If

            ' The scalar is the update time just stamped, in style 113.
            lsGarTM = CStr(m_oCmdUnlockGar.ExecuteScalar())
            ' Recording the same time for this machine means its next GetGarment sees no newer
            ' update and can use what it just saved.
            SetGarLocalUse(aiGarmentID, asMachineName, "D", CType(IIf(abUnlockGarment, "R", "W"), String), aiUserID, lsGarTM, loTrans)
            loTrans.Commit()

        Catch e As Exception
            If Not loTrans.Connection Is Nothing Then
                loTrans.Rollback()
            End If

            loTrans = Nothing
            _SetAction("N", aiGarmentID, aiUserID, asMachineName, aiProcessID, loTrans, lsRet)
            ' A failure here is reported after the data commit, so the data stays saved.
            m_oCn = Nothing

            Return VSDShared.GetFailRetVal(VSDShared.GetMsg(e))
        End Try

        ' Step names and seconds go into one log line; for SaveNewGarment slot 0 is unused and
        ' logs 0.
        lsRet = "SaveGarment(" & aiGarmentID & ") times: " & _
                aszStepNames(0) & "=" & aiStepTimes(0) & ", " & _
                aszStepNames(1) & "=" & aiStepTimes(1) & ", " & _
                aszStepNames(2) & "=" & aiStepTimes(2) & "."


        WriteDBLogLine(aiFuncID, lsRet)


        ' Closes the connection opened at the start.
        m_oCn.Close()

        Dim saRet() As String = New String() {"Sts", "TMS"}
        Dim saVal() As String = New String() {"O", lsGarTM}
        Dim saTyp() As String = New String() {"S", "S"}

        Return VSDShared.GetRetVal(1, saRet, saVal, saTyp)

    End Function

#End Region


#Region " SaveGarment "

    ''' <summary>
    ''' Replaces an existing garment's data and passes category -1, which _SaveGarment does not use
    ''' on this path.
    ''' </summary>
    Public Function SaveGarment(ByVal aiUserID As Integer, ByVal asMachineName As String, ByVal aiProcessID As Integer, ByVal aiGarmentID As Integer, ByVal aArrData As Byte(), ByVal abUnlockGarment As Boolean) As String

        Dim lsRet As String

        lsRet = Init()

        If lsRet <> "" Then
            Return VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)
        End If

        WriteDBLogLine(eFuncNames.SaveGarment, "----------- SaveGarment(" & aiUserID & "," & aiGarmentID & ")")
        ' The caller is expected to hold the lock and a registered action, e.g. after
        ' CheckLockStsAndSetAction.
        Return _SaveGarment(eFuncNames.SaveGarment, aiUserID, asMachineName, aiProcessID, aiGarmentID, -1, aArrData, abUnlockGarment)
    End Function
#End Region

    ''' <summary>
    ''' Defines the Obj and Atr tables on the XmlDataDocument's DataSet before the XML is loaded, so
    ''' each matching element gets a row. Obj_Id auto-increments from the default seed 0 and Atr_Id
    ''' from 1, and the nested ObjectsAttrs relation ties attributes to their object.
    ''' </summary>
    Private Sub SetGarmentSchema(ByRef ads As DataSet)

        ' Create garment table 
        ' Create attribute  table

        Dim lTable As DataTable
        Dim lCol As DataColumn
        lTable = New DataTable("Obj")

        lCol = New DataColumn("Obj_Id", System.Type.GetType("System.Int32"))
        ' Obj_Id is generated and hidden, so it is never read from the uploaded XML.
        lCol.AutoIncrement = True
        lCol.ColumnMapping = MappingType.Hidden
        lCol.Unique = True
        lTable.Columns.Add(lCol)

        lCol = New DataColumn("N", System.Type.GetType("System.String"))
        lCol.ColumnMapping = MappingType.Attribute
        lTable.Columns.Add(lCol)

        lCol = New DataColumn("Par_Id", System.Type.GetType("System.Int32"))
        lCol.ColumnMapping = MappingType.Hidden
        lTable.Columns.Add(lCol)

        ' IX is kept as a string, so the uploaded text is copied unchanged.
        lCol = New DataColumn("IX", System.Type.GetType("System.String"))
        lCol.ColumnMapping = MappingType.Attribute
        lTable.Columns.Add(lCol)

        lCol = New DataColumn("ODID", System.Type.GetType("System.Int32"))
        lCol.ColumnMapping = MappingType.Attribute
        lTable.Columns.Add(lCol)

        lCol = New DataColumn("P", System.Type.GetType("System.Int32"))
        lCol.ColumnMapping = MappingType.Attribute
        lTable.Columns.Add(lCol)


        ads.Tables.Add(lTable)

        Dim dr As DataRelation

        lTable = New DataTable("Atr")

        lCol = New DataColumn("Atr_Id", System.Type.GetType("System.Int32"))
        lCol.AutoIncrement = True
        ' Atr ids start at 1, while Obj ids start at the default 0.
        lCol.AutoIncrementSeed = 1
        lCol.ColumnMapping = MappingType.Hidden
        lCol.Unique = True
        lTable.Columns.Add(lCol)

        lCol = New DataColumn("N", System.Type.GetType("System.String"))
        lCol.ColumnMapping = MappingType.Attribute
        lTable.Columns.Add(lCol)

        lCol = New DataColumn("V", System.Type.GetType("System.String"))
        lCol.ColumnMapping = MappingType.Attribute
        lTable.Columns.Add(lCol)

        lCol = New DataColumn("T", System.Type.GetType("System.String"))
        lCol.ColumnMapping = MappingType.Attribute
        lTable.Columns.Add(lCol)

        lCol = New DataColumn("Obj_Id", System.Type.GetType("System.Int32"))
        lCol.ColumnMapping = MappingType.Hidden
        lTable.Columns.Add(lCol)

        lCol = New DataColumn("IX", System.Type.GetType("System.String"))
        lCol.ColumnMapping = MappingType.Attribute
        lTable.Columns.Add(lCol)

        lCol = New DataColumn("ADID", System.Type.GetType("System.Int32"))
        lCol.ColumnMapping = MappingType.Attribute
        lTable.Columns.Add(lCol)

        ads.Tables.Add(lTable)

        ' Nested relation: an Atr element inside an Obj element gets that Obj's Obj_Id.
        dr = New DataRelation("ObjectsAttrs", ads.Tables("Obj").Columns("Obj_Id"), ads.Tables("Atr").Columns("Obj_Id"))
        dr.Nested = True
        ads.Relations.Add(dr)


    End Sub

#End Region

#Region "CheckLockStsAndSetAction"

    ''' <summary>
    ''' Registers a write action for the caller and confirms the caller holds the lock, both in one
    ''' RepeatableRead transaction. While another process reads or writes, _SetAction refuses with
    ''' Sts D. If the lock is not the caller's, the transaction is rolled back, undoing the
    ''' registration, and Sts D is returned.
    ''' </summary>
    Public Function CheckLockStsAndSetAction(ByVal aiUserID As Integer, ByVal aiGarmentID As Integer, ByVal asMachineName As String, ByVal aiProcessID As Integer) As String

        Dim lsRet As String
        lsRet = Init()

        If lsRet <> "" Then
            Return VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)
        End If

        WriteDBLogLine(eFuncNames.CheckLockStsAndSetAction, "----------- CheckLockStsAndSetAction(" & aiUserID & ", " & aiGarmentID & ")")

        InitCheckLockCmd()

        ' Opened outside the try, so a connection failure leaves the method as an exception.
        m_oCn.Open()
        Dim loTrans As SqlTransaction
        loTrans = m_oCn.BeginTransaction(IsolationLevel.RepeatableRead, "SetAction")

        Dim loVal As Object

        Try

            ' Registers 'W'; refused when the current status is 'W' or 'R'.
            _SetAction("W", aiGarmentID, aiUserID, asMachineName, aiProcessID, loTrans, lsRet)

            m_oCmdCheckLock.Transaction = loTrans
            m_oCmdCheckLock.Parameters("@GarmentID").Value = aiGarmentID
            m_oCmdCheckLock.Parameters("@UserID").Value = aiUserID
            m_oCmdCheckLock.Parameters("@MachineName").Value = asMachineName

            ' Lock check inside the same transaction as the registration.
            loVal = m_oCmdCheckLock.ExecuteScalar()
            If loVal Is Nothing Then

                ' Rolling back removes the action row just added, so nothing is left registered.
                loTrans.Rollback()
                m_oCn.Close()

                Return VSDShared.GetFailRetVal("Garment is not locked by current user on current station.", 0, "D")

            End If
            loTrans.Commit()

            m_oCn.Close()

        Catch e As VSDException

            If Not loTrans.Connection Is Nothing Then
                loTrans.Rollback()
            End If

            m_oCn = Nothing
            WriteDBLogLine(eFuncNames.SetAction, "ERROR: " & e.Message)
            ' lsRet carries _SetAction's status: 'D' for a conflict, 'F' otherwise.
            Return VSDShared.GetStsRetVal(e.Message, lsRet)
        Catch e As Exception

            If Not loTrans.Connection Is Nothing Then
                loTrans.Rollback()
            End If

            m_oCn = Nothing

            WriteDBLogLine(eFuncNames.CheckLockStsAndSetAction, "ERROR: " & VSDShared.GetMsg(e))

            Return VSDShared.GetFailRetVal(VSDShared.GetMsg(e))
        End Try

        Return VSDShared.GetStsRetVal("", "O")


    End Function

#End Region

#Region "Check EXT-ID"

    ''' <summary>
    ''' Returns Sts O with IsInDB N, or IsInDB Y with IDinDB for a garment matched by external
    ''' catalog and garment id.
    ''' </summary>
    Public Function IsGarmentInDB(ByVal aiExtCatalogID As Integer, ByVal aiExtGarmentID As Integer) As String

        Dim lsRet As String
        Dim loVal As Object

        lsRet = Init()

        If lsRet <> "" Then
            Return VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)
        End If

        Dim lsRetNames() As String
        Dim lsRetValues() As String
        Dim lsRetTypes() As String

        Try
            InitCheckExtCmd()

            m_oCmdCheckExt.Parameters(0).Value = aiExtCatalogID
            m_oCmdCheckExt.Parameters(1).Value = aiExtGarmentID

            m_oCn.Open()
            ' The first matching garment id, or Nothing when there is none.
            loVal = m_oCmdCheckExt.ExecuteScalar
            m_oCn.Close()

            ' No match gives IsInDB N and no id.
            If loVal Is Nothing Then

                lsRetNames = New String() {"Sts", "IsInDB"}
                lsRetValues = New String() {"O", "N"}
                lsRetTypes = New String() {"S", "S"}

                Return VSDShared.GetRetVal(1, lsRetNames, lsRetValues, lsRetTypes)

            End If

            lsRetNames = New String() {"Sts", "IsInDB", "IDinDB"}
            lsRetValues = New String() {"O", "Y", CStr(loVal)}
            lsRetTypes = New String() {"S", "S", "I"}

            Return VSDShared.GetRetVal(2, lsRetNames, lsRetValues, lsRetTypes)
        Catch e As Exception
            Return VSDShared.GetFailRetVal(VSDShared.GetMsg(e))

        End Try

    End Function

#End Region

#Region "UnlockGarment"
    ''' <summary>
    ''' Releases a garment's lock. Unless abExplicit is True, only the user and machine holding it
    ''' may do so; both statements run without a transaction.
    ''' </summary>
    Public Function UnlockGarment(ByVal aiUserID As Integer, ByVal aiGarmentID As Integer, ByVal asMachineName As String, Optional ByVal abExplicit As Boolean = False) As String

        Dim lsRet As String = Init()

        If lsRet <> "" Then
            Return VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)
        End If

        WriteDBLogLine(eFuncNames.UnlockGarment, "----------- UnlockGarment(" & aiUserID & ", " & asMachineName & ", " & aiGarmentID & ", " & abExplicit & ")")

        InitCmdsUnlockGar()

        Try
            m_oCn.Open()
            ' An explicit unlock skips the ownership check and releases whoever holds the lock.
            If Not abExplicit Then

                m_oCmdCheckLock.Parameters("@UserID").Value = aiUserID
                m_oCmdCheckLock.Parameters("@MachineName").Value = asMachineName
                m_oCmdCheckLock.Parameters("@GarmentID").Value = aiGarmentID

                Dim loVal As Object = m_oCmdCheckLock.ExecuteScalar()

                ' Not the caller's lock: refused with code 1 and nothing changed.
                If loVal Is Nothing Then
                    m_oCn.Close()
                    m_oCn = Nothing
                    WriteDBLogLine(eFuncNames.UnlockGarment, "Unlock was denied. Garment is not locked by user '" & aiUserID & "' on '" & asMachineName & "' machine.")
                    Return VSDShared.GetFailRetVal("Unlock was denied. Garment is not locked by user '" & aiUserID & "' on '" & asMachineName & "' machine.", 1)
                End If
            End If

            ' See InitCmdsUnlockGar: the machine record and the garment both go back to 'R'.
            m_LockCmd.Parameters("@GarmentID").Value = aiGarmentID

            m_LockCmd.ExecuteNonQuery()
            m_oCn.Close()

        Catch e As Exception

            m_oCn.Close()
            WriteDBLogLine(eFuncNames.UnlockGarment, "ERROR In Unlock garment: " & VSDShared.GetMsg(e))
            Return VSDShared.GetFailRetVal("ERROR In Unlock garment: " & VSDShared.GetMsg(e))
        End Try

        Return VSDShared.GetStsRetVal("", "O")

    End Function

#End Region

#Region "DeleteImgFiles"

    ''' <summary>
    ''' Deletes the files named by the sections of a BWX list from the garment's Images folder,
    ''' counting successes and failures. Any failure gives Sts F with all messages.
    ''' </summary>
    Public Function DeleteImgFiles(ByVal aiGarmentID As Integer, ByVal aFilesListBWX As String) As String

        Dim lsRet As String = Init()

        If lsRet <> "" Then
            Return VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)
        End If

        Dim liFailCount, liOKCount As Integer
        Dim lsMessage As String
        Dim loBWXH As New BwxHandler
        ' The folder ends with a separator, so each section name is appended directly.
        Dim lsFolder As String = m_sRootDir & "\Garments\" & aiGarmentID & "\Images\"

        ' A list that fails to load gives Sts F with both counts 0.
        lsRet = loBWXH.LoadXml(aFilesListBWX)

        If lsRet <> "" Then

            Dim lsRetNames() As String = New String() {"Sts", "Msg", "FileErrCount", "FileOKCount"}
            Dim lsRetValues() As String = New String() {"F", "ERROR loading files list. " & lsRet, "0", "0"}
            Dim lsRetTypes() As String = New String() {"S", "S", "I", "I"}

            Return VSDShared.GetRetVal(3, lsRetNames, lsRetValues, lsRetTypes)
        End If

        ' Each section's name is one file name.
        loBWXH.MoveFirstSec()

        While Not loBWXH.EOF

            Try
                ' Names resolving outside the folder are counted as failures.
                If Not IsInFolder(lsFolder, lsFolder & loBWXH.SecName) Then
                    Throw New Exception("Invalid file name: " & loBWXH.SecName)
                End If
                ' File.Delete does not throw for a file that is absent, so such a name counts as
                ' OK.
                File.Delete(lsFolder & loBWXH.SecName)
                liOKCount += 1
            Catch e As Exception
                liFailCount += 1
                ' Messages are joined with " , ", one per failed file.
                lsMessage &= " , " & VSDShared.GetMsg(e)
            End Try

            loBWXH.MoveNextSec()

        End While


        Dim lsGenSts As String

        ' One failure is enough for Sts F, while the OK count still reports the files removed.
        If liFailCount > 0 Then
            lsGenSts = "F"
            lsMessage = "ERROR deleting files: " & lsMessage

        Else
            lsGenSts = "O"
            lsMessage = ""
        End If

        Dim saRet() As String = New String() {"Sts", "Msg", "FileErrCount", "FileOKCount"}
        Dim saVal() As String = New String() {lsGenSts, lsMessage, CStr(liFailCount), CStr(liOKCount)}
        Dim saTyp() As String = New String() {"S", "S", "I", "I"}

        Return VSDShared.GetRetVal(3, saRet, saVal, saTyp)

    End Function

#End Region

#Region "DelGarment"

    ''' <summary>
    ''' Deletes a garment in two transactions. The first checks it exists, takes or confirms the
    ''' caller's lock and registers a write action. The second records the deletion in
    ''' HIS_DELETED_GARMENTS and deletes the rows, and the garment's folder is removed afterwards.
    ''' </summary>
    Public Function DelGarment(ByVal aiUserID As Integer, ByVal aiGarmentID As Integer, ByVal asMachineName As String, ByVal aiProcessID As Integer) As String

        Dim lsRet As String = Init()

        If lsRet <> "" Then
            Return VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)
        End If

        WriteDBLogLine(eFuncNames.DelGarment, "----------- DelGarment(" & aiUserID & "," & aiGarmentID & "," & asMachineName & ")")
        ' Fresh connection and data set with the delete commands.
        InitCmdsForDel()

        Dim loTrans As SqlTransaction
        Dim liVal As Integer
        Dim lsGarSts As String = ""

        Try

            m_oCn.Open()
            ' RepeatableRead for the checks and the action registration.
            loTrans = m_oCn.BeginTransaction(IsolationLevel.RepeatableRead, "LockForDel" & aiGarmentID)

            m_oCmdGetGarSts.Transaction = loTrans
            m_oCmdGetGarSts.Parameters("@GarmentID").Value = aiGarmentID

            ' The query yields -1 when the garment has no status row.
            liVal = CInt(m_oCmdGetGarSts.ExecuteScalar())

            ' Unknown garment: rolled back and refused.
            If liVal < 0 Then
                loTrans.Rollback()

                m_oCn = Nothing
                WriteDBLogLine(eFuncNames.DelGarment, "Delete was denied. Garment was not found.")
                Return VSDShared.GetFailRetVal("Garment  was not found.")
            End If

            m_LockCmd.Transaction = loTrans
            m_LockCmd.Parameters("@UserID").Value = aiUserID
            m_LockCmd.Parameters("@MachineName").Value = asMachineName
            m_LockCmd.Parameters("@GarmentID").Value = aiGarmentID

            ' The batch's last statement is the count, so the scalar is 0 or 1.
            liVal = CInt(m_LockCmd.ExecuteScalar())

            ' 0 means locked by another user or on another machine; refused with status 'D'.
            If liVal = 0 Then

                loTrans.Rollback()

                m_oCn = Nothing
                WriteDBLogLine(eFuncNames.DelGarment, "Delete was denied. Garment is currently locked by another user or on another station.")
                Return VSDShared.GetFailRetVal("Garment is currently locked by another user or on another station.", 0, "D")
            End If

            ' Registers 'W'; refused while others read or write.
            Try
                _SetAction("W", aiGarmentID, aiUserID, asMachineName, aiProcessID, loTrans, lsGarSts)
            Catch e As Exception
                ' lsGarSts 'D' from _SetAction marks a conflict, which gets its own retry message.
                If lsGarSts = "D" Then
                    Throw New VSDException("Delete garment was denied. Garment is locked." & System.Environment.NewLine & "Please try again later.")
                End If

                Throw New VSDException(e.Message)
            End Try

            ' Commits the lock and the action before deleting.
            loTrans.Commit()

            ' The delete runs in a second, ReadUncommitted transaction on the same connection.
            loTrans = m_oCn.BeginTransaction(IsolationLevel.ReadUncommitted, "Del" & aiGarmentID)

            m_oCmdHisDelGar.Transaction = loTrans
            m_oCmdHisDelGar.CommandTimeout = m_iTimeOut
            m_oCmdHisDelGar.Parameters("@GarmentID").Value = aiGarmentID
            m_oCmdHisDelGar.Parameters("@UserID").Value = aiUserID
            m_oCmdHisDelGar.Parameters("@Machine").Value = asMachineName

            ' History first, in the same transaction as the deletion, so both commit or neither.
            m_oCmdHisDelGar.ExecuteNonQuery()


            ' Removes all rows of the garment with the configured timeout.
            m_oCmdDelGarData.Transaction = loTrans
            m_oCmdDelGarData.CommandTimeout = m_iTimeOut
            m_oCmdDelGarData.Parameters("@GarmentID").Value = aiGarmentID

            m_oCmdDelGarData.ExecuteNonQuery()

            loTrans.Commit()
            m_oCn.Close()

        Catch e As Exception

            If Not loTrans Is Nothing AndAlso Not loTrans.Connection Is Nothing Then
                loTrans.Rollback()
            End If

            m_oCn = Nothing
            WriteDBLogLine(eFuncNames.DelGarment, "ERROR: " & VSDShared.GetMsg(e))

            ' Conflicts are returned as status 'D' and other errors as failures.
            If lsGarSts = "D" Then
                Return VSDShared.GetStsRetVal(VSDShared.GetMsg(e), "D")
            End If

            Return VSDShared.GetFailRetVal(VSDShared.GetMsg(e))
        End Try

        Try
            ' Removes the whole garment folder with its Images subfolder. A failure here is
            ' reported as a failure although the rows are already deleted.
            If Directory.Exists(m_sRootDir & "\Garments\" & aiGarmentID) = True Then

                Directory.Delete(m_sRootDir & "\Garments\" & aiGarmentID, True)

            End If
        Catch e As Exception

            WriteDBLogLine(eFuncNames.DelGarment, "ERROR deleting garment files: " & VSDShared.GetMsg(e))
            Return VSDShared.GetFailRetVal(VSDShared.GetMsg(e))
        End Try

        Return VSDShared.GetStsRetVal("", "O")

    End Function

#End Region

#Region "WriteDBLogLine"

    ''' <summary>
    ''' Appends a line to DL_LOG on its own connection, so it commits independently of any
    ''' transaction the caller has open and its rows survive a rollback. If the insert fails, the
    ''' error and the original message go to the file log.
    ''' </summary>
    Private Sub WriteDBLogLine(ByVal aeFuncName As eFuncNames, ByVal asMsg As String, Optional ByVal aiMsgType As Integer = 0)


        ' A new connection per line leaves m_oCn untouched.
        Dim loCn As New SqlConnection(m_sConnStr)

        Dim lsSQL As String

        ' Function id and message type are written as integers; only the message is a parameter.
        lsSQL = "INSERT INTO DL_LOG(LINE_TIME, FUNC_ID, MSG, MSG_TYPE) " & _
                " VALUES ((convert(varchar,getdate(),113)), " & _
                 CInt(aeFuncName) & ", @Msg, " & aiMsgType & ")"

        Dim loCmd As New SqlCommand(lsSQL, loCn)
        loCmd.Parameters.Add("@Msg", SqlDbType.VarChar)
        loCmd.Parameters("@Msg").Value = asMsg

        Try
            loCn.Open()
            loCmd.ExecuteNonQuery()

        Catch e As Exception

            ' Falls back to the file log, whose name Init set.
            m_Gen.WriteLogLine("ERROR in WriteDBLogLine: " & VSDShared.GetMsg(e))
            m_Gen.WriteLogLine("Func: " & CStr(CInt(aeFuncName)) & ", ErrMsg: " & asMsg)
        Finally
            loCn.Close()
        End Try

    End Sub

#End Region

#Region "GetLog"

    ''' <summary>
    ''' Returns zipped BWX of DL_LOG lines with LINE_TIME between asFrom and asTo, each as an object
    ''' named by its message with Time, Func and Type.
    ''' </summary>
    Public Function GetLog(ByVal asFrom As String, ByVal asTo As String)

        Dim lsRet As String = Init()

        If lsRet <> "" Then
            Return VSDShared.Zip(VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1), m_Gen)
        End If

        WriteDBLogLine(eFuncNames.GetLog, "----------- GetLog(" & asFrom & ", " & asTo & ")")

        If Not m_oDS Is Nothing Then
            m_oDS.Dispose()
        End If

        m_oDS = New DataSet
        Dim loDA As New SqlDataAdapter
        Dim lsSQL As String

        m_oCn = New SqlConnection(m_sConnStr)

        ' BETWEEN includes both bounds, and rows come back in time order.
        lsSQL = "SELECT LINE_ID AS OID, FUNC_ID, MSG AS N, LINE_TIME, MSG_TYPE FROM DL_LOG WHERE LINE_TIME BETWEEN @From AND @To" & _
             " ORDER BY LINE_TIME"

        loDA.SelectCommand = New SqlCommand(lsSQL, m_oCn)

        ' The bounds are sent as text; SQL Server converts them for the comparison under its own
        ' date settings.
        loDA.SelectCommand.Parameters.Add("@From", SqlDbType.VarChar)
        loDA.SelectCommand.Parameters.Add("@To", SqlDbType.VarChar)

        loDA.SelectCommand.Parameters("@From").Value = asFrom
        loDA.SelectCommand.Parameters("@To").Value = asTo

        Try
            loDA.Fill(m_oDS)
        Catch e As Exception
            m_oCn = Nothing
            loDA = Nothing
            WriteDBLogLine(eFuncNames.GetLog, "ERROR: " & VSDShared.GetMsg(e))
            lsRet = VSDShared.GetFailRetVal(VSDShared.GetMsg(e))
            Return VSDShared.Zip(lsRet, m_Gen)
        End Try
        Dim bxh As New BwxHandler
        Dim liLast As Integer = m_oDS.Tables(0).Rows.Count - 1
        Dim liLoop As Integer
        bxh.CreateBWXDoc()

        bxh.InsertSection("RetVal")
        bxh.InsertSecAttr("Sts", "O", "S")
        bxh.InsertSecAttr("Count", m_oDS.Tables(0).Rows.Count, "I")
        bxh.InsertSection("Results")

        ' One object per log line, carrying the function id as an integer.
        For liLoop = 0 To liLast Step 1
            Dim lRow As DataRow = m_oDS.Tables(0).Rows(liLoop)
            bxh.InsertObject(CStr(lRow.Item("N")))
            bxh.InsertObjAttr("Time", CStr(lRow.Item("LINE_TIME")), "S")
            bxh.InsertObjAttr("Func", CStr(lRow.Item("FUNC_ID")), "I")
            bxh.InsertObjAttr("Type", CStr(lRow.Item("MSG_TYPE")), "I")
        Next

        lsRet = bxh.GetOuterXml()
        Return VSDShared.Zip(lsRet, m_Gen)

    End Function
#End Region

#Region " Version Control "

    ''' <summary>
    ''' Joins the three constants, giving "1.0.3".
    ''' </summary>
    ReadOnly Property StrVersion() As String
        Get
            Return CStr(VER_MAJOR) & "." & CStr(VER_MINOR) & "." & CStr(VER_RELEASE)
        End Get
    End Property

#Region " GetVersion "

    ''' <summary>
    ''' Returns unzipped BWX with the database version from PARAM_VALUES, "0.0.0" when absent, plus
    ''' the three server version numbers.
    ''' </summary>
    Public Function GetVersion() As String

        Dim lsRet As String

        lsRet = Init()

        If lsRet <> "" Then
            Return VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)
        End If

        m_oCn = New SqlConnection(m_sConnStr)

        Dim lsSQL As String = "SELECT PARAM_VALUE FROM PARAM_VALUES WHERE PARAM_CODE = 'DB_VER'"
        Dim loCmd As New SqlCommand(lsSQL, m_oCn)

        Dim loVal As Object

        Try

            m_oCn.Open()
            loVal = loCmd.ExecuteScalar()

            ' No DB_VER row gives Nothing, reported as "0.0.0".
            If loVal Is Nothing Then
                loVal = "0.0.0"
            End If
            m_oCn.Close()

        Catch e As Exception
            m_oCn = Nothing
            Return VSDShared.GetFailRetVal(VSDShared.GetMsg(e))
        End Try

        Dim bw As New BwxHandler

        bw.CreateBWXDoc()
        bw.InsertSection("RetVal")
        bw.InsertSecAttr("Sts", "O", "S")
        bw.InsertSecAttr("DBVer", CStr(loVal), "S")
        bw.InsertSecAttr("SrvVer_Major", VER_MAJOR, "I")
        bw.InsertSecAttr("SrvVer_Minor", VER_MINOR, "I")
        bw.InsertSecAttr("SrvVer_Rel", VER_RELEASE, "I")

        ' Unlike the list methods this reply is not zipped.
        Return bw.GetOuterXml()

    End Function

#End Region
#End Region

#Region " Users "
#Region " GetUsersList "
    ''' <summary>
    ''' Returns zipped BWX of users: all of them for -1, otherwise just aiUserID. The decrypted
    ''' password is filled in only for a single-user request; the full list leaves Pass empty.
    ''' </summary>
    Public Function GetUsersList(ByVal aiUserID As Integer) As Byte()

        Dim lsRet As String = Init()

        If lsRet <> "" Then
            Return VSDShared.Zip(VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1), m_Gen)
        End If

        WriteDBLogLine(eFuncNames.GetUsersList, "----------- GetUsersList(" & aiUserID & ")")

        If Not m_oDS Is Nothing Then
            m_oDS.Dispose()
        End If

        m_oDS = New DataSet
        Dim loDA As New SqlDataAdapter
        Dim lsSQL, lsWhere As String

        m_oCn = New SqlConnection(m_sConnStr)

        ' -1 leaves out the WHERE clause.
        If aiUserID = -1 Then
            lsWhere = ""
        Else
            lsWhere = " WHERE USER_ID = " & aiUserID
        End If

        lsSQL = "SELECT USER_ID AS UID, USER_NAME AS N, USER_FULL_NAME AS FNAME, USER_PASS AS PASS, USER_TYPE AS TYPE FROM USERS" & lsWhere & _
            " ORDER BY USER_NAME"

        loDA.SelectCommand = New SqlCommand(lsSQL, m_oCn)

        Try
            loDA.Fill(m_oDS)
        Catch e As Exception
            m_oCn = Nothing
            loDA = Nothing
            WriteDBLogLine(eFuncNames.GetUsersList, "ERROR: " & VSDShared.GetMsg(e))
            lsRet = VSDShared.GetFailRetVal(VSDShared.GetMsg(e))
            Return VSDShared.Zip(lsRet, m_Gen)
        End Try

        Dim bxh As New BwxHandler
        Dim loCrypt As New Encryptor
        Dim liLast As Integer = m_oDS.Tables(0).Rows.Count - 1
        Dim liLoop As Integer
        bxh.CreateBWXDoc()

        bxh.InsertSection("RetVal")
        bxh.InsertSecAttr("Sts", "O", "S")
        bxh.InsertSecAttr("Count", m_oDS.Tables(0).Rows.Count, "I")
        bxh.InsertSection("Results")

        For liLoop = 0 To liLast Step 1
            Dim lRow As DataRow = m_oDS.Tables(0).Rows(liLoop)
            bxh.InsertObject(CStr(lRow.Item("N")))
            bxh.InsertObjAttr("ID", CStr(lRow.Item("UID")), "I")
            bxh.InsertObjAttr("FName", CStr(IIf(lRow.Item("FNAME") Is System.DBNull.Value, "", lRow.Item("FNAME"))), "S")
            ' For one user the stored password is decrypted and trimmed; blank passwords come back
            ' as "".
            bxh.InsertObjAttr("Pass", If(aiUserID = -1, "", Trim(loCrypt.Decrypt(CStr(lRow.Item("PASS"))))), "S")
            bxh.InsertObjAttr("Type", CStr(lRow.Item("TYPE")), "I")
        Next

        lsRet = bxh.GetOuterXml()
        Return VSDShared.Zip(lsRet, m_Gen)


    End Function
#End Region

#Region " AddUser "
    ''' <summary>
    ''' Reads Name, FullName, Pass and Type from the User section of the BWX data. A name already
    ''' present is refused with Sts D and that UserID; otherwise the user is inserted and Sts O
    ''' returns the new UserID.
    ''' </summary>
    Public Function AddUser(ByVal aiSysUserID As Integer, ByVal asUserData As String) As String
        Dim lsCheckSql, lsSQL As String
        Dim loCmdCheck As SqlCommand

        Dim lsRet As String = Init()

        If lsRet <> "" Then
            Return VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)
        End If
        m_oCn = New SqlConnection(m_sConnStr)

        ' Duplicate names are checked without regard to user type.
        lsCheckSql = " SELECT USER_ID FROM USERS WHERE USER_NAME = @Name"

        loCmdCheck = New SqlCommand(lsCheckSql, m_oCn)

        loCmdCheck.Parameters.Add("@Name", SqlDbType.VarChar, 50)

        ' The new id is read back with @@IDENTITY in the same batch.
        lsSQL = "INSERT INTO USERS(USER_NAME, USER_PASS, USER_TYPE,USER_FULL_NAME, SYS_USER_ID)" & _
             " VALUES(@Name, @Pass, @Type, @FullName, @SysUserID); SELECT USER_ID FROM USERS" & _
             " WHERE USER_ID = @@IDENTITY"

        Dim loCmd As New SqlCommand(lsSQL, m_oCn)

        loCmd.Parameters.Add("@Name", SqlDbType.VarChar, 50)
        loCmd.Parameters.Add("@Pass", SqlDbType.NVarChar, 50)
        loCmd.Parameters.Add("@FullName", SqlDbType.VarChar, 100)
        loCmd.Parameters.Add("@Type", SqlDbType.SmallInt, 2)
        loCmd.Parameters.Add("@SysUserID", SqlDbType.Int, 4)

        Dim loCrypt As New Encryptor
        Dim lobwx As New BwxHandler

        ' LoadXml's return text is not checked; missing attributes come back from GetSecAttr as
        ' read.
        lobwx.LoadXml(asUserData)

        Dim lsName As String = lobwx.GetSecAttr("User", "Name")
        Dim lsFullName As String = lobwx.GetSecAttr("User", "FullName")
        ' An empty password is stored as three spaces before encryption, and GetUserID trims it
        ' back to "".
        Dim lsPass As String = loCrypt.Encrypt(CStr(IIf(lobwx.GetSecAttr("User", "Pass") = "", "   ", lobwx.GetSecAttr("User", "Pass"))))

        Dim lsType As String = lobwx.GetSecAttr("User", "Type")

        Dim loRetVal As Object
        Try

            loCmdCheck.Parameters("@Name").Value = lsName

            m_oCn.Open()
            loRetVal = loCmdCheck.ExecuteScalar()
            m_oCn.Close()

            ' Existing name: returns Sts D with its id and inserts nothing.
            If Not loRetVal Is Nothing Then

                Dim saRet() As String = New String() {"Sts", "Msg", "UserID"}
                Dim saVal() As String = New String() {"D", "User already exists.", CStr(loRetVal)}
                Dim saTyp() As String = New String() {"S", "S", "I"}

                Return VSDShared.GetRetVal(2, saRet, saVal, saTyp)
            End If

            loCmd.Parameters("@Name").Value = lsName
            loCmd.Parameters("@Pass").Value = lsPass
            loCmd.Parameters("@FullName").Value = lsFullName
            loCmd.Parameters("@Type").Value = lsType
            loCmd.Parameters("@SysUserID").Value = aiSysUserID

            m_oCn.Open()
            loRetVal = loCmd.ExecuteScalar()
            m_oCn.Close()

        Catch e As Exception

            m_oCn = Nothing
            Return VSDShared.GetFailRetVal(VSDShared.GetMsg(e))

        End Try

        Dim saRet2() As String = New String() {"Sts", "UserID"}
        Dim saVal2() As String = New String() {"O", CStr(loRetVal)}
        Dim saTyp2() As String = New String() {"S", "I"}

        Return VSDShared.GetRetVal(1, saRet2, saVal2, saTyp2)

    End Function
#End Region

#Region " EditUser "
    ''' <summary>
    ''' Updates full name, password, type and audit fields of the user whose UserID is in the BWX
    ''' data; the password is always rewritten.
    ''' </summary>
    Public Function EditUser(ByVal aiSysUserID As Integer, ByVal asUserData As String) As String

        Dim lsSQL As String
        Dim loCmd As SqlCommand

        Dim lsRet As String = Init()

        If lsRet <> "" Then
            Return VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)
        End If

        m_oCn = New SqlConnection(m_sConnStr)

        lsSQL = "UPDATE USERS " & _
                "SET USER_FULL_NAME = @FullName, USER_PASS = @Pass, USER_TYPE = @Type, SYS_USER_ID = @SysUserID, SYS_UPDATE_DATE=(convert(varchar,getdate(),106)) " & _
                "WHERE USER_ID = @UserID"

        loCmd = New SqlCommand(lsSQL, m_oCn)

        loCmd.Parameters.Add("@FullName", SqlDbType.VarChar, 100)
        loCmd.Parameters.Add("@Pass", SqlDbType.NVarChar, 50)
        loCmd.Parameters.Add("@Type", SqlDbType.SmallInt, 2)
        loCmd.Parameters.Add("@SysUserID", SqlDbType.Int, 4)
        loCmd.Parameters.Add("@UserID", SqlDbType.Int, 4)

        Dim loCrypt As New Encryptor
        Dim lobwx As New BwxHandler

        lobwx.LoadXml(asUserData)
        Dim lsFullName As String = lobwx.GetSecAttr("User", "FullName")

        ' Blank passwords are again stored as three spaces.
        Dim lsPass As String = loCrypt.Encrypt(CStr(IIf(lobwx.GetSecAttr("User", "Pass") = "", "   ", lobwx.GetSecAttr("User", "Pass"))))

        Dim lsType As String = lobwx.GetSecAttr("User", "Type")

        ' The target user id comes from the data, not from an argument.
        Dim lsID As String = lobwx.GetSecAttr("User", "UserID")

        Try

            loCmd.Parameters("@Pass").Value = lsPass
            loCmd.Parameters("@FullName").Value = lsFullName
            loCmd.Parameters("@Type").Value = lsType
            loCmd.Parameters("@SysUserID").Value = aiSysUserID
            loCmd.Parameters("@UserID").Value = lsID

            m_oCn.Open()
            loCmd.ExecuteNonQuery()
            m_oCn.Close()

        Catch e As Exception

            m_oCn = Nothing
            Return VSDShared.GetFailRetVal(VSDShared.GetMsg(e))
        End Try

        Return VSDShared.GetStsRetVal("", "O")

    End Function
#End Region

#Region " DelUser "
    ''' <summary>
    ''' Deletes a user by id and reports O even when no row matched.
    ''' </summary>
    Public Function DelUser(ByVal aiSysUserID As Integer, ByVal aiUserID As Integer) As String

        Dim lsSQL As String
        Dim loCmd As SqlCommand

        Dim lsRet As String = Init()

        If lsRet <> "" Then
            Return VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)
        End If

        m_oCn = New SqlConnection(m_sConnStr)

        lsSQL = "DELETE USERS WHERE USER_ID = @UserID"

        loCmd = New SqlCommand(lsSQL, m_oCn)

        loCmd.Parameters.Add("@UserID", SqlDbType.Int, 4)
        loCmd.Parameters("@UserID").Value = aiUserID

        Try

            m_oCn.Open()
            ' The affected row count is not checked.
            loCmd.ExecuteNonQuery()
            m_oCn.Close()

        Catch e As Exception

            m_oCn = Nothing
            Return VSDShared.GetFailRetVal(VSDShared.GetMsg(e))
        End Try

        Return VSDShared.GetStsRetVal("", "O")

    End Function
#End Region
#End Region

#Region " DB Conv Methods "

#Region " InitDBAndSrv "

    ''' <summary>
    ''' Setup entry. It calls Init with the catalog id, stored in the ini if it is missing there.
    ''' Then, in one transaction, it seeds the root category, the CATALOG parameter and the Admin
    ''' user when user 0 does not yet exist. Returns RunInit Y when seeding ran and N when it did
    ''' not, plus the database and server versions.
    ''' </summary>
    Public Function InitDBAndSrv(ByVal aiCatalogID As Integer, ByVal asCatalogName As String) As String

        Dim loVal As Object
        Dim loVer As Object
        ' The catalog argument makes Init write it to the ini when no numeric Catalog is stored.
        Dim lsRet As String = Init(aiCatalogID)

        If lsRet <> "" Then
            Return VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)
        End If

        InitCmdsForInitDB()

        Try
            ' A connection failure is reported separately, together with the masked connection
            ' string.
            m_oCn.Open()
        Catch e As Exception
            m_oCn = Nothing
            Return VSDShared.GetFailRetVal("Can't Connect to DB. Connection String: " & GetLogConnStr() & ". " & VSDShared.GetMsg(e))
        End Try

        Dim loTrans As SqlTransaction
        Try

            ' The named transaction covers the check, the seeding and the version read.
            loTrans = m_oCn.BeginTransaction("InitDB")

            m_oCmdGetAdmin.Transaction = loTrans
            loVal = m_oCmdGetAdmin.ExecuteScalar()


            ' No user 0 means an empty database; all three seeds run.
            If loVal Is Nothing Then

                m_oCmdInsMainCat.Transaction = loTrans
                m_oCmdInsMainCat.Parameters("@CatalogID").Value = aiCatalogID
                m_oCmdInsMainCat.Parameters("@CatalogName").Value = asCatalogName

                m_oCmdInsMainCat.ExecuteNonQuery()

                m_oCmdInsCatalog.Transaction = loTrans
                m_oCmdInsCatalog.Parameters("@CatalogID").Value = aiCatalogID

                m_oCmdInsCatalog.ExecuteNonQuery()

                Dim loCrypt As New Encryptor

                m_oCmdInsAdmin.Transaction = loTrans
                ' The admin password from the ini is encrypted before storing.
                m_oCmdInsAdmin.Parameters("@Pass").Value = loCrypt.Encrypt(m_sAdminPass)

                m_oCmdInsAdmin.ExecuteNonQuery()
                ' Y marks that seeding ran; otherwise loVal keeps the 'N' read from USERS.
                loVal = "Y"
            End If


            m_oCmdGetVer.Transaction = loTrans
            ' Missing version row is reported as "0.0.0".
            loVer = m_oCmdGetVer.ExecuteScalar()
            If loVer Is Nothing Then
                loVer = "0.0.0"
            End If

            loTrans.Commit()

            m_oCn.Close()

        Catch e As Exception
            If Not loTrans.Connection Is Nothing Then
                loTrans.Rollback()
            End If
            m_oCn = Nothing
            Return VSDShared.GetFailRetVal(VSDShared.GetMsg(e))
        End Try

        Dim bw As New BwxHandler

        bw.CreateBWXDoc()
        bw.InsertSection("RetVal")
        bw.InsertSecAttr("Sts", "O", "S")
        bw.InsertSecAttr("RunInit", CStr(loVal), "S")
        bw.InsertSecAttr("DBVer", CStr(loVer), "S")
        bw.InsertSecAttr("SrvVer_Major", VER_MAJOR, "I")
        bw.InsertSecAttr("SrvVer_Minor", VER_MINOR, "I")
        bw.InsertSecAttr("SrvVer_Rel", VER_RELEASE, "I")

        Return bw.GetOuterXml()

    End Function

#End Region

#Region " DBConvInsGarment "

    ''' <summary>
    ''' Brings one garment over from an older store. For the current catalog it checks
    ''' VSG_OLD_GARMENTS and GARMENTS. An entry with the same id and name returns GarSts E: mode 0
    ''' locks it for the caller, mode 1 makes a new garment instead. A free old id is reused, and
    ''' otherwise a new id is generated. Garments of other catalogs get a new id that keeps the
    ''' external catalog and old id. All changes share one transaction.
    ''' </summary>
    Public Function DBConvInsGarment(ByVal aiUserID As Integer, ByVal asMachineName As String, ByVal aiProcessID As Integer, ByVal aiOldGarmentID As Integer, ByVal aiGarmentCatalog As Integer, ByVal aiCategoryID As Integer, ByVal asGarmentName As String, ByVal aiMode As Integer) As String

        Dim lsRet As String = Init()
        Dim liID As Integer
        Dim loTrans As SqlTransaction
        Dim loCmdCheckGarment, loCmdOldName, loCmdUpdGar, loCmdInsGarOldID As SqlCommand

        If lsRet <> "" Then
            Return VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)
        End If

        WriteDBLogLine(eFuncNames.DBConvInsGarment, "Insert garment (" & aiUserID & ", " & asMachineName & ", " & aiOldGarmentID & ", " & aiGarmentCatalog & ", " & aiCategoryID & ", " & asGarmentName & ", " & aiMode & ")")

        Try
            ' Command setup failures go to the file log only, since nothing has run yet.
            InitCmdsForInsGar(loCmdCheckGarment, loCmdOldName, loCmdUpdGar, loCmdInsGarOldID)
        Catch e As Exception
            m_Gen.WriteLogLine("Error initializing commands. " & VSDShared.GetMsg(e))
            Return VSDShared.GetFailRetVal("Error initializing commands. " & VSDShared.GetMsg(e))
        End Try


        Dim lsRetVal As String
        Dim lbGetNewID As Boolean = False

        Try

            m_oCn.Open()

            loTrans = m_oCn.BeginTransaction("InsGarment")

            ' Only garments of the current catalog can keep their old id.
            If aiGarmentCatalog = m_iCurrCatalog Then

                loCmdCheckGarment.Transaction = loTrans

                loCmdCheckGarment.Parameters("@Name").Value = asGarmentName
                loCmdCheckGarment.Parameters("@OldID").Value = aiOldGarmentID

                ' The CASE always yields one of the three strings.
                lsRetVal = CStr(loCmdCheckGarment.ExecuteScalar())

                Select Case lsRetVal
                    Case "GARMENT_EXISTS"

                        lsRetVal = "E"
                        liID = aiOldGarmentID

                        ' Mode 0 takes the lock only while the garment is 'R'; zero affected rows
                        ' means it is locked and the whole transaction is rolled back with status
                        ' 'D'. Modes other than 0 and 1 return E without changes.
                        If aiMode = 0 Then  ' lock the existing garment id and go on
                            m_LockCmd.Transaction = loTrans
                            m_LockCmd.Parameters("@UserID").Value = aiUserID
                            m_LockCmd.Parameters("@MachineName").Value = asMachineName
                            m_LockCmd.Parameters("@GarmentID").Value = liID

                            Dim liVal As Integer = m_LockCmd.ExecuteNonQuery()

                            If liVal < 1 Then
                                loTrans.Rollback()
                                m_oCn.Close()

                                Return VSDShared.GetFailRetVal("Garment is currently locked.", 0, "D")
                            End If

                            loCmdUpdGar.Transaction = loTrans
                            loCmdUpdGar.Parameters("@UserID").Value = aiUserID
                            loCmdUpdGar.Parameters("@GarmentID").Value = liID

                            loCmdUpdGar.ExecuteNonQuery()

                        ElseIf aiMode = 1 Then  ' new garment id
                            ' Mode 1 turns an existing garment into a new-id case.
                            lbGetNewID = True
                        End If

                    ' The old id is free: the garment is created under it, locked to the caller,
                    ' with its old name recorded.
                    Case "CAN_USE_ID"

                        lsRetVal = "N"


                        liID = aiOldGarmentID

                        loCmdInsGarOldID.Transaction = loTrans
                        loCmdInsGarOldID.Parameters("@GarmentID").Value = liID
                        loCmdInsGarOldID.Parameters("@Catalog").Value = aiGarmentCatalog
                        loCmdInsGarOldID.Parameters("@Category").Value = aiCategoryID
                        loCmdInsGarOldID.Parameters("@UserID").Value = aiUserID
                        loCmdInsGarOldID.Parameters("@MachineName").Value = asMachineName
                        loCmdInsGarOldID.Parameters("@Name").Value = asGarmentName

                        loCmdInsGarOldID.ExecuteNonQuery()

                    ' The old id is taken by another garment or recorded under a different name.
                    Case "GET_NEW_ID"
                        lbGetNewID = True

                End Select

                If lbGetNewID Then
                    lsRetVal = "N"
                    ' _GetNewGarmentID rebuilds its commands but keeps m_oCn, so its inserts join
                    ' loTrans.
                    liID = _GetNewGarmentID(aiUserID, asMachineName, aiProcessID, loTrans)

                    loCmdOldName.Transaction = loTrans
                    loCmdOldName.Parameters("@GarmentID").Value = liID
                    loCmdOldName.Parameters("@Name").Value = asGarmentName

                    ' Records the old name against the new id.
                    loCmdOldName.ExecuteNonQuery()
                End If

            Else
                lsRetVal = "N"
                ' Other catalogs keep their catalog and old id as external values on a new
                ' garment.
                liID = _GetNewGarmentIDExt(aiUserID, aiGarmentCatalog, aiOldGarmentID, asMachineName, aiProcessID, loTrans)

                loCmdOldName.Transaction = loTrans
                loCmdOldName.Parameters("@GarmentID").Value = liID
                loCmdOldName.Parameters("@Name").Value = asGarmentName

                loCmdOldName.ExecuteNonQuery()

            End If

            ' One commit for whichever path ran.
            loTrans.Commit()
            m_oCn.Close()

        Catch e As VSDException
            If Not loTrans.Connection Is Nothing Then
                loTrans.Rollback()
            End If

            m_oCn = Nothing
            WriteDBLogLine(eFuncNames.DBConvInsGarment, "ERROR: " & e.Message)
            Return VSDShared.GetFailRetVal(e.Message)
        Catch e As Exception
            If Not loTrans Is Nothing AndAlso Not loTrans.Connection Is Nothing Then
                loTrans.Rollback()
            End If

            m_oCn = Nothing
            WriteDBLogLine(eFuncNames.DBConvInsGarment, "ERROR: " & VSDShared.GetMsg(e))
            Return VSDShared.GetFailRetVal(VSDShared.GetMsg(e))
        End Try

        Dim saRet() As String = New String() {"Sts", "GarSts", "IDinDB"}
        Dim saVal() As String = New String() {"O", lsRetVal, CStr(liID)}
        Dim saTyp() As String = New String() {"S", "S", "I"}

        Return VSDShared.GetRetVal(2, saRet, saVal, saTyp)

    End Function

#End Region

#End Region

#Region " Set Action "

#Region " SetAction "

    ''' <summary>
    ''' Core of the action protocol. It reads the garment's ACTION_STS and rejects a missing garment
    ''' ('F') or an unknown status. With abCheck it refuses any new action while another process
    ''' writes ('W') and a write while others read ('R'). For "N" it deletes the caller's own action
    ''' row, and finally it records the action. It uses aTrans when given, otherwise begins and
    ''' commits its own transaction on the open m_oCn. Failures raise VSDException after rolling
    ''' back only a transaction it began.
    ''' </summary>
    Private Function _SetAction(ByVal asRequestedAction As String, ByVal aiGarmentID As Integer, ByVal aiUserID As Integer, ByVal asMachineName As String, ByVal aiProcessID As Integer, ByRef aTrans As SqlTransaction, ByRef asSts As String, Optional ByVal abCheck As Boolean = True) As String

        Dim lbInternalTrans As Boolean = False

        ' aTrans is ByRef, so a transaction begun here is handed back to the caller's variable and
        ' seen by its handlers.
        If aTrans Is Nothing Then
            lbInternalTrans = True
            aTrans = m_oCn.BeginTransaction(IsolationLevel.RepeatableRead, "SetAction")
        End If

        ' asSts starts as 'F' and becomes 'D' on a conflict or 'O' on success.
        asSts = "F"

        Dim loCmdDel, loCmdGetGarmentAction, loCmdSetAction As SqlCommand

        Try

            ' Commands are rebuilt per call because the SQL depends on the requested action.
            InitCmdsForSetAction(asRequestedAction, loCmdGetGarmentAction, loCmdSetAction, loCmdDel)

            loCmdGetGarmentAction.Transaction = aTrans
            loCmdGetGarmentAction.Parameters("@GarmentID").Value = aiGarmentID

            ' CStr turns a missing result into "", which fails the status test below.
            Dim lsVal As String = CStr(loCmdGetGarmentAction.ExecuteScalar())

            ' No status row: the garment does not exist.
            If lsVal = "F" Then
                WriteDBLogLine(eFuncNames.SetAction, "ERROR: Garment not exists")
                If lbInternalTrans Then
                    aTrans.Rollback()
                End If

                Throw New VSDException("Garment not exists")
            End If

            ' Only W, R and N are valid stored statuses.
            If lsVal <> "W" And lsVal <> "R" And lsVal <> "N" Then
                WriteDBLogLine(eFuncNames.SetAction, "ERROR: Invalid Garment action status '" & lsVal & "'")
                If lbInternalTrans Then
                    aTrans.Rollback()
                End If
                Throw New VSDException(" Invalid Garment action status'" & lsVal & "'")
            End If

            ' Outcomes: current 'N' allows R or W; current 'R' allows R and refuses W; current 'W'
            ' refuses both. "N" is never refused here.
            If abCheck And asRequestedAction <> "N" Then

                Dim lsErrTmp As String = ""

                ' An active writer blocks every new action.
                If lsVal = "W" Then
                    lsErrTmp = "Garment is now updated by another user. Please try again later."

                ElseIf lsVal = "R" And asRequestedAction = "W" Then
                    lsErrTmp = "Can't save Garment. It is currently read by another user. Please try again later."
                End If

                If lsErrTmp <> "" Then

                    asSts = "D"
                    WriteDBLogLine(eFuncNames.SetAction, lsErrTmp)
                    If lbInternalTrans Then
                        aTrans.Rollback()
                    End If
                    Throw New VSDException(lsErrTmp)
                End If
            End If


            ' "N" first removes the caller's own row; if none matches, the cancel is refused and
            ' nothing else changes.
            If asRequestedAction = "N" Then

                loCmdDel.Transaction = aTrans
                loCmdDel.Parameters("@GarmentID").Value = aiGarmentID
                loCmdDel.Parameters("@UserID").Value = aiUserID
                loCmdDel.Parameters("@Machine").Value = asMachineName
                loCmdDel.Parameters("@Process").Value = aiProcessID

                ' Rows deleted; zero means the action was not set by this user, machine and
                ' process.
                Dim liVal As Integer = loCmdDel.ExecuteNonQuery()

                If liVal < 1 Then
                    WriteDBLogLine(eFuncNames.SetAction, "ERROR: Action can't be cancelled. It was not set by current user/machine/process.")
                    If lbInternalTrans Then
                        aTrans.Rollback()
                    End If

                    Throw New VSDException("Action can't be cancelled. It was not set by current user/machine/process")
                End If

            End If

            ' For "N" this resets the status only once no action rows remain; otherwise it adds
            ' the caller's row and sets the status.
            loCmdSetAction.Transaction = aTrans
            loCmdSetAction.Parameters("@ActionID").Value = asRequestedAction
            loCmdSetAction.Parameters("@GarmentID").Value = aiGarmentID
            loCmdSetAction.Parameters("@UserID").Value = aiUserID
            loCmdSetAction.Parameters("@Machine").Value = asMachineName
            loCmdSetAction.Parameters("@Process").Value = aiProcessID

            ' The affected row count is not used.
            loCmdSetAction.ExecuteNonQuery()

            If lbInternalTrans Then
                aTrans.Commit()
            End If
            ' Reached only after every step succeeded.
            asSts = "O"
        Catch e As Exception
            ' Rolls back only a transaction begun here, and only if it is still open.
            If Not aTrans.Connection Is Nothing And lbInternalTrans Then
                aTrans.Rollback()
            End If

            Throw e
        End Try

    End Function

    ''' <summary>
    ''' Public wrapper that runs _SetAction on a new connection with its own transaction and returns
    ''' a status reply carrying 'O', 'D' or 'F'.
    ''' </summary>
    Public Function SetAction(ByVal asAction As String, ByVal aiGarmentID As Integer, ByVal aiUserID As Integer, ByVal asMachineName As String, ByVal aiProcessID As Integer) As String
        Dim lsRet As String

        lsRet = Init()

        If lsRet <> "" Then
            Return VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)
        End If

        WriteDBLogLine(eFuncNames.SetAction, "----------- SetAction(" & asAction & ", " & aiGarmentID & ", " & aiUserID & ", " & asMachineName & ", " & aiProcessID & ")")

        Dim loTrans As SqlTransaction
        Dim lsSts As String

        Try

            m_oCn = New SqlConnection(m_sConnStr)
            m_oCn.Open()

            ' loTrans is Nothing going in, so _SetAction begins and commits its own transaction.
            _SetAction(asAction, aiGarmentID, aiUserID, asMachineName, aiProcessID, loTrans, lsSts)

            m_oCn.Close()

        Catch ve As VSDException
            ' loTrans was filled through ByRef by _SetAction; its rollback already cleared
            ' Connection, so this test skips a second rollback.
            If Not loTrans.Connection Is Nothing Then
                loTrans.Rollback()
            End If

            m_oCn.Close()
            m_oCn = Nothing
            WriteDBLogLine(eFuncNames.SetAction, "ERROR: " & ve.Message)
            Return VSDShared.GetStsRetVal(ve.Message, lsSts)
        Catch e As Exception

            If Not loTrans Is Nothing AndAlso Not loTrans.Connection Is Nothing Then
                loTrans.Rollback()
            End If

            m_oCn.Close()
            m_oCn = Nothing
            WriteDBLogLine(eFuncNames.SetAction, "ERROR: " & VSDShared.GetMsg(e))
            Return VSDShared.GetStsRetVal(VSDShared.GetMsg(e), lsSts)
        End Try

        ' Success returns the 'O' set by _SetAction.
        Return VSDShared.GetStsRetVal("", lsSts)
    End Function

#End Region

#Region " CleanAction "

    ''' <summary>
    ''' Housekeeping for abandoned actions: in one SQL transaction it deletes action rows started
    ''' more than 5 minutes ago, then resets ACTION_STS to 'N' for garments left with no action
    ''' rows.
    ''' </summary>
    Public Function CleanAction() As String

        Dim lsSQL As String
        Dim loCmd As SqlCommand

        Dim lsRet As String = Init()

        If lsRet <> "" Then
            Return VSDShared.GetFailRetVal("In DL Init:" & lsRet, 1)
        End If

        WriteDBLogLine(eFuncNames.CleanAction, "----------- CleanAction()")

        m_oCn = New SqlConnection(m_sConnStr)

        ' DATEDIFF counts minute boundaries crossed, so a start at 10:00:59 checked at 10:06:00
        ' gives 6 and the row is deleted. The leading SELECT's result is not read.
        lsSQL = "SET TRANSACTION ISOLATION LEVEL REPEATABLE READ;" & _
                "BEGIN TRANSACTION;" & _
                "SELECT GARMENT_ID FROM GARMENTS_STS WHERE ACTION_STS <> 'N';" & _
                "DELETE FROM GARMENTS_ACTIONS " & _
                "WHERE DATEDIFF(mi, ACTION_START_TIME, GETDATE()) > 5;" & _
                "UPDATE GARMENTS_STS SET ACTION_STS = 'N' " & _
                "WHERE ACTION_STS <> 'N' " & _
                "AND NOT EXISTS (SELECT 1 FROM GARMENTS_ACTIONS " & _
                "                WHERE GARMENTS_STS.GARMENT_ID = GARMENTS_ACTIONS.GARMENT_ID);" & _
                "COMMIT;"

        loCmd = New SqlCommand(lsSQL, m_oCn)

        Try
            m_oCn.Open()

            ' The whole batch, with its own BEGIN and COMMIT, runs as one call.
            loCmd.ExecuteNonQuery()

            m_oCn.Close()

        Catch e As Exception
            m_oCn = Nothing
            WriteDBLogLine(eFuncNames.CleanAction, "ERROR: " & VSDShared.GetMsg(e))
            Return VSDShared.GetFailRetVal(VSDShared.GetMsg(e), 1)
        End Try

        Return VSDShared.GetStsRetVal("", "O")

    End Function


    ''' <summary>
    ''' Values are written to DL_LOG.FUNC_ID by WriteDBLogLine.
    ''' </summary>
    Protected Enum eFuncNames

        ''' <summary>
        ''' Unknown is not passed by any caller in this class.
        ''' </summary>
        Unknown = -1

        ''' <summary>
        ''' Only AddCategory has an explicit value and the rest count up from it, e.g. GetGarment is
        ''' 12 and CleanAction 47. Inserting a member anywhere but the end changes the meaning of
        ''' ids already logged.
        ''' </summary>
        AddCategory = 1
        CheckLockStsAndSetAction
        DBUpdGarmentDataGetTime
        DelCategory
        DeleteImgFiles
        DelGarment
        EditCategory
        GetBinFileNames
        GetCategoriesList
        GetDBName
        GetErrorsMsg
        GetGarment
        GetGarmentsList
        GetMachineName
        GetNewGarmentID
        GetNewGarmentIDExt
        GetRetVal
        GetUserID
        Init
        InitCheckExtCmd
        InitCheckLockCmd
        InitCmdsForDel
        InitCmdsForNewID
        InitCmdsForNewIDExt
        InitCmdsForSave
        InitCmdsGetBinFiles
        InitCmdsGetGar
        InitCmdsUnlockGar
        InitConnection
        IsGarmentInDB
        LoadDefTables
        ReadImgFile
        SaveGarment
        SaveNewGarment
        TransformSubTree
        SetChildrenDef
        SetDefinitions
        SetGarmentSchema
        StartGarmentFilesUpload
        UnlockGarment
        WriteDBLogLine
        WriteImgFile
        GetLog
        GetUsersList
        DBConvInsGarment
        SetAction
        CleanAction
    End Enum

#End Region

#End Region

End Class
