Imports System
Imports BWZip

Public Module ZENTARELShared
    ''' <summary>
    ''' Builds a single "RetVal" section holding Sts, Msg and MsgT and returns it as XML text. The
    ''' status defaults to "F". The last InsertSecAttr argument tags the value type: "S" for text,
    ''' and "I" for the message type, which is converted with CStr first.
    ''' </summary>
    Public Function GetFailRetVal(ByVal asErrMsg As String, Optional ByVal aiMsgType As Integer = 0, Optional ByVal asStatus As String = "F") As String
        Dim oBwx As BwxHandler

        oBwx = New BwxHandler
        oBwx.CreateBWXDoc()
        oBwx.InsertSection("RetVal")
        oBwx.InsertSecAttr("Sts", asStatus, "S")
        oBwx.InsertSecAttr("Msg", asErrMsg, "S")
        oBwx.InsertSecAttr("MsgT", CStr(aiMsgType), "I")
        Return oBwx.GetOuterXml()
    End Function
    ''' <summary>
    ''' Sts is always written. Msg and MsgT are added only for a non-empty message, because VB
    ''' string equality treats Nothing like "". So GetStsRetVal("", "OK") yields a section with Sts
    ''' alone.
    ''' </summary>
    Public Function GetStsRetVal(ByVal asErrMsg As String, ByVal asStatus As String, Optional ByVal aiMsgType As Integer = 0) As String
        Dim oBwx As BwxHandler

        oBwx = New BwxHandler
        oBwx.CreateBWXDoc()
        oBwx.InsertSection("RetVal")
        oBwx.InsertSecAttr("Sts", asStatus, "S")
        If Not asErrMsg = "" Then
            oBwx.InsertSecAttr("Msg", asErrMsg, "S")
            oBwx.InsertSecAttr("MsgT", CStr(aiMsgType), "I")
        End If
        Return oBwx.GetOuterXml()
    End Function
    ''' <summary>
    ''' The three arrays are parallel and are read for indices 0 through aiMaxIx inclusive, so
    ''' aiMaxIx is the last index, not a count. Each array needs at least aiMaxIx+1 elements. With
    ''' aiMaxIx = -1 the loop is skipped and only MsgT is written. MsgT always follows the caller's
    ''' attributes.
    ''' </summary>
    Public Function GetRetVal(ByVal aiMaxIx As Integer, ByRef asNamesArr() As String, ByRef asValsArr() As String, ByRef asTypesArr() As String, Optional ByVal aiMsgType As Integer = 0) As String
        Dim oBwx As BwxHandler
        Dim i As Integer

        oBwx = New BwxHandler
        oBwx.CreateBWXDoc()
        oBwx.InsertSection("RetVal")
        For i = 0 To aiMaxIx
            oBwx.InsertSecAttr(asNamesArr(i), asValsArr(i), asTypesArr(i))
        Next
        oBwx.InsertSecAttr("MsgT", CStr(aiMsgType), "I")
        Return oBwx.GetOuterXml()
    End Function

    ''' <summary>
    ''' Only Overwrite is given explicitly; SaveAs and Ignore take 1 and 2 by implicit increment.
    ''' </summary>
    Public Enum ConvGarmentModes
        Overwrite = 0
        SaveAs
        Ignore
    End Enum

    ''' <summary>
    ''' eUnicode is 0, and eASCII takes 1 by implicit increment.
    ''' </summary>
    Public Enum EncodingVals
        eUnicode = 0
        eASCII
    End Enum

    ''' <summary>
    ''' Returns "OK" on success, otherwise text starting with "ERROR". A 0 result from
    ''' CManagedZip.ReadAndZip counts as failure. The compressed bytes come back through
    ''' abCompressed. Exceptions are turned into the error string and never rethrown.
    ''' </summary>
    Public Function ReadAndZip(ByVal asFileName As String, ByRef abCompressed() As Byte) As String
        Dim obZip As CManagedZip

        Try
            obZip = New CManagedZip
            If obZip.ReadAndZip(asFileName, abCompressed) = 0 Then Return "ERROR in reading and compressing '" & asFileName

            Return "OK"

        Catch ex As Exception
            Return "ERROR in reading and compressing '" & asFileName & "': " & GetMsg(ex)
        End Try

    End Function
    ''' <summary>
    ''' When anything throws, the error is logged through aLog if one is given, and control falls
    ''' out of the Try. The function then returns Nothing, so callers must test the result.
    ''' </summary>
    Public Function Zip(ByRef asSrc As String, ByRef aLog As Gen) As Byte()
        Dim obZip As CManagedZip
        Dim lbComp() As Byte

        Try
            obZip = New CManagedZip

            obZip.ZipBuffer(asSrc, lbComp)

            Return lbComp

        Catch ex As Exception
            If Not aLog Is Nothing Then aLog.WriteLogLine("ERROR in Zip: " & GetMsg(ex))
        End Try

    End Function
    ''' <summary>
    ''' Returns "OK" and fills asDeCompressed; a 0 result from UnZipBuffer or an exception gives an
    ''' "ERROR" string instead.
    ''' </summary>
    Public Function Unzip(ByRef abCompressed() As Byte, ByRef asDeCompressed As String, Optional ByVal aEncoding As EncodingVals = EncodingVals.eASCII) As String
        Dim obZip As CManagedZip

        Try
            obZip = New CManagedZip

            If obZip.UnZipBuffer(abCompressed, asDeCompressed) = 0 Then Return "ERROR in compressing buffer"

            Return "OK"

        Catch ex As Exception
            Return "ERROR in compressing buffer " & GetMsg(ex)
        End Try

    End Function
    ''' <summary>
    ''' Data and failure share one channel: the result is either the decompressed text or the "ERROR
    ''' in ..." message itself.
    ''' </summary>
    Public Function Unzip(ByRef abCompressed() As Byte) As String
        Dim obZip As CManagedZip
        Dim lsDeCompressed As String

        Try
            obZip = New CManagedZip
            If obZip.UnZipBuffer(abCompressed, lsDeCompressed) = 0 Then Return "ERROR in compressing buffer"

            Return lsDeCompressed

        Catch ex As Exception
            Return "ERROR in compressing buffer " & GetMsg(ex)
        End Try

    End Function


    ''' <summary>
    ''' Decompresses into asFileName through CManagedZip. It follows the module's convention of "OK"
    ''' or an "ERROR" text naming the file.
    ''' </summary>
    Public Function UnzipAndWrite(ByRef abCompressed() As Byte, ByVal asFileName As String) As String
        Dim obZip As CManagedZip

        Try
            obZip = New CManagedZip
            If obZip.UnZipAndWrite(abCompressed, asFileName) = 0 Then Return "ERROR in compressing and writing file '" & asFileName & "'."

            Return "OK"

        Catch ex As Exception
            Return "ERROR in compressing and writing file '" & asFileName & "': " & GetMsg(ex)
        End Try

    End Function

    ''' <summary>
    ''' Only the top-level Message is kept, with no inner exception or stack. Every error string in
    ''' this module and in FilesXmlHandler goes through it.
    ''' </summary>
    Public Function GetMsg(ByRef ex As Exception) As String
        Return ex.Message
    End Function
End Module

''' <summary>
''' Each Gen owns one BwxHandler from construction. OpenIniFile, the Get/Set calls, SaveIniFile and
''' CloseIniFile therefore all act on the same section/attribute document.
''' </summary>
Public Class Gen
    Dim m_sLogName As String
    Dim m_obwxHandler As BwxHandler

    Public Sub New()
        m_obwxHandler = New BwxHandler
    End Sub

    Public Function OpenIniFile(ByVal asIniFileName As String) As String
        Return m_obwxHandler.OpenFile(asIniFileName)
    End Function
    Public Function GetIniStrValue(ByVal asSectionName As String, ByVal asKeyName As String) As String
        Return m_obwxHandler.GetSecAttr(asSectionName, asKeyName)
    End Function
    ''' <summary>
    ''' A new Encryptor decrypts the stored Base64 text. Decrypt returns "" both for an empty value
    ''' and on any failure, so a corrupt entry reads the same as a missing one.
    ''' </summary>
    Public Function GetIniStrValue_Enc(ByVal asSectionName As String, ByVal asKeyName As String) As String
        Dim loEncrypt As Encryptor = New Encryptor

        Return loEncrypt.Decrypt(m_obwxHandler.GetSecAttr(asSectionName, asKeyName))
    End Function
    Public Function SaveIniFile() As String
        Return m_obwxHandler.Save()
    End Function
    ''' <summary>
    ''' An empty value returns Nothing, which is 0 as an Integer. Otherwise the string is converted
    ''' implicitly: "42" gives 42, and non-numeric text throws InvalidCastException.
    ''' </summary>
    Public Function GetIniIntValue(ByVal asSectionName As String, ByVal asKeyName As String) As Integer
        Dim lsVal As String

        lsVal = m_obwxHandler.GetSecAttr(asSectionName, asKeyName)
        If lsVal = "" Then Return Nothing

        Return lsVal
    End Function
    Public Function SetIniStrValue(ByVal asSectionName As String, ByVal asKeyName As String, ByVal asValue As String) As String
        Return m_obwxHandler.SetSecAttr(asSectionName, asKeyName, asValue, "S")
    End Function
    ''' <summary>
    ''' Stores the Base64 ciphertext as a string attribute. Encrypt returns "" for empty input and
    ''' on failure, so either case stores an empty value.
    ''' </summary>
    Public Function SetIniStrValue_Enc(ByVal asSectionName As String, ByVal asKeyName As String, ByVal asValue As String) As String
        Dim loEncrypt As Encryptor = New Encryptor

        Return m_obwxHandler.SetSecAttr(asSectionName, asKeyName, loEncrypt.Encrypt(asValue), "S")
    End Function
    ''' <summary>
    ''' Declared without a return type, so it returns Object, which is always Nothing here.
    ''' </summary>
    Public Function CloseIniFile()
        m_obwxHandler.CloseFile()
    End Function

    ' Functions for clients to write to log file
    Public Property LogName() As String
        Get
            Return m_sLogName
        End Get
        Set(ByVal Value As String)
            m_sLogName = Value
        End Set
    End Property
    ''' <summary>
    ''' Serializes appends to the log file across processes through a named mutex, "ClientLog". If
    ''' the mutex isn't acquired within 250 ms, the line is silently dropped. Each line gets the
    ''' process id appended. For example, WriteLogLine("Start", 1) in process 1234 writes one empty
    ''' line, then "Start (PID:1234)".
    ''' </summary>
    Public Sub WriteLogLine(ByVal asLine As String, Optional ByVal aiEmptyLines As Integer = 0)
        Dim loMutex As System.Threading.Mutex
        Dim loFS As System.IO.StreamWriter

        ' Opens or creates the named mutex without owning it; ownership comes only from WaitOne.
        loMutex = New System.Threading.Mutex(False, "ClientLog")

        Try
            If Not loMutex.WaitOne(250, True) Then Exit Sub

            ' Append mode creates the file if it is missing. LogName must be set first, or the
            ' constructor throws and the Catch below handles it.
            loFS = New System.IO.StreamWriter(m_sLogName, True)
            If loFS Is Nothing Then
                loMutex.ReleaseMutex()
                Exit Sub
            End If

            loFS.BaseStream.Seek(0, System.IO.SeekOrigin.End)
            While aiEmptyLines > 0
                loFS.WriteLine("")
                aiEmptyLines = aiEmptyLines - 1
            End While
            loFS.WriteLine(asLine & " (PID:" & System.Diagnostics.Process.GetCurrentProcess.Id & ")")
            loFS.Close()
            loMutex.ReleaseMutex()
        Catch ex As Exception
            ' Each exception above is thrown with the mutex held, AbandonedMutexException too.
            loMutex.ReleaseMutex()
        Finally
            ' Runs on every path, including the early Exit Sub statements, so this process's
            ' handle to the mutex is always closed.
            loMutex.Close()
        End Try
    End Sub
