Imports System.IO
Imports WebStatus
Imports Xunit

''' <summary>
''' The data-file reads of both parts, through the OleDb stand-in over SQLite files.
''' </summary>
Public Class DataFileTests

    ''' <summary>
    ''' Four inputs: a file with tblSettings, a SQLite file without it, a text file that is not a
    ''' database, and a path that does not exist. The table name matches in any case, since
    ''' "TBLSETTINGS" is found. Both the missing file and the non-database file reach the caller as
    ''' wsException.
    ''' </summary>
    <Fact>
    Public Sub TableCheckFindsTblSettingsAndRejectsOtherFiles()
        Dim sDir As String = NewFolder()
        Dim sWith As String = MakeCreditFile(Path.Combine(sDir, "Detailer.mdb"))
        Dim sWithout As String = MakeDataFile(Path.Combine(sDir, "Other.mdb"), "CREATE TABLE tblOther (ID INTEGER)")
        Dim sNotDb As String = Path.Combine(sDir, "Notes.mdb")
        File.WriteAllText(sNotDb, "not a database, but long enough to fill a header page for SQLite to read")
        Dim sMissing As String = Path.Combine(sDir, "Missing.mdb")

        Assert.True(Utils.JetTableExistIn("TBLSETTINGS", sWith))
        Assert.False(Utils.JetTableExistIn("tblSettings", sWithout))
        Assert.Throws(Of wsException)(Function() Utils.JetTableExistIn("tblSettings", sMissing))
        Assert.Throws(Of wsException)(Function() Utils.JetTableExistIn("tblSettings", sNotDb))
        Assert.False(File.Exists(sMissing))

        ' The installer keeps its own private copy of the check, reached by reflection. It differs
        ' on a missing file: it returns False instead of throwing.
        Dim oInstaller As New cdwscl.Installer1
        Assert.True(CallPrivate(oInstaller, "JetTableExistIn", "tblSettings", sWith))
        Assert.False(CallPrivate(oInstaller, "JetTableExistIn", "tblSettings", sWithout))
        Assert.False(CallPrivate(oInstaller, "JetTableExistIn", "tblSettings", sMissing))
    End Sub

    Private Function HoursFile(ByVal sSql As String, ByVal ParamArray aValues() As Object) As String
        Return MakeDataFile(Path.Combine(NewFolder(), "Backend.dat"), _
            "CREATE TABLE tblSettings (ID INTEGER, VersionID TEXT, Openhour DATETIME, Closehour DATETIME);" & sSql, aValues)
    End Function

    <Fact>
    Public Sub UpdateTimesFromDbStepThreeHoursFromOpenToClose()
        Dim oInstaller As New cdwscl.Installer1
        ' The data file is open 09:00 to 17:00. This gives three-hour steps 0900, 1200, 1500, then
        ' 1700 and 1800. Dates on 1899-12-30 carry only a time of day, as Jet time values do.
        Assert.Equal("0900,1200,1500,1700,1800", oInstaller.GetUpdateTimesFromDb(MakeCreditFile(Path.Combine(NewFolder(), "Backend.dat"))))
        ' A close hour before the open hour (10:00 to 08:00) still yields a list, "0800,0900".
        Assert.Equal("0800,0900", oInstaller.GetUpdateTimesFromDb(HoursFile("INSERT INTO tblSettings VALUES (1, '3.05', @p0, @p1)", _
            New Date(1899, 12, 30, 10, 0, 0), New Date(1899, 12, 30, 8, 0, 0))))
        ' An empty tblSettings and a missing file both give an empty string rather than an error.
        Assert.Equal("", oInstaller.GetUpdateTimesFromDb(HoursFile("")))
        Assert.Equal("", oInstaller.GetUpdateTimesFromDb(Path.Combine(NewFolder(), "Missing.dat")))
    End Sub

End Class
