Imports System.IO

''' <summary>
''' The settings file (a BWX document: sections of Atr values) and the text log.
''' String results are "" on success and the error's text otherwise.
''' </summary>
Public Class Gen

    Private m_oIni As BwxHandler
    Private m_sIniPath As String

    ' The log file that WriteLogLine appends to
    Public Property LogName() As String

    Public Function OpenIniFile(ByVal asPath As String) As String
        Dim loIni As New BwxHandler
        Try
            Dim lsRet As String = loIni.LoadXml(File.ReadAllText(asPath))
            If lsRet <> "" Then
                Return lsRet
            End If
        Catch e As Exception
            Return e.Message
        End Try
        m_oIni = loIni
        m_sIniPath = asPath
        Return ""
    End Function

    ' A missing key reads as ""
    Public Function GetIniStrValue(ByVal asSection As String, ByVal asKey As String) As String
        Return m_oIni.GetSecAttr(asSection, asKey)
    End Function

    ' The value is stored encrypted with Encryptor
    Public Function GetIniStrValue_Enc(ByVal asSection As String, ByVal asKey As String) As String
        Dim lsVal As String = GetIniStrValue(asSection, asKey)
        If lsVal = "" Then
            Return ""
        End If
        Return New Encryptor().Decrypt(lsVal)
    End Function

    Public Function SetIniStrValue(ByVal asSection As String, ByVal asKey As String, ByVal asValue As String) As String
        Try
            m_oIni.SetSecAttr(asSection, asKey, asValue)
            Return ""
        Catch e As Exception
            Return e.Message
        End Try
    End Function

    Public Function SaveIniFile() As String
        Try
            m_oIni.Save(m_sIniPath)
            Return ""
        Catch e As Exception
            Return e.Message
        End Try
    End Function

    Public Sub CloseIniFile()
        m_oIni = Nothing
        m_sIniPath = Nothing
    End Sub

    ' Appends a time-stamped line to LogName
    Public Function WriteLogLine(ByVal asMsg As String) As String
        Try
            File.AppendAllText(LogName, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & asMsg & Environment.NewLine)
            Return ""
        Catch e As Exception
            Return e.Message
        End Try
    End Function

End Class
