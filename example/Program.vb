Imports SolriTec

Module Program
    Sub Main()
        Dim oBwx As New BwxHandler
        ' InsertSecAttr adds to the section inserted last, so Host and Port land under DB and Lang
        ' under UI.
        oBwx.CreateBWXDoc()
        oBwx.InsertSection("DB")
        oBwx.InsertSecAttr("Host", "localhost", "S")
        oBwx.InsertSecAttr("Port", "5432", "I")
        oBwx.InsertSection("UI")
        oBwx.InsertSecAttr("Lang", "en", "S")
        Dim lsXml As String = oBwx.GetOuterXml()
        Console.WriteLine("Built:    " & lsXml)

        ' Nothing is passed where a Gen logger could receive any compression error.
        Dim lbZipped() As Byte = Zip(lsXml, Nothing)
        Dim lsUnzipped As String = Nothing
        ' Unzip returns a status text and fills lsUnzipped by reference, and the LoadXml call
        ' below depends on that.
        Console.WriteLine("Zipped {0} characters into {1} bytes, unzip: {2}", lsXml.Length, lbZipped.Length, Unzip(lbZipped, lsUnzipped))

        Dim oRead As New BwxHandler
        ' LoadXml returns an empty string on success and error text otherwise.
        Console.WriteLine("Loaded:   " & If(oRead.LoadXml(lsUnzipped) = "", "OK", "failed"))
        Console.WriteLine("DB.Host = " & oRead.GetSecAttr("DB", "Host"))
        Console.WriteLine("DB.Port = " & oRead.GetSecAttr("DB", "Port"))
        oRead.MoveFirstSec()
        While Not oRead.EOF
            Console.WriteLine("Section:  " & oRead.SecName)
            oRead.MoveNextSec()
        End While
    End Sub
End Module
