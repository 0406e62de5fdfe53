Imports System.IO
Imports SolriTec
Imports Xunit

''' <summary>
''' The path is unique and the file is never created, so tests also use it as a file that does not
''' exist.
''' </summary>
Public Module TempFiles
    Public Function NewPath() As String
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
    End Function
End Module

Public Class BwxHandlerTests
    ''' <summary>
    ''' The declaration is put in front of some inputs to check that loading and inner-XML insertion
    ''' accept it, while GetOuterXml output never shows one.
    ''' </summary>
    Private Const Decl As String = "<?xml version=""1.0"" encoding=""utf-8""?>"
    ''' <summary>
    ''' There are three sections, Log with no attributes, plus a Garment element that holds the
    ''' value read by GetGarmentTime.
    ''' </summary>
    Private Const Sample As String = "<BW_XML><Garment TM=""20261216"" /><Obj N=""DB""><Atr N=""Host"" V=""localhost"" T=""S"" /></Obj><Obj N=""UI""><Atr N=""Lang"" V=""en"" T=""S"" /></Obj><Obj N=""Log"" /></BW_XML>"

    <Fact>
    Public Sub BuildsDocumentWithSectionsObjectsAndChildren()
        Dim h As New BwxHandler
        h.CreateBWXDoc()
        h.InsertSection("DB")
        h.InsertSecAttr("Host", "localhost", "S")
        ' InsertObject nests under the current section, and InsertObjAttr then targets that
        ' object.
        h.InsertObject("Tbl")
        h.InsertObjAttr("Rows", "3", "I")
        Assert.Equal("3", h.GetObjAttr("Rows"))
        ' The child object becomes current, so Rows reads empty from Col even though Tbl still
        ' holds it.
        h.InsertChildObject("Col")
        h.InsertObjAttr("W", "10", "I")
        Assert.Equal("10", h.GetObjAttr("W"))
        Assert.Equal("", h.GetObjAttr("Rows"))
        h.InsertSection("S2")
        ' The declaration and the X wrapper are dropped and X's children move into the current
        ' section S2, as the expected XML shows.
        h.InsertSectionInnerXml(Decl & "<X><Atr N=""a"" V=""1"" T=""S"" /></X>")
        Assert.Equal("<BW_XML><Obj N=""DB""><Atr N=""Host"" V=""localhost"" T=""S"" /><Obj N=""Tbl""><Atr N=""Rows"" V=""3"" T=""I"" />" &
                     "<Obj N=""Col""><Atr N=""W"" V=""10"" T=""I"" /></Obj></Obj></Obj><Obj N=""S2""><Atr N=""a"" V=""1"" T=""S"" /></Obj></BW_XML>", h.GetOuterXml())
        ' For the whole document, outer and inner XML are asserted to be identical.
        Assert.Equal(h.GetOuterXml(), h.GetInnerXml())
    End Sub

    <Fact>
    Public Sub OpensFileAndReadsIt()
        Dim lsPath As String = NewPath()
        File.WriteAllText(lsPath, Decl & Sample)
        Dim h As New BwxHandler
        ' OpenFile reports success as an empty string.
        Assert.Equal("", h.OpenFile(lsPath))
        Assert.Equal("localhost", h.GetSecAttr("DB", "Host"))
        Assert.Equal("20261216", h.GetGarmentTime())
        Assert.Equal("<Atr N=""Lang"" V=""en"" T=""S"" />", h.GetSecInnerXml("UI"))
        Assert.Equal("<Obj N=""UI""><Atr N=""Lang"" V=""en"" T=""S"" /></Obj>", h.GetSecOuterXml("UI"))
        File.Delete(lsPath)
    End Sub

    <Fact>
    Public Sub LoadFailuresComeBackAsTextAndMissingNamesReadEmpty()
        Dim h As New BwxHandler
        Assert.NotEqual("", h.OpenFile(NewPath()))
        Assert.NotEqual("", h.LoadXml("not xml"))
        ' Missing attributes, missing sections and a missing Garment element all read as empty
        ' strings rather than failing.
        Assert.Equal("", h.LoadXml("<BW_XML><Obj N=""DB"" /></BW_XML>"))
        Assert.Equal("", h.GetSecAttr("DB", "Host"))
        Assert.Equal("", h.GetSecAttr("None", "Host"))
        Assert.Equal("", h.GetGarmentTime())
    End Sub

    <Fact>
    Public Sub WalksSections()
        Dim h As New BwxHandler
        ' The walk runs on a document without Garment, and sections come back in document order.
        h.LoadXml(Decl & Sample.Replace("<Garment TM=""20261216"" />", ""))
        Dim lsNames As String = ""
        h.MoveFirstSec()
        While Not h.EOF
            lsNames &= h.SecName & ";"
            h.MoveNextSec()
        End While
        Assert.Equal("DB;UI;Log;", lsNames)
        ' With an empty root, MoveFirstSec leaves EOF true at once.
        h.LoadXml("<BW_XML />")
        h.MoveFirstSec()
        Assert.True(h.EOF)
    End Sub

    <Fact>
    Public Sub ChangesAndSavesDocument()
        Dim lsPath As String = NewPath()
        File.WriteAllText(lsPath, Decl & Sample)
        Dim h As New BwxHandler
        h.OpenFile(lsPath)
        ' Changing an existing attribute replaces its value but keeps its old type S, while a
        ' missing attribute or section is created.
        Assert.Equal("", h.SetSecAttr("DB", "Host", "db1", "I"))
        Assert.Equal("", h.SetSecAttr("DB", "Port", "5432", "I"))
        Assert.Equal("", h.SetSecAttr("New", "Key", "v", "S"))
        Assert.Equal("", h.Save())
        h.CloseFile()
        ' A second handler reopens the file to prove the changes were written, not just held in
        ' memory.
        Dim h2 As New BwxHandler
        Assert.Equal("", h2.OpenFile(lsPath))
        Assert.Equal("db1", h2.GetSecAttr("DB", "Host"))
        Assert.Contains("<Atr N=""Host"" V=""db1"" T=""S"" />", h2.GetSecOuterXml("DB"))
        Assert.Equal("5432", h2.GetSecAttr("DB", "Port"))
        Assert.Equal("v", h2.GetSecAttr("New", "Key"))
        File.Delete(lsPath)
    End Sub

    <Fact>
    Public Sub SaveWithoutFileAndSetOnEmptyDocumentReturnText()
        Dim h As New BwxHandler
        h.CreateBWXDoc()
        ' With no opened file, Save returns error text.
        Assert.NotEqual("", h.Save())
        h.LoadXml("")
        ' After loading an empty string, SetSecAttr refuses with this exact message.
        Assert.Equal("Empty document", h.SetSecAttr("DB", "Host", "x", "S"))
    End Sub
End Class
