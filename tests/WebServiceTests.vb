Imports System.IO
Imports System.Threading
Imports WebStatus
Imports Xunit

''' <summary>
''' The auth check and the upload against the wsws stand-in.
''' </summary>
<Collection("wsws")>
Public Class WebServiceTests

    Private ReadOnly m_oServer As WswsServer

    Public Sub New(ByVal oServer As WswsServer)
        m_oServer = oServer
    End Sub

    <Fact>
    Public Sub AuthCodeGivesItsIdOrZero()
        Assert.Equal(TEST_CODE_ID, Utils.AuthCodeVerified(TEST_CODE))
        Assert.Equal(0, Utils.AuthCodeVerified("NOT-A-CODE"))
    End Sub

    Private Sub Upload(ByVal sAuthCode As String)
        Dim sData As String = MakeCreditFile(Path.Combine(NewFolder(), "Detailer.mdb"))
        File.WriteAllText(Path.Combine(HomeDir(), "ws.xml"), "<config><AuthCode>" & sAuthCode & "</AuthCode><DataFile>" & sData & "</DataFile></config>")
        m_oServer.ClearUploads()
        Utils.ReadSettings()
        Utils.SendDataToServer()
    End Sub

    <Fact>
    Public Sub UploadStoresEachEntitysRows()
        Upload(TEST_CODE)
        Assert.Equal({"Customers.xml", "Customers.xsd", "Settings.xml", "Settings.xsd"}, m_oServer.Uploads())
        Dim sCustomers As String = File.ReadAllText(Path.Combine(m_oServer.UploadFolder, "Customers.xml"))
        Assert.Contains("<Name>Ann Lee</Name>", sCustomers)
        Assert.Contains("<Name>Bo Kim</Name>", sCustomers)
        Assert.Contains("<VersionID>3.05</VersionID>", File.ReadAllText(Path.Combine(m_oServer.UploadFolder, "Settings.xml")))
    End Sub

    <Fact>
    Public Sub UploadWithAnUnlistedCodeStoresNothing()
        Upload("NOT-A-CODE")
        Assert.Empty(m_oServer.Uploads())
        Assert.Contains("the remote server didn't return any data", ReadLog(HomeDir()))
    End Sub

    <Fact>
    Public Sub GetTokenAsyncRaisesItsEventWithTheId()
        Dim oService As New galrenor.wsws
        Dim oDone As New ManualResetEvent(False)
        Dim nResult As Integer
        AddHandler oService.GetTokenCompleted, Sub(sender, e)
                                                   nResult = e.Result
                                                   oDone.Set()
                                               End Sub
        oService.GetTokenAsync(TEST_CODE)
        Assert.True(oDone.WaitOne(30000))
        Assert.Equal(TEST_CODE_ID, nResult)
    End Sub

End Class

Public Class NoServerTests

    <Fact>
    Public Sub AuthCheckWithNoServerIsCaughtAndLogged()
        Utils.AuthCodeID = 0
        Dim nLogLength As Integer = ReadLog(HomeDir()).Length
        Assert.Equal(0, Utils.AuthCodeVerified(TEST_CODE))
        Assert.Contains("Error in AuthCodeVerified", ReadLog(HomeDir()).Substring(nLogLength))
    End Sub

End Class
