Imports System.IO
Imports WebStatus
Imports Xunit

''' <summary>
''' The setup's install and uninstall, run as the InstallUtil stand-in runs them, and both
''' data-file searches, with their prompts answered.
''' </summary>
Public Class InstallerTests

    Private ReadOnly m_sInstaller As String = GetType(cdwscl.Installer1).Assembly.Location

    ''' <summary>
    ''' Installs into a new folder, answering the dialogs, and gives that folder's ws.xml.
    ''' </summary>
    Private Function Install(ByVal sDir As String, ByVal aExpectedTitles() As String, ByVal ParamArray aAnswers() As String) As String
        Dim nResult As Integer
        ' /sAuthCode and /td reach the installer's Context as "sAuthCode" and "td", with the slash
        ' cut. Each dialog gets the next answer. The titles are compared in order, so an extra or
        ' reordered prompt fails the test.
        Dim oTitles As List(Of String) = WithDialogs(Sub() nResult = installutil.Program.Main({"/sAuthCode=" & TEST_CODE, "/td=" & sDir, m_sInstaller}), aAnswers)
        Assert.Equal(0, nResult)
        Assert.Equal(aExpectedTitles, oTitles)
        Return File.ReadAllText(Path.Combine(sDir, "ws.xml"))
    End Function

    <Fact>
    Public Sub InstallWritesTheChosenDataFileAndItsUpdateTimes()
        ' The path typed into the location prompt is written unchanged as DataFile, and its hours
        ' give the same times as the data-file tests.
        Dim sData As String = MakeCreditFile(Path.Combine(NewFolder(), "Backend.dat"))
        Dim sConfig As String = Install(NewFolder(), {"Specify Location of Data File"}, sData)
        Assert.Contains("<AuthCode>" & TEST_CODE & "</AuthCode>", sConfig)
        Assert.Contains("<DataFile>" & sData & "</DataFile>", sConfig)
        Assert.Contains("<UpdateCheckPeriodInSeconds>15</UpdateCheckPeriodInSeconds>", sConfig)
        Assert.Contains("<UpdateTimes>0900,1200,1500,1700,1800</UpdateTimes>", sConfig)
    End Sub

    <Fact>
    Public Sub InstallWithAWrongDataFileWritesTheFallbackAndKeepsAnExistingConfig()
        ' A file without tblSettings is refused. A second dialog appears, and the config gets the
        ' fixed fallback DataFile and times ending 1900.
        Dim sData As String = MakeDataFile(Path.Combine(NewFolder(), "Backend.dat"), "CREATE TABLE tblOther (ID INTEGER)")
        Dim sDir As String = NewFolder()
        Dim sConfig As String = Install(sDir, {"Specify Location of Data File", "WebStatus Installer 8"}, sData)
        Assert.Contains("<DataFile>C:\ZalreVo\data\Backend.dat</DataFile>", sConfig)
        Assert.Contains("<UpdateTimes>0900,1200,1500,1700,1900</UpdateTimes>", sConfig)

        ' A second install into a folder that already has ws.xml asks nothing and leaves the file
        ' as it was.
        File.WriteAllText(Path.Combine(sDir, "ws.xml"), "<config />")
        Assert.Equal("<config />", Install(sDir, {}))
    End Sub

    <Fact>
    Public Sub UninstallRunsToItsEnd()
        ' With /u, Uninstall runs with no dialogs and Main returns 0.
        Assert.Empty(WithDialogs(Sub() Assert.Equal(0, installutil.Program.Main({"/u", m_sInstaller}))))
    End Sub

    <Fact>
    Public Sub ServiceSearchTakesAFolderWithDetailerMdb()
        Dim sGood As String = NewFolder()
        MakeCreditFile(Path.Combine(sGood, "Detailer.mdb"))
        Dim sDataFile As String = Nothing
        ' The search dialog takes a folder. The result always joins it with a backslash, even on
        ' this OS.
        Assert.Single(WithDialogs(Sub() sDataFile = Utils.GetDataFileLocation(), sGood))
        Assert.Equal(sGood & "\Detailer.mdb", sDataFile)

        ' A folder without Detailer.mdb brings a second dialog and an empty result.
        Assert.Equal(2, WithDialogs(Sub() sDataFile = Utils.GetDataFileLocation(), NewFolder()).Count)
        Assert.Equal("", sDataFile)
    End Sub

End Class
