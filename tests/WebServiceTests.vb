Imports System.IO
Imports System.Threading
Imports WebStatus
Imports Xunit

''' <summary>
''' The auth check and the upload against the wsws stand-in.
''' </summary>
<Collection("wsws")>
Public Class WebServiceTests

    ''' <summary>
    ''' Handed in by the constructor; the tests read its Uploads and UploadFolder to see what an
    ''' upload stored.
    ''' </summary>
    Private ReadOnly m_oServer As WswsServer

    Public Sub New(ByVal oServer As WswsServer)
        m_oServer = oServer
    End Sub

    <Fact>
    Public Sub AuthCodeGivesItsIdOrZero()
        Assert.Equal(TEST_CODE_ID, Utils.AuthCodeVerified(TEST_CODE))
        Assert.Equal(0, Utils.AuthCodeVerified("NOT-A-CODE"))
    End Sub

    ''' <summary>
    ''' Uploads the data file named in a ws.xml written by hand, with line breaks around its values.
    ''' </summary>
    Private Sub Upload(ByVal sAuthCode As String, Optional ByVal sData As String = Nothing)
        ' With no data file given, MakeCreditFile fills a Detailer.mdb in a new folder, and the
        ' path it returns becomes the DataFile value.
        If sData Is Nothing Then sData = MakeCreditFile(Path.Combine(NewFolder(), "Detailer.mdb"))
        Dim n As String = Environment.NewLine
        File.WriteAllText(Path.Combine(HomeDir(), "ws.xml"), "<config><AuthCode>" & n & sAuthCode & n & "</AuthCode><DataFile>" & n & sData & n & "</DataFile></config>")
        ' Clearing before the send makes Uploads list only the files from this call.
        m_oServer.ClearUploads()
        ' ReadSettings runs after ws.xml is written and before SendDataToServer, so the send uses
        ' this code and data file.
        Utils.ReadSettings()
        Utils.SendDataToServer()
    End Sub

    <Fact>
    Public Sub UploadStoresEachEntitysRows()
        Upload(TEST_CODE)
        ' Each entity that is sent arrives as an .xml of its rows and an .xsd of its schema.
        Assert.Equal({"Customers.xml", "Customers.xsd", "Settings.xml", "Settings.xsd"}, m_oServer.Uploads())
        Dim sCustomers As String = File.ReadAllText(Path.Combine(m_oServer.UploadFolder, "Customers.xml"))
        Assert.Contains("<Name>Ann Lee</Name>", sCustomers)
        Assert.Contains("<Name>Bo Kim</Name>", sCustomers)
        Dim sSettings As String = File.ReadAllText(Path.Combine(m_oServer.UploadFolder, "Settings.xml"))
        Assert.Contains("<VersionID>3.05</VersionID>", sSettings)
        ' Each entity's file holds only its own table's rows.
        Assert.DoesNotContain("Ann Lee", sSettings)

        ' A query that fails is left out; the others are still sent.
        Upload(TEST_CODE, MakeDataFile(Path.Combine(NewFolder(), "Detailer.mdb"), "CREATE TABLE tblSettings (ID INTEGER, VersionID TEXT); INSERT INTO tblSettings VALUES (1, '3.05')"))
        ' This file has only tblSettings, so the customer query fails and just the two Settings
        ' files arrive.
        Assert.Equal({"Settings.xml", "Settings.xsd"}, m_oServer.Uploads())
    End Sub

    <Fact>
    Public Sub UploadWithoutADataFileTagTakesTheFileInTheFolderTheUserGives()
        Dim sDir As String = NewFolder()
        MakeCreditFile(Path.Combine(sDir, "Detailer.mdb"))
        ' Empties the private shared path and connection string by reflection, so a data file set
        ' by an earlier test is not reused.
        For Each sField As String In {"m_sDataFilePath", "m_sConnectionString"}
            GetType(Utils).GetField(sField, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, "")
        Next
        File.WriteAllText(Path.Combine(HomeDir(), "ws.xml"), "<config><AuthCode>" & TEST_CODE & "</AuthCode></config>")
        m_oServer.ClearUploads()
        ' sDir goes to WithDialogs as the folder the user gives, and Assert.Single requires that
        ' what it returns has exactly one entry.
        Assert.Single(WithDialogs(Sub() Utils.ReadSettings(), sDir))
        Utils.SendDataToServer()
        Assert.Equal({"Customers.xml", "Customers.xsd", "Settings.xml", "Settings.xsd"}, m_oServer.Uploads())
    End Sub

    <Fact>
    Public Sub UploadWithAnUnlistedCodeStoresNothing()
        Upload("NOT-A-CODE")
        Assert.Empty(m_oServer.Uploads())
        ' The unlisted code ends in this log line rather than an exception.
        Assert.Contains("the remote server didn't return any data", ReadLog(HomeDir()))
    End Sub

    <Fact>
    Public Sub GetTokenAsyncRaisesItsEventWithTheId()
        Dim oService As New galrenor.wsws
        Dim oDone As New ManualResetEvent(False)
        Dim nResult As Integer
        ' The handler stores the id and signals the test thread, which waits on oDone.
        AddHandler oService.GetTokenCompleted, Sub(sender, e)
                                                   nResult = e.Result
                                                   oDone.Set()
                                               End Sub
        oService.GetTokenAsync(TEST_CODE)
        ' WaitOne returns False after 30 s, which fails the test.
        Assert.True(oDone.WaitOne(30000))
        Assert.Equal(TEST_CODE_ID, nResult)
    End Sub

End Class

''' <summary>
''' Not in the wsws collection, so it gets no server.
''' </summary>
Public Class NoServerTests

    <Fact>
    Public Sub AuthCheckWithNoServerIsCaughtAndLogged()
        Utils.AuthCodeID = 0
        ' Only log text written after this length is checked.
        Dim nLogLength As Integer = ReadLog(HomeDir()).Length
        Assert.Equal(0, Utils.AuthCodeVerified(TEST_CODE))
        Assert.Contains("Error in AuthCodeVerified", ReadLog(HomeDir()).Substring(nLogLength))
    End Sub

End Class