End Class

''' <summary>
''' Keeps an in-memory list of FILE elements under a root "FILES" element. Each element carries N
''' (the upper-cased name), MTIME and FE. A cursor, m_currFile, and the m_bEOF flag drive navigation
''' and the property accessors. OpenFile, LoadXml or CreateDoc must run before anything else. Every
''' method takes m_oDoc.FirstChild as the root.
''' </summary>
Public Class FilesXmlHandler
    Private m_oDoc As System.Xml.XmlDocument

    Private m_currFile As System.Xml.XmlNode

    ''' <summary>
    ''' The accessors test this flag rather than m_currFile. It is set when navigation runs past the
    ''' last node or when Find fails.
    ''' </summary>
    Private m_bEOF As Boolean    'file does not exists and there are no more files

    ''' <summary>
    ''' The return type is Object. A found version therefore comes back as its attribute string,
    ''' while a missing document, root or VER gives the Integer 0.
    ''' </summary>
    Public Function GetXMLFileVersion()
        Dim loAttr As System.Xml.XmlAttribute

        If m_oDoc Is Nothing Then Return 0
        If m_oDoc.FirstChild Is Nothing Then Return 0
        loAttr = m_oDoc.FirstChild.Attributes("VER")
        If loAttr Is Nothing Then Return 0
        Return loAttr.Value
    End Function
    ''' <summary>
    ''' Creates VER on the root when absent, then stores anVer as text. A document must already be
    ''' loaded.
    ''' </summary>
    Public Function SetXMLFileVersion(ByVal anVer As Integer)
        Dim loAttr As System.Xml.XmlAttribute

        loAttr = m_oDoc.FirstChild.Attributes("VER")
        If loAttr Is Nothing Then loAttr = m_oDoc.FirstChild.Attributes.Append(m_oDoc.CreateNode(System.Xml.XmlNodeType.Attribute, "", "VER", ""))
        loAttr.Value = anVer
    End Function

    ''' <summary>
    ''' Returns "" on success, otherwise a message. The old document is replaced before loading, so
    ''' it is lost even on failure. The structure check rejects any file whose first node isn't the
    ''' FILES element, such as one beginning with an XML declaration.
    ''' </summary>
    Public Function OpenFile(ByVal asFileName As String) As String
        m_oDoc = New System.Xml.XmlDocument()
        Try
            m_oDoc.Load(asFileName)
        Catch ex As Exception
            Return ZENTARELShared.GetMsg(ex)
        End Try
        If (m_oDoc.FirstChild.NodeType <> System.Xml.XmlNodeType.Element) Or (m_oDoc.FirstChild.Name <> "FILES") Then
            Return "Wrong file structure. First Node: '" & m_oDoc.FirstChild.OuterXml & "'."
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Same contract as OpenFile, but parses a string instead of a file.
    ''' </summary>
    Public Function LoadXml(ByVal asXML As String) As String
        m_oDoc = New System.Xml.XmlDocument()
        Try
            m_oDoc.LoadXml(asXML)
        Catch ex As Exception
            Return ZENTARELShared.GetMsg(ex)
        End Try
        If (m_oDoc.FirstChild.NodeType <> System.Xml.XmlNodeType.Element) Or (m_oDoc.FirstChild.Name <> "FILES") Then
            Return "Wrong XML structure. First Node: '" & m_oDoc.FirstChild.OuterXml & "'."
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Starts an empty list, so Count is 0 and MoveFirst sets EOF.
    ''' </summary>
    Public Sub CreateDoc()
        m_oDoc = New System.Xml.XmlDocument()
        m_oDoc.AppendChild(m_oDoc.CreateNode(System.Xml.XmlNodeType.Element, "", "FILES", ""))
    End Sub


    Public ReadOnly Property EOF() As Boolean
        Get
            Return m_bEOF
        End Get
    End Property
    Public Function MoveFirst() As System.Xml.XmlNode
        m_currFile = m_oDoc.FirstChild.FirstChild
        If m_currFile Is Nothing Then
            m_bEOF = True
        Else
            m_bEOF = False
        End If
        Return m_currFile
    End Function
    ''' <summary>
    ''' Stops at the first FILE whose FE equals aiExists. For example, with FE values 0,1,0 and
    ''' aiExists 1 it lands on the second node. FE is parsed with CDbl, so each node visited needs a
    ''' numeric FE attribute.
    ''' </summary>
    Public Function MoveFirstExist(Optional ByVal aiExists As Integer = 1) As System.Xml.XmlNode
        m_currFile = m_oDoc.FirstChild.FirstChild
        If m_currFile Is Nothing Then
            m_bEOF = True
            Return Nothing
        End If

        While CDbl(m_currFile.Attributes("FE").Value) <> aiExists
            m_currFile = m_currFile.NextSibling
            If m_currFile Is Nothing Then
                m_bEOF = True
                Return Nothing
            End If

        End While

        m_bEOF = False
        Return m_currFile

    End Function

    Public Function MoveLast() As System.Xml.XmlNode
        m_currFile = m_oDoc.FirstChild.LastChild
        If m_currFile Is Nothing Then
            m_bEOF = True
        Else
            m_bEOF = False
        End If
        Return m_currFile
    End Function
    ''' <summary>
    ''' Needs a current node; once EOF has left m_currFile as Nothing, calling this throws
    ''' NullReferenceException.
    ''' </summary>
    Public Function MoveNext() As System.Xml.XmlNode
        m_currFile = m_currFile.NextSibling
        If m_currFile Is Nothing Then
            m_bEOF = True
        Else
            m_bEOF = False
        End If
        Return m_currFile
    End Function
    ''' <summary>
    ''' Starts from the node after the cursor, so the current node is never returned again.
    ''' </summary>
    Public Function MoveNextExist(Optional ByVal aiExists As Integer = 1) As System.Xml.XmlNode
        m_currFile = m_currFile.NextSibling
        If m_currFile Is Nothing Then
            m_bEOF = True
            Return Nothing
        End If

        While CDbl(m_currFile.Attributes("FE").Value) <> aiExists
            m_currFile = m_currFile.NextSibling
            If m_currFile Is Nothing Then
                m_bEOF = True
                Return Nothing
            End If

        End While

        m_bEOF = False
        Return m_currFile

    End Function
    ''' <summary>
    ''' Upper-cases the name to match how AddFile stores it, so lookups ignore case. The cursor and
    ''' EOF change only when a root exists.
    ''' </summary>
    Public Function Find(ByVal asFileName As String) As Boolean
        Dim loSearchStr As String
        Dim loNode As System.Xml.XmlNode

        asFileName = asFileName.ToUpper()
        loSearchStr = "FILE[@N=""" & asFileName & """]"
        loNode = m_oDoc.FirstChild
        If loNode Is Nothing Then Return False

        m_currFile = loNode.SelectSingleNode(loSearchStr)
        If m_currFile Is Nothing Then
            m_bEOF = True
            Return False
        Else
            m_bEOF = False
            Return True
        End If
    End Function
    ''' <summary>
    ''' Any node with the same name is removed first, which keeps names unique. XmlNode.InsertAfter
    ''' with a Nothing reference inserts at the start, so by default new files go first. The cursor
    ''' ends on the new node.
    ''' </summary>
    Public Function AddFile(ByVal asName As String, ByVal aiModTime As Long, ByVal aiExists As Integer, Optional ByRef aAfterNode As System.Xml.XmlNode = Nothing) As System.Xml.XmlNode
        Dim loNode As System.Xml.XmlNode

        If Find(asName) Then RemoveCurr()

        loNode = m_oDoc.CreateNode(System.Xml.XmlNodeType.Element, "", "FILE", "")
        loNode.Attributes.Append(m_oDoc.CreateNode(System.Xml.XmlNodeType.Attribute, "", "N", ""))
        loNode.Attributes.Append(m_oDoc.CreateNode(System.Xml.XmlNodeType.Attribute, "", "MTIME", ""))
        loNode.Attributes.Append(m_oDoc.CreateNode(System.Xml.XmlNodeType.Attribute, "", "FE", ""))

        asName = asName.ToUpper()
        loNode.Attributes("N").Value = asName
        loNode.Attributes("MTIME").Value = aiModTime
        loNode.Attributes("FE").Value = aiExists
        m_currFile = m_oDoc.FirstChild.InsertAfter(loNode, aAfterNode)
        Return m_currFile
    End Function
    ''' <summary>
    ''' Moves the cursor to the next sibling before removing the node, so the cursor stays valid.
    ''' Removing the last node leaves EOF set.
    ''' </summary>
    Public Sub RemoveCurr()
        If m_bEOF Then Exit Sub
        Dim loNode As System.Xml.XmlNode
        loNode = m_currFile
        MoveNext()
        m_oDoc.FirstChild.RemoveChild(loNode)
    End Sub
    ''' <summary>
    ''' If the removed node is the cursor, the cursor advances first. aNode must be a child of the
    ''' root, or RemoveChild throws.
    ''' </summary>
    Public Sub Remove(ByRef aNode As System.Xml.XmlNode)
        If aNode Is Nothing Then Exit Sub

        If m_currFile Is aNode Then MoveNext()
        m_oDoc.FirstChild.RemoveChild(aNode)
    End Sub

    ''' <summary>
    ''' The setter stores the value as given, without upper-casing. Find then won't match a
    ''' mixed-case name written here.
    ''' </summary>
    Public Property FileName() As String
        Get
            If m_bEOF Then Return ""
            Return m_currFile.Attributes("N").Value
        End Get
        Set(ByVal Value As String)
            If Not m_bEOF Then
                m_currFile.Attributes("N").Value = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' At EOF the getter returns Nothing, which is 0 as an Integer.
    ''' </summary>
    Public Property FileExists() As Integer
        Get
            If m_bEOF Then Return Nothing
            Return CInt(m_currFile.Attributes("FE").Value)
        End Get
        Set(ByVal Value As Integer)
            If Not m_bEOF Then
                m_currFile.Attributes("FE").Value = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' At EOF the getter gives 0.
    ''' </summary>
    Public Property ModifiedTime() As Long
        Get
            If m_bEOF Then Return Nothing
            Return CLng(m_currFile.Attributes("MTIME").Value)
        End Get
        Set(ByVal Value As Long)
            If Not m_bEOF Then
                m_currFile.Attributes("MTIME").Value = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' The setter doesn't update m_bEOF, so while EOF is set the accessors keep ignoring the new
    ''' node.
    ''' </summary>
    Public Property CurrFile() As System.Xml.XmlNode
        Get
            Return m_currFile
        End Get
        Set(ByVal Value As System.Xml.XmlNode)
            m_currFile = Value
        End Set
    End Property
    ''' <summary>
    ''' With a Nothing encoding, XmlTextWriter writes UTF-8, starting at the stream's current
    ''' position. The writer is flushed but not closed, so the caller keeps ownership of the open
    ''' stream.
    ''' </summary>
    Public Sub WriteXmlTo(ByRef aFs As System.IO.FileStream)
        Dim lXmlw As System.Xml.XmlTextWriter

        If aFs Is Nothing Then Exit Sub

        lXmlw = New System.Xml.XmlTextWriter(aFs, Nothing)
        m_oDoc.WriteTo(lXmlw)
        lXmlw.Flush()
    End Sub

    Public Function GetOuterXml() As String
        Return m_oDoc.OuterXml()
    End Function
    Public Function GetInnerXml() As String
        Return m_oDoc.InnerXml
    End Function
    ''' <summary>
    ''' Counts every child of the root, including any comments or whitespace nodes.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return m_oDoc.FirstChild.ChildNodes.Count
        End Get
    End Property
End Class

''' <summary>
''' RijndaelManaged with its defaults (128-bit block, CBC, PKCS7 padding) takes a 32-byte key and a
''' 16-byte IV. Text is encoded as UTF-16 and the ciphertext is returned as Base64, and Decrypt
''' reverses Encrypt.
''' </summary>
Public Class Encryptor
    ' Placeholder values: supply the real 32-byte key and 16-byte IV
    Private m_encrpKey() As Byte = New Byte(31) {}
    ''' <summary>
    ''' 16 bytes matches the 128-bit block size.
    ''' </summary>
    Private m_encrpIV() As Byte = New Byte(15) {}
    Private m_Rijndael As System.Security.Cryptography.RijndaelManaged
    Private m_uniEncoder As System.Text.UnicodeEncoding

    Private m_encryptor As System.Security.Cryptography.ICryptoTransform
    Private m_decryptor As System.Security.Cryptography.ICryptoTransform
    ''' <summary>
    ''' Both transforms are built once per instance and used by every later call.
    ''' </summary>
    Public Sub New()
        m_Rijndael = New System.Security.Cryptography.RijndaelManaged
        m_uniEncoder = New System.Text.UnicodeEncoding

        m_encryptor = m_Rijndael.CreateEncryptor(m_encrpKey, m_encrpIV)
        m_decryptor = m_Rijndael.CreateDecryptor(m_encrpKey, m_encrpIV)
    End Sub
    ''' <summary>
    ''' Example: "ab" is 4 UTF-16 bytes, padded to one 16-byte block, which becomes 24 Base64
    ''' characters. Any exception returns "", the same as empty input.
    ''' </summary>
    Public Function Encrypt(ByVal asSrc As String) As String
        Dim loOriginal As System.IO.MemoryStream
        Dim loCs As Object
        Dim loUnicodeBytes() As Byte

        If asSrc = "" Then Return ""
        Try
            loOriginal = New System.IO.MemoryStream
            loCs = New System.Security.Cryptography.CryptoStream(loOriginal, m_encryptor, System.Security.Cryptography.CryptoStreamMode.Write)

            loUnicodeBytes = m_uniEncoder.GetBytes(asSrc)

            loCs.Write(loUnicodeBytes, 0, loUnicodeBytes.Length)
            ' Writes the final padded block; without it the last partial block would never reach
            ' loOriginal.
            loCs.FlushFinalBlock()

            Return Convert.ToBase64String(loOriginal.ToArray)
        Catch
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Decodes the Base64 text, then decrypts through a write-mode CryptoStream into memory.
    ''' Invalid Base64, a wrong key or a bad padding check all give "".
    ''' </summary>
    Public Function Decrypt(ByVal asSrc As String) As String
        Dim loOriginal As System.IO.MemoryStream
        Dim lsDecrypted As String
        Dim loCs As Object
        Dim loUnicodeBytes() As Byte


        If asSrc = "" Then Return ""
        Try
            loOriginal = New System.IO.MemoryStream
            loCs = New System.Security.Cryptography.CryptoStream(loOriginal, m_decryptor, System.Security.Cryptography.CryptoStreamMode.Write)

            loUnicodeBytes = Convert.FromBase64String(asSrc)

            loCs.Write(loUnicodeBytes, 0, loUnicodeBytes.Length)
            loCs.FlushFinalBlock()
            ' Reads the bytes as UTF-16, matching the encoding used by Encrypt.
            lsDecrypted = m_uniEncoder.GetString(loOriginal.ToArray)

            Return lsDecrypted
        Catch
            Return ""
        End Try
    End Function
End Class
