Imports System.IO
Imports SolriTec
Imports Xunit

Public Class ZentarelSharedTests
    <Fact>
    Public Sub BuildsReturnValueDocuments()
        Dim h As New BwxHandler
        ' GetFailRetVal builds a RetVal section with Sts F, the message as Msg and MsgT 0.
        h.LoadXml(GetFailRetVal("boom"))
        Assert.Equal("F", h.GetSecAttr("RetVal", "Sts"))
        Assert.Equal("boom", h.GetSecAttr("RetVal", "Msg"))
        Assert.Equal("0", h.GetSecAttr("RetVal", "MsgT"))
        ' With an empty message and no third argument, only Sts is written.
        Assert.Equal("<BW_XML><Obj N=""RetVal""><Atr N=""Sts"" V=""S"" T=""S"" /></Obj></BW_XML>", GetStsRetVal("", "S"))
        h.LoadXml(GetStsRetVal("warn", "W", 2))
        Assert.Equal("warn", h.GetSecAttr("RetVal", "Msg"))
        Assert.Equal("2", h.GetSecAttr("RetVal", "MsgT"))
        Dim lsNames() As String = {"A", "B"}
        Dim lsVals() As String = {"1", "x"}
        Dim lsTypes() As String = {"I", "S"}
        ' Names, values and types are read as parallel arrays, and MsgT is appended last with the
        ' value of the final argument.
        Assert.Equal("<BW_XML><Obj N=""RetVal""><Atr N=""A"" V=""1"" T=""I"" /><Atr N=""B"" V=""x"" T=""S"" /><Atr N=""MsgT"" V=""3"" T=""I"" /></Obj></BW_XML>",
                     GetRetVal(1, lsNames, lsVals, lsTypes, 3))
    End Sub

    <Fact>
    Public Sub CompressesFilesAndStrings()
        Dim lsSrc As String = NewPath()
        Dim lsDst As String = NewPath()
        ' Non-ASCII text checks that the file bytes survive compression unchanged.
        File.WriteAllText(lsSrc, "<BW_XML>Grüße</BW_XML>")
        Dim lbComp() As Byte = Nothing
        Assert.Equal("OK", ReadAndZip(lsSrc, lbComp))
        ' The one-argument Unzip returns the text itself, while the two-argument form returns OK
        ' and sets the output by reference.
        Assert.Equal("<BW_XML>Grüße</BW_XML>", Unzip(lbComp))
        Assert.Equal("OK", UnzipAndWrite(lbComp, lsDst))
        Assert.Equal(File.ReadAllBytes(lsSrc), File.ReadAllBytes(lsDst))
        Dim lsOut As String = Nothing
        Assert.Equal("OK", Unzip(Zip("text", Nothing), lsOut))
        Assert.Equal("text", lsOut)
        File.Delete(lsSrc)
        File.Delete(lsDst)
    End Sub

    <Fact>
    Public Sub CompressionFailuresComeBackAsErrors()
        Dim lbComp() As Byte = Nothing
        Assert.StartsWith("ERROR in reading and compressing", ReadAndZip(NewPath(), lbComp))
        ' These bytes are not a valid compressed stream, so every unzip variant returns text
        ' starting with ERROR.
        Dim lbBad() As Byte = {1, 2, 3, 4}
        Dim lsOut As String = Nothing
        Assert.StartsWith("ERROR", Unzip(lbBad))
        Assert.StartsWith("ERROR", Unzip(lbBad, lsOut))
        Assert.StartsWith("ERROR", UnzipAndWrite(lbBad, NewPath()))
        Dim loLog As New Gen
        loLog.LogName = NewPath()
        ' Zip of Nothing returns Nothing and writes the error to the given Gen's log.
        Assert.Null(Zip(Nothing, loLog))
        Assert.StartsWith("ERROR in Zip: ", File.ReadAllText(loLog.LogName))
        File.Delete(loLog.LogName)
    End Sub
End Class
