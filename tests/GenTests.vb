Imports System.IO
Imports System.Threading
Imports SolriTec
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' These tests share the named mutex and temporary files, which is why test parallelization is
''' turned off for the assembly.
''' </summary>
Public Class GenTests
    <Fact>
    Public Sub ReadsChangesAndSavesSettings()
        Dim lsPath As String = NewPath()
        File.WriteAllText(lsPath, "<BW_XML><Obj N=""DB""><Atr N=""Host"" V=""h"" T=""S"" /><Atr N=""Port"" V=""5432"" T=""I"" /></Obj></BW_XML>")
        Dim g As New Gen
        Assert.Equal("", g.OpenIniFile(lsPath))
        Assert.Equal("h", g.GetIniStrValue("DB", "Host"))
        Assert.Equal(5432, g.GetIniIntValue("DB", "Port"))
        ' A missing key reads as 0 through GetIniIntValue.
        Assert.Equal(0, g.GetIniIntValue("DB", "None"))
        Assert.Equal("", g.SetIniStrValue("DB", "Host", "db1"))
        Assert.Equal("", g.SaveIniFile())
        g.CloseIniFile()
        Dim g2 As New Gen
        ' Opening a missing file returns error text, and the result of the next open is not
        ' checked.
        Assert.NotEqual("", g2.OpenIniFile(NewPath()))
        g2.OpenIniFile(lsPath)
        Assert.Equal("db1", g2.GetIniStrValue("DB", "Host"))
        File.Delete(lsPath)
    End Sub

    <Fact>
    Public Sub EncryptedValuesSurviveSaveAndReopen()
        ' The values include special characters, a single character and an empty string to check
        ' that each survives encoding, saving and reopening.
        Dim lsValues() As String = {"secret", "root", "changeme", "Pa55w0rd!", "p@ss", "x", ""}
        Dim lsPath As String = NewPath()
        File.WriteAllText(lsPath, "<BW_XML />")
        Dim g As New Gen
        g.OpenIniFile(lsPath)
        For i As Integer = 0 To lsValues.Length - 1
            g.SetIniStrValue_Enc("DB", "Pwd" & i, lsValues(i))
        Next
        g.SaveIniFile()
        Dim g2 As New Gen
        g2.OpenIniFile(lsPath)
        ' A plain read returns something other than the stored value, so the _Enc setter does not
        ' write the value as it was given.
        Assert.NotEqual("root", g2.GetIniStrValue("DB", "Pwd1"))
        For i As Integer = 0 To lsValues.Length - 1
            Assert.Equal(lsValues(i), g2.GetIniStrValue_Enc("DB", "Pwd" & i))
        Next
        File.Delete(lsPath)
    End Sub

    <Fact>
    Public Sub WritesLogLinesWithEmptyLinesAndPid()
        Dim g As New Gen
        g.LogName = NewPath()
        g.WriteLogLine("first")
        ' The second argument adds two empty lines before the text, and every written line ends
        ' with the process id in parentheses.
        g.WriteLogLine("second", 2)
        Dim lsPid As String = " (PID:" & Environment.ProcessId & ")"
        Assert.Equal({"first" & lsPid, "", "", "second" & lsPid}, File.ReadAllLines(g.LogName))
        File.Delete(g.LogName)
    End Sub

    <Fact>
    Public Sub SkipsLogLineWhileAnotherHoldsTheMutex()
        Dim g As New Gen
        g.LogName = NewPath()
        Dim loTaken As New ManualResetEvent(False)
        Dim loDone As New ManualResetEvent(False)
        ' The holder thread owns the named mutex ClientLog until loDone is set and releases it on
        ' that same thread.
        Dim loHolder As New Thread(Sub()
                                       Using loMutex As New Mutex(False, "ClientLog")
                                           loMutex.WaitOne()
                                           loTaken.Set()
                                           loDone.WaitOne()
                                           loMutex.ReleaseMutex()
                                       End Using
                                   End Sub)
        loHolder.Start()
        ' Waiting for loTaken makes sure the mutex is already held before WriteLogLine runs.
        loTaken.WaitOne()
        g.WriteLogLine("blocked")
        loDone.Set()
        loHolder.Join()
        ' WriteLogLine returned without waiting for the mutex and wrote nothing, so the log file
        ' was never created.
        Assert.False(File.Exists(g.LogName))
    End Sub
End Class
