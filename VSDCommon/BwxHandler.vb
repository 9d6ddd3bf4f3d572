Imports System.Xml

''' <summary>
''' Builds and reads BWX documents: a BW_XML root whose Obj elements (named by N) are the
''' sections, each holding Atr values (N, V, T) and Obj objects of its own.
''' </summary>
Public Class BwxHandler

    ''' <summary>
    ''' The document every member works on. It is Nothing until CreateBWXDoc or LoadXml runs, and
    ''' each of those replaces it whole, dropping whatever was built or loaded before.
    ''' </summary>
    Private m_oDoc As XmlDocument
    ''' <summary>
    ''' The target of InsertSecAttr, InsertObject and InsertSectionInnerXml. Only InsertSection sets
    ''' it, so calling any of those before a section exists fails on Nothing.
    ''' </summary>
    Private m_oSection As XmlElement
    ''' <summary>
    ''' The target of InsertObjAttr. InsertSection clears it, so InsertObject must come after each
    ''' new section before object values can be added.
    ''' </summary>
    Private m_oObject As XmlElement
    ''' <summary>
    ''' The reading cursor, an index into Sections(). LoadXml sets it to 0 through MoveFirstSec, and
    ''' MoveNextSec only ever adds to it.
    ''' </summary>
    Private m_iSecPos As Integer

    Public Sub CreateBWXDoc()
        m_oDoc = New XmlDocument
        m_oDoc.AppendChild(m_oDoc.CreateElement("BW_XML"))
        m_oSection = Nothing
        m_oObject = Nothing
    End Sub

    Public Sub InsertSection(ByVal asName As String)
        ' A new Obj is appended even when a section of that name already exists; FindSection later
        ' returns only the first of such duplicates.
        m_oSection = NewObj(m_oDoc.DocumentElement, asName)
        m_oObject = Nothing
    End Sub

    Public Sub InsertSecAttr(ByVal asName As String, ByVal asValue As String, ByVal asType As String)
        NewAtr(m_oSection, asName, asValue, asType)
    End Sub

    Public Sub InsertObject(ByVal asName As String)
        m_oObject = NewObj(m_oSection, asName)
    End Sub

    Public Sub InsertObjAttr(ByVal asName As String, ByVal asValue As String, ByVal asType As String)
        NewAtr(m_oObject, asName, asValue, asType)
    End Sub

    ' The root's children of asXml (a DataSet's Obj elements) become objects of the current section
    Public Sub InsertSectionInnerXml(ByVal asXml As String)
        Dim loSrc As New XmlDocument
        loSrc.LoadXml(asXml)
        For Each loNode As XmlNode In loSrc.DocumentElement.ChildNodes
            ' ImportNode with deep True copies each child, of any node kind, into m_oDoc, since
            ' nodes of another document cannot be appended as they are; asXml needs a root element
            ' or LoadXml throws.
            m_oSection.AppendChild(m_oDoc.ImportNode(loNode, True))
        Next
    End Sub

    Public Function GetOuterXml() As String
        Return m_oDoc.OuterXml
    End Function

    Public Function LoadXml(ByVal asXml As String) As String
        Try
            m_oDoc = New XmlDocument
            m_oDoc.LoadXml(asXml)
            MoveFirstSec()
            Return ""
        Catch e As Exception
            ' On failure an empty document is kept, so Sections() finds nothing and EOF reads True
            ' at once; the error's text is returned instead of thrown.
            m_oDoc = New XmlDocument
            Return e.Message
        End Try
    End Function

    Friend Sub Save(ByVal asFile As String)
        m_oDoc.Save(asFile)
    End Sub

    Public Sub MoveFirstSec()
        m_iSecPos = 0
    End Sub

    Public Sub MoveNextSec()
        m_iSecPos += 1
    End Sub

    Public ReadOnly Property EOF() As Boolean
        Get
            ' With two sections, after MoveFirstSec and two MoveNextSec the position is 2, and 2
            ' >= 2 gives True. Sections() is queried anew on every read.
            Return m_iSecPos >= Sections().Count
        End Get
    End Property

    Public ReadOnly Property SecName() As String
        Get
            ' Read only while EOF is False. Sections added by SetSecAttr go at the end of the
            ' root, so they do not shift the positions of earlier ones.
            Return CType(Sections()(m_iSecPos), XmlElement).GetAttribute("N")
        End Get
    End Property

    ' "" when the section or its value is not there
    Public Function GetSecAttr(ByVal asSection As String, ByVal asAttr As String) As String
        Dim loAtr As XmlElement = FindAtr(asSection, asAttr)
        If loAtr Is Nothing Then
            Return ""
        End If
        Return loAtr.GetAttribute("V")
    End Function

    Friend Sub SetSecAttr(ByVal asSection As String, ByVal asAttr As String, ByVal asValue As String)
        Dim loAtr As XmlElement = FindAtr(asSection, asAttr)
        If loAtr Is Nothing Then
            Dim loSec As XmlElement = FindSection(asSection)
            If loSec Is Nothing Then
                loSec = NewObj(m_oDoc.DocumentElement, asSection)
            End If
            ' A value created here always gets type S, and a missing section is appended at the
            ' end of the root.
            NewAtr(loSec, asAttr, asValue, "S")
        Else
            ' Only V changes; the value's existing T stays as it was.
            loAtr.SetAttribute("V", asValue)
        End If
    End Sub

    ' The root's Obj elements; none when the document did not load
    Private Function Sections() As XmlNodeList
        Return m_oDoc.SelectNodes("/*/Obj")
    End Function

    Private Function FindSection(ByVal asSection As String) As XmlElement
        For Each loSec As XmlElement In Sections()
            If loSec.GetAttribute("N") = asSection Then
                Return loSec
            End If
        Next
        Return Nothing
    End Function

    Private Function FindAtr(ByVal asSection As String, ByVal asAttr As String) As XmlElement
        Dim loSec As XmlElement = FindSection(asSection)
        If loSec Is Nothing Then
            Return Nothing
        End If
        ' Atr is relative to the section, so only its direct Atr children are searched, not those
        ' inside its Obj objects; the first match wins.
        For Each loAtr As XmlElement In loSec.SelectNodes("Atr")
            If loAtr.GetAttribute("N") = asAttr Then
                Return loAtr
            End If
        Next
        Return Nothing
    End Function

    Private Function NewObj(ByVal aoParent As XmlElement, ByVal asName As String) As XmlElement
        Dim loEl As XmlElement = m_oDoc.CreateElement("Obj")
        loEl.SetAttribute("N", asName)
        aoParent.AppendChild(loEl)
        Return loEl
    End Function

    Private Sub NewAtr(ByVal aoParent As XmlElement, ByVal asName As String, ByVal asValue As String, ByVal asType As String)
        ' Name, value and type are stored as XML attributes, so XmlDocument escapes quotes and
        ' angle brackets when the document is written out.
        Dim loEl As XmlElement = m_oDoc.CreateElement("Atr")
        loEl.SetAttribute("N", asName)
        loEl.SetAttribute("V", asValue)
        loEl.SetAttribute("T", asType)
        aoParent.AppendChild(loEl)
    End Sub

End Class
