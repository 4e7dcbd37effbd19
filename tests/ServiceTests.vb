Imports System.IO
Imports Xunit

''' <summary>
''' The service as it starts: README's start in a folder of its own, against the wsws stand-in.
''' </summary>
<Collection("wsws")>
Public Class ServiceTests

    Private ReadOnly m_oServer As WswsServer

    Public Sub New(ByVal oServer As WswsServer)
        m_oServer = oServer
    End Sub

    ''' <summary>
    ''' Starts the service in a new folder with a ws.xml for the code, waits until the check
    ''' holds for its log or 75 s pass, stops it with SIGTERM and gives its log.
    ''' </summary>
    Private Function RunService(ByVal sAuthCode As String, ByVal oUntil As Func(Of String, Boolean)) As String
        Dim sDir As String = NewFolder()
        For Each sFile As String In {"WebStatus.exe", "Mono.Data.Sqlite.dll", "start-service.sh"}
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, sFile), Path.Combine(sDir, sFile))
        Next
        Dim sData As String = MakeCreditFile(Path.Combine(sDir, "Detailer.mdb"))
        File.WriteAllText(Path.Combine(sDir, "ws.xml"), "<?xml version=""1.0"" ?><config><AuthCode>" & sAuthCode & "</AuthCode>" & _
            "<DataFile>" & sData & "</DataFile><UpdateCheckPeriodInSeconds>15</UpdateCheckPeriodInSeconds>" & _
            "<UpdateTimes>0900,1200,1500,1700,1900</UpdateTimes><Debug>Y</Debug></config>")
        m_oServer.ClearUploads()

        Dim oService As Process = Process.Start("sh", """" & Path.Combine(sDir, "start-service.sh") & """ """ & sDir & """")
        Dim dtEnd As Date = Date.Now.AddSeconds(75)
        While Not oUntil(ReadLog(sDir)) AndAlso Date.Now < dtEnd
            Threading.Thread.Sleep(500)
        End While
        Process.Start("kill", "-TERM " & oService.Id).WaitForExit()
        Assert.True(oService.WaitForExit(30000))
        Return ReadLog(sDir)
    End Function

    <Fact>
    Public Sub ServiceUploadsAtTheFirstNewMinuteAndStopsOnSigterm()
        Dim sLog As String = RunService(TEST_CODE, Function(sNow) m_oServer.Uploads().Length = 4)
        Assert.Equal({"Customers.xml", "Customers.xsd", "Settings.xml", "Settings.xsd"}, m_oServer.Uploads())
        Assert.Contains("Ann Lee", File.ReadAllText(Path.Combine(m_oServer.UploadFolder, "Customers.xml")))
        Assert.EndsWith("Exiting main processing thread." & Environment.NewLine, sLog)
    End Sub

    <Fact>
    Public Sub ServiceWithAnUnlistedCodeUploadsNothing()
        Dim sLog As String = RunService("NOT-A-CODE", Function(sNow) sNow.Contains("Exiting main processing thread."))
        Assert.Contains("Invalid AuthCode - while starting service.", sLog)
        Assert.Empty(m_oServer.Uploads())
    End Sub

End Class
