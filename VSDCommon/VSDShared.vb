Imports System.IO
Imports System.IO.Compression
Imports System.Text

''' <summary>
''' Shared helpers of the server parts: the BWX replies (RetVal section with Sts O, F or D),
''' error messages, and the GZip packing of replies, garment data and image files.
''' </summary>
Public Class VSDShared

    ' The text encodings of packed data; ANSI is the system's default code page
    Public Enum EncodingVals
        ANSI
    End Enum

    ' The exception's message, followed by those of its inner exceptions
    Public Shared Function GetMsg(ByVal e As Exception) As String
        Dim lsMsg As String = e.Message
        Dim loInner As Exception = e.InnerException
        While Not loInner Is Nothing
            lsMsg &= " " & loInner.Message
            loInner = loInner.InnerException
        End While
        Return lsMsg
    End Function

    ' A RetVal section with the values 0 to aiLast of the three arrays
    Public Shared Function GetRetVal(ByVal aiLast As Integer, ByVal asNames() As String, ByVal asValues() As String, ByVal asTypes() As String) As String
        Dim loBwx As New BwxHandler
        loBwx.CreateBWXDoc()
        loBwx.InsertSection("RetVal")
        For liLoop As Integer = 0 To aiLast
            loBwx.InsertSecAttr(asNames(liLoop), asValues(liLoop), asTypes(liLoop))
        Next
        Return loBwx.GetOuterXml()
    End Function

    Public Shared Function GetStsRetVal(ByVal asMsg As String, ByVal asSts As String) As String
        Return GetRetVal(1, New String() {"Sts", "Msg"}, New String() {asSts, asMsg}, New String() {"S", "S"})
    End Function

    ' A failure reply; aiErrType tells the caller's kind of error (1: set-up or system)
    Public Shared Function GetFailRetVal(ByVal asMsg As String, Optional ByVal aiErrType As Integer = 0, Optional ByVal asSts As String = "F") As String
        Return GetRetVal(2, New String() {"Sts", "Msg", "ErrType"}, New String() {asSts, asMsg, CStr(aiErrType)}, New String() {"S", "S", "I"})
    End Function

    ' Packs a text; Nothing (and a log line) on failure
    Public Shared Function Zip(ByVal asText As String, ByVal aoGen As Gen) As Byte()
        Try
            Return Pack(Encoding.Default.GetBytes(asText))
        Catch e As Exception
            aoGen.WriteLogLine("ERROR in Zip: " & GetMsg(e))
            Return Nothing
        End Try
    End Function

    Public Shared Function Unzip(ByVal abData As Byte(), ByRef asText As String, ByVal aeEncoding As EncodingVals) As String
        Try
            asText = Encoding.Default.GetString(Unpack(abData))
            Return "OK"
        Catch e As Exception
            Return "ERROR in Unzip: " & GetMsg(e)
        End Try
    End Function

    Public Shared Function ReadAndZip(ByVal asFile As String, ByRef abData As Byte()) As String
        Try
            abData = Pack(File.ReadAllBytes(asFile))
            Return "OK"
        Catch e As Exception
            Return "ERROR in ReadAndZip: " & GetMsg(e)
        End Try
    End Function

    Public Shared Function UnzipAndWrite(ByVal abData As Byte(), ByVal asFile As String) As String
        Try
            File.WriteAllBytes(asFile, Unpack(abData))
            Return "OK"
        Catch e As Exception
            Return "ERROR in UnzipAndWrite: " & GetMsg(e)
        End Try
    End Function

    Private Shared Function Pack(ByVal abData As Byte()) As Byte()
        Using loOut As New MemoryStream
            Using loZip As New GZipStream(loOut, CompressionMode.Compress)
                loZip.Write(abData, 0, abData.Length)
            End Using
            Return loOut.ToArray()
        End Using
    End Function

    Private Shared Function Unpack(ByVal abData As Byte()) As Byte()
        Using loIn As New GZipStream(New MemoryStream(abData), CompressionMode.Decompress)
            Using loOut As New MemoryStream
                loIn.CopyTo(loOut)
                Return loOut.ToArray()
            End Using
        End Using
    End Function

End Class
