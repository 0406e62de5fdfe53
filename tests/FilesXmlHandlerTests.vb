Imports System.IO
Imports SolriTec
Imports Xunit

Public Class FilesXmlHandlerTests
    <Fact>
    Public Sub KeepsAFileListInMemory()
        Dim f As New FilesXmlHandler
        f.CreateDoc()
        ' c.txt is later found and reported as C.TXT, and adding A.TXT a second time updates its
        ' entry instead of adding one, so Count stays 3.
        f.AddFile("A.TXT", 100, 1)
        f.AddFile("B.TXT", 200, 0)
        f.AddFile("c.txt", 300, 1)
        f.AddFile("A.TXT", 150, 1)
        Assert.Equal(3, f.Count)
        Assert.True(f.Find("C.TXT"))
        Assert.Equal("C.TXT", f.FileName)
        Assert.True(f.Find("B.TXT"))
        Assert.Equal(200L, f.ModifiedTime)
        Assert.Equal(0, f.FileExists)
        ' A failed Find clears the current entry, so FileName reads empty.
        Assert.False(f.Find("D.TXT"))
        Assert.Equal("", f.FileName)

        Dim lsOrder As String = ""
        f.MoveFirst()
        While Not f.EOF
            lsOrder &= f.FileName & ";"
            f.MoveNext()
        End While
        ' The walk order is A, C, B, which differs from insertion order.
        Assert.Equal("A.TXT;C.TXT;B.TXT;", lsOrder)
        f.MoveLast()
        Assert.Equal("B.TXT", f.FileName)
        ' MoveFirstExist returns the node it lands on, and passing 0 finds the first entry whose
        ' FE is 0.
        Assert.Equal("B.TXT", f.MoveFirstExist(0).Attributes("N").Value)
        f.MoveFirstExist()
        Assert.Equal("A.TXT", f.FileName)
        Assert.Equal("C.TXT", f.MoveNextExist().Attributes("N").Value)
        ' Past the last entry with FE 1, MoveNextExist returns Nothing and sets EOF.
        Assert.Null(f.MoveNextExist())
        Assert.True(f.EOF)

        f.Find("A.TXT")
        Assert.Equal(150L, f.ModifiedTime)
        ' Removing the current entry moves the cursor to the entry after it, for RemoveCurr and
        ' for Remove given the current node.
        f.RemoveCurr()
        Assert.Equal("C.TXT", f.FileName)
        Dim loCurr As Xml.XmlNode = f.CurrFile
        f.Remove(loCurr)
        Assert.Equal("B.TXT", f.FileName)
        Assert.Equal(1, f.Count)

        ' Before a version is set, GetXMLFileVersion converts to 0, and SetXMLFileVersion stores
        ' it as the VER attribute on the root.
        Assert.Equal(0, CInt(f.GetXMLFileVersion()))
        f.SetXMLFileVersion(3)
        Assert.Equal("3", CStr(f.GetXMLFileVersion()))
        Assert.Equal("<FILES VER=""3""><FILE N=""B.TXT"" MTIME=""200"" FE=""0"" /></FILES>", f.GetOuterXml())
        Assert.Equal(f.GetOuterXml(), f.GetInnerXml())
    End Sub

    <Fact>
    Public Sub LoadXmlChecksStructure()
        Dim f As New FilesXmlHandler
        Assert.Equal("", f.LoadXml("<FILES><FILE N=""A.TXT"" MTIME=""1"" FE=""1"" /></FILES>"))
        Assert.Equal(1, f.Count)
        ' A wrong root element yields a message quoting that element's XML.
        Assert.Equal("Wrong XML structure. First Node: '<LIST />'.", f.LoadXml("<LIST />"))
        Assert.NotEqual("", f.LoadXml("<FILES>"))
        Dim lsPath As String = NewPath()
        ' A comment ahead of the root makes OpenFile report a wrong file structure.
        File.WriteAllText(lsPath, "<!-- c --><FILES />")
        Assert.StartsWith("Wrong file structure.", f.OpenFile(lsPath))
        Assert.NotEqual("", f.OpenFile(NewPath()))
        File.Delete(lsPath)
    End Sub

    <Fact>
    Public Sub WritesFileListThatOpensAgain()
        Dim f As New FilesXmlHandler
        f.CreateDoc()
        f.AddFile("A.TXT", 100, 1)
        f.AddFile("B.TXT", 200, 0)
        f.SetXMLFileVersion(2)
        Dim lsPath As String = NewPath()
        ' The stream is closed by Using before a second handler opens the file.
        Using loFs As New FileStream(lsPath, FileMode.Create)
            f.WriteXmlTo(loFs)
        End Using
        Dim f2 As New FilesXmlHandler
        Assert.Equal("", f2.OpenFile(lsPath))
        Assert.Equal(2, f2.Count)
        Assert.Equal("2", CStr(f2.GetXMLFileVersion()))
        Assert.True(f2.Find("A.TXT"))
        Assert.Equal(100L, f2.ModifiedTime)
        Assert.Equal(1, f2.FileExists)
        File.Delete(lsPath)
    End Sub

End Class
