' Wraps one XmlDocument whose root element holds Obj elements as sections, and Obj elements nested
' inside them as objects, each carrying Atr children with N, V and T attributes. A document comes
' from OpenFile, LoadXml or CreateBWXDoc and is then read by name lookups or built with Insert
' calls; Save writes it back to the name given to OpenFile. The Insert calls lean on two cursors:
' InsertSection sets the current section, InsertObject adds under it and sets the current object,
' and InsertChildObject nests under that object. MoveFirstSec and MoveNextSec walk the root's
' children and set EOF. Most failures come back as GetMsg text, with an empty string meaning
' success.
Option Strict Off
Imports System.Xml
Imports SolriTec.ZENTARELShared
Imports System.IO


Public Class BwxHandler
    ''' <summary>
    ''' Set only by OpenFile and read by Save; LoadXml and CreateBWXDoc leave it as it was.
    ''' </summary>
    Private m_sFileName As String
    Private m_oDoc As XmlDocument
    ''' <summary>
    ''' Set by InsertSection, MoveFirstSec, MoveNextSec and by SetSecAttr when it creates a section;
    ''' InsertSecAttr, InsertObject, InsertSectionInnerXml and SecName all work on it.
    ''' </summary>
    Private m_currSection As XmlNode
    ''' <summary>
    ''' Set only by InsertObject and InsertChildObject, so GetObjAttr and InsertObjAttr need one of
    ''' those to have run first.
    ''' </summary>
    Private m_currObj As XmlNode
    Private m_bEOF As Boolean
    Enum bwxOpenMode
        Read = 0
        Write = 1
    End Enum
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The document and file name are replaced before the open is tried, so a failed open leaves an
    ''' empty document behind.
    ''' </summary>
    Public Function OpenFile(ByVal asFileName As String) As String
        Dim theFileStream As FileStream

        m_oDoc = New XmlDocument
        ' With no resolver, Load fetches no external DTDs or entities.
        m_oDoc.XmlResolver = Nothing
        m_sFileName = asFileName

        Try
            theFileStream = System.IO.File.OpenRead(asFileName)
        Catch e As Exception
            Return GetMsg(e)
        End Try

        Try
            m_oDoc.Load(theFileStream)
        Catch e As Exception
            ' Whatever the document holds after the failed parse is appended to the message.
            Return GetMsg(e) + " XML:" + m_oDoc.OuterXml
        Finally
            ' Runs after both a good load and a parse failure, so the file handle is released
            ' either way.
            theFileStream.Close()
        End Try

        Return ""

    End Function
    Public Function Save() As String
        Dim theFileStream As FileStream

        Try
            ' FileMode.Create makes the file or truncates an existing one before writing.
            theFileStream = System.IO.File.Open(m_sFileName, FileMode.Create, FileAccess.Write)
        Catch e As Exception
            Return GetMsg(e)
        End Try

        Try
            m_oDoc.Save(theFileStream)
        Catch e As Exception
            Return GetMsg(e) + " XML:" + m_oDoc.OuterXml
        Finally
            theFileStream.Close()
        End Try

        Return ""

    End Function
    Public Function LoadXml(ByVal asXML As String) As String
        m_oDoc = New XmlDocument
        m_oDoc.XmlResolver = Nothing
        Try
            m_oDoc.LoadXml(asXML)
        Catch e As Exception
            Return GetMsg(e)
        End Try

        Return ""
    End Function
    Public Function GetSecAttr(ByVal asSectionName As String, ByVal asAttrName As String) As String
        Dim xmlThisNode As XmlNode
        Dim vThisNode As Object
        Dim xmlRoot As XmlNode

        vThisNode = "Obj[@N=""" + asSectionName + """]/Atr [@N=""" + asAttrName + """]"
        ' The document element is the root that sections are searched under, so an XML
        ' declaration or comment before it is passed over.
        xmlRoot = m_oDoc.DocumentElement
        If xmlRoot Is Nothing Then
            Return ""
        End If

        xmlThisNode = xmlRoot.SelectSingleNode(vThisNode)

        If xmlThisNode Is Nothing Then
            Return ""
        End If
        ' The matched Atr must carry a V attribute, or this line throws.
        Return xmlThisNode.Attributes("V").Value
    End Function
    Public Function GetObjAttr(ByVal asAttrName As String) As String
        Dim xmlThisNode As XmlNode
        Dim vThisNode As Object


        ' The path is relative to the current object, so only its direct Atr children are found.
        vThisNode = "Atr [@N=""" + asAttrName + """]"
        xmlThisNode = m_currObj.SelectSingleNode(vThisNode)

        If xmlThisNode Is Nothing Then
            Return ""
        End If
        Return xmlThisNode.Attributes("V").Value
    End Function
    Public Function GetGarmentTime() As String
        Dim xmlThisNode As XmlNode
        Dim vThisNode As Object
        Dim xmlRoot As XmlNode

        vThisNode = "Garment"
        xmlRoot = m_oDoc.DocumentElement
        If xmlRoot Is Nothing Then
            Return ""
        End If

        xmlThisNode = xmlRoot.SelectSingleNode(vThisNode)

        If xmlThisNode Is Nothing Then
            Return ""
        End If
        ' Reads the TM attribute of the first Garment child of the root.
        Return xmlThisNode.Attributes("TM").Value
    End Function
    Public Function CloseFile()
        m_oDoc = Nothing
    End Function
    ''' <summary>
    ''' The cursors are not cleared, so call InsertSection before InsertSecAttr or InsertObject on
    ''' the new document.
    ''' </summary>
    Public Sub CreateBWXDoc()
        m_oDoc = New XmlDocument
        m_oDoc.AppendChild(m_oDoc.CreateNode(XmlNodeType.Element, "", "BW_XML", ""))
    End Sub
    ''' <summary>
    ''' No check is made for an existing section of the same name; adding "Hdr" twice gives two
    ''' sections, and name lookups only ever reach the first.
    ''' </summary>
    Public Function InsertSection(ByVal asName As String) As Integer
        Dim theNode As XmlNode
        Dim theAttr As XmlAttribute

        theNode = m_oDoc.CreateElement("Obj")
        theAttr = m_oDoc.CreateAttribute("N")
        theAttr.Value = asName
        theNode.Attributes.Append(theAttr)
        m_currSection = m_oDoc.DocumentElement.AppendChild(theNode)

    End Function
    ''' <summary>
    ''' Always appends, even when an Atr of that name exists; GetSecAttr will then return the
    ''' earlier one.
    ''' </summary>
    Public Function InsertSecAttr(ByVal asName As String, ByVal asValue As String, ByVal asType As String) As Integer
        Dim theNode As XmlNode
        Dim newAttr As XmlAttribute


        theNode = m_oDoc.CreateElement("Atr")
        newAttr = m_oDoc.CreateAttribute("N")
        newAttr.Value = asName
        theNode.Attributes.Append(newAttr)
        newAttr = m_oDoc.CreateAttribute("V")
        newAttr.Value = asValue
        theNode.Attributes.Append(newAttr)
        newAttr = m_oDoc.CreateAttribute("T")
        newAttr.Value = asType
        theNode.Attributes.Append(newAttr)
        m_currSection.AppendChild(theNode)


    End Function
    Public Function InsertObjAttr(ByVal asName As String, ByVal asValue As String, ByVal asType As String) As Integer
        Dim theNode As XmlNode
        Dim newAttr As XmlAttribute


        theNode = m_oDoc.CreateElement("Atr")
        newAttr = m_oDoc.CreateAttribute("N")
        newAttr.Value = asName
        theNode.Attributes.Append(newAttr)
        newAttr = m_oDoc.CreateAttribute("V")
        newAttr.Value = asValue
        theNode.Attributes.Append(newAttr)
        newAttr = m_oDoc.CreateAttribute("T")
        newAttr.Value = asType
        theNode.Attributes.Append(newAttr)
        m_currObj.AppendChild(theNode)


    End Function
    ''' <summary>
    ''' Appends under the current section and makes the new Obj the current object.
    ''' </summary>
    Public Function InsertObject(ByVal asName As String) As Integer
        Dim theNode As XmlNode
        Dim theAttr As XmlAttribute

        theNode = m_oDoc.CreateElement("Obj")
        theAttr = m_oDoc.CreateAttribute("N")
        theAttr.Value = asName
        theNode.Attributes.Append(theAttr)
        m_currObj = m_currSection.AppendChild(theNode)

    End Function
    ''' <summary>
    ''' Each call moves the current object one level deeper, so repeated calls nest rather than add
    ''' siblings; InsertObject is the shown way back to section level.
    ''' </summary>
    Public Function InsertChildObject(ByVal asName As String) As Integer
        Dim theNode As XmlNode
        Dim theAttr As XmlAttribute

        theNode = m_oDoc.CreateElement("Obj")
        theAttr = m_oDoc.CreateAttribute("N")
        theAttr.Value = asName
        theNode.Attributes.Append(theAttr)
        m_currObj = m_currObj.AppendChild(theNode)

    End Function

    ''' <summary>
    ''' Replaces all children of the current section. A parse error in asXml is not caught here and
    ''' propagates to the caller, unlike LoadXml.
    ''' </summary>
    Public Function InsertSectionInnerXml(ByVal asXml As String) As Integer
        Dim xmlRep As XmlDocument
        Dim NodeTo As XmlNode

        xmlRep = New XmlDocument
        xmlRep.XmlResolver = Nothing
        xmlRep.LoadXml(asXml)
        NodeTo = xmlRep.DocumentElement
        ' Only the children of the parsed fragment's root element are copied, so that element
        ' is dropped. For example, "<X><Atr N=""a""/></X>" leaves the section holding just the
        ' Atr. The section's own N attribute is kept because InnerXml replaces children only.
        m_currSection.InnerXml = NodeTo.InnerXml
    End Function
    Public Function GetOuterXml() As String
        Return m_oDoc.OuterXml
    End Function
    Public Function GetInnerXml() As String
        Return m_oDoc.InnerXml
    End Function
    ''' <summary>
    ''' Returns only the children's markup of the first top-level section with that name, so a
    ''' missing section and an empty one both give "".
    ''' </summary>
    Public Function GetSecInnerXml(ByVal asSecName As String) As String
        Dim vThisNode As Object
        Dim xmlRoot As XmlNode
        Dim xmlThisNode As XmlNode
        vThisNode = "Obj[@N=""" + asSecName + """]"
        xmlRoot = m_oDoc.DocumentElement
        If xmlRoot Is Nothing Then
            Return ""
        End If

        xmlThisNode = xmlRoot.SelectSingleNode(vThisNode)

        If xmlThisNode Is Nothing Then
            Return ""
        End If
        Return xmlThisNode.InnerXml


    End Function
    ''' <summary>
    ''' Unlike GetSecInnerXml, this includes the Obj element itself with its N attribute.
    ''' </summary>
    Public Function GetSecOuterXml(ByVal asSecName As String) As String
        Dim vThisNode As Object
        Dim xmlRoot As XmlNode
        Dim xmlThisNode As XmlNode
        vThisNode = "Obj[@N=""" + asSecName + """]"
        xmlRoot = m_oDoc.DocumentElement
        If xmlRoot Is Nothing Then
            Return ""
        End If

        xmlThisNode = xmlRoot.SelectSingleNode(vThisNode)

        If xmlThisNode Is Nothing Then
            Return ""
        End If
        Return xmlThisNode.OuterXml


    End Function
    Public ReadOnly Property EOF() As Boolean
        Get
            Return m_bEOF
        End Get

    End Property
    Public Function MoveFirstSec() As XmlNode
        ' FirstChild can be any node kind, so a comment under the root also becomes the current
        ' section, and SecName then has no N to read.
        m_currSection = m_oDoc.DocumentElement.FirstChild
        If m_currSection Is Nothing Then
            m_bEOF = True
        Else
            m_bEOF = False
        End If
        Return m_currSection
    End Function
    Public Function MoveNextSec() As XmlNode
        ' m_currSection must be set; calling this again after EOF has turned True throws.
        m_currSection = m_currSection.NextSibling
        If m_currSection Is Nothing Then
            m_bEOF = True
        Else
            m_bEOF = False
        End If
        Return m_currSection
    End Function

    Public ReadOnly Property SecName() As String
        Get
            Return m_currSection.Attributes("N").Value
        End Get
    End Property

    ''' <summary>
    ''' Updates or adds one section attribute. If the Atr exists, only V is rewritten and T keeps
    ''' its old value. Otherwise the section is found or created, and a new Atr with V and T is
    ''' appended. Example: on an empty root, ("Hdr","Ver","2","S") builds &lt;Obj N="Hdr"&gt;&lt;Atr
    ''' N="Ver" V="2" T="S"/&gt;&lt;/Obj&gt;, and a second call with "3" only changes V.
    ''' </summary>
    Public Function SetSecAttr(ByVal asSectionName As String, ByVal asAttrName As String, ByVal asValue As String, ByVal asType As String) As String
        Dim xmlThisNode As XmlNode
        Dim vThisNode As Object
        Dim xmlRoot As XmlNode
        Dim theAttr As XmlAttribute

        vThisNode = "Obj[@N=""" + asSectionName + """]/Atr [@N=""" + asAttrName + """]"
        xmlRoot = m_oDoc.DocumentElement
        If xmlRoot Is Nothing Then
            Return "Empty document"
        End If
        xmlThisNode = xmlRoot.SelectSingleNode(vThisNode)

        If xmlThisNode Is Nothing Then
            vThisNode = "Obj[@N=""" + asSectionName + """]"
            Dim NewSection As XmlNode = xmlRoot.SelectSingleNode(vThisNode)
            If NewSection Is Nothing Then
                NewSection = m_oDoc.CreateElement("Obj")
                theAttr = m_oDoc.CreateAttribute("N")
                theAttr.Value = asSectionName
                NewSection.Attributes.Append(theAttr)
                ' The section cursor moves only when a section is created here; finding an
                ' existing section leaves it where it was.
                m_currSection = m_oDoc.DocumentElement.AppendChild(NewSection)
            End If
            xmlThisNode = m_oDoc.CreateElement("Atr")
            theAttr = m_oDoc.CreateAttribute("N")
            theAttr.Value = asAttrName
            xmlThisNode.Attributes.Append(theAttr)
            theAttr = m_oDoc.CreateAttribute("V")
            theAttr.Value = asValue
            xmlThisNode.Attributes.Append(theAttr)
            theAttr = m_oDoc.CreateAttribute("T")
            theAttr.Value = asType
            xmlThisNode.Attributes.Append(theAttr)
            NewSection.AppendChild(xmlThisNode)
            Return ""
        End If
        xmlThisNode.Attributes("V").Value = asValue
        Return ""

    End Function
End Class
