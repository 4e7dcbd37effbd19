Imports System.IO
Imports WebStatus
Imports Xunit

''' <summary>
''' The rules that need no data file and no server.
''' </summary>
Public Class RulesTests

    ''' <summary>
    ''' SetUpdateTimes and GetUpdateTimes share state in Utils, one reason the tests run one at a
    ''' time.
    ''' </summary>
    Private Function UpdateTimes(ByVal sTimes As String, ByVal nPerDay As Integer) As String()
        Dim alTimes As New ArrayList
        Utils.SetUpdateTimes(sTimes)
        Utils.GetUpdateTimes(alTimes, nPerDay)
        Return alTimes.Cast(Of String).ToArray()
    End Function

    <Fact>
    Public Sub UpdateTimesAreCutToTheDailyLimitExceptASingleOne()
        ' A limit of 2 keeps the first two times. A single time is kept even with a limit of 0. An
        ' empty list gives "0000". Three-digit times are padded ("800" to "0800") and spaces are
        ' trimmed.
        Assert.Equal({"0800", "1230"}, UpdateTimes("0800,1230,1700", 2))
        Assert.Equal({"0930"}, UpdateTimes("0930", 0))
        Assert.Equal({"0000"}, UpdateTimes("", 5))
        Assert.Equal({"0800", "1230"}, UpdateTimes("800, 1230", 5))
        Assert.Equal({"0930"}, UpdateTimes(" 930", 0))
    End Sub

    <Fact>
    Public Sub DebugModeFollowsTheFirstCharacter()
        ' Values starting with Y, t or 1 turn debug mode on. No, 0, false and the empty string
        ' turn it off.
        For Each sValue As String In {"Yes", "true", "1"}
            Utils.SetDebugMode(sValue)
            Assert.True(Utils.GetDebugMode(), sValue)
        Next
        For Each sValue As String In {"No", "0", "false", ""}
            Utils.SetDebugMode(sValue)
            Assert.False(Utils.GetDebugMode(), sValue)
        Next
    End Sub

    <Fact>
    Public Sub DataIniGivesItsPathOnlyWhenThatFileExists()
        ' Data.ini names the data file on its first line. The path is returned only while that
        ' file exists, otherwise the result is empty.
        Dim sDir As String = NewFolder()
        Dim sIni As String = Path.Combine(sDir, "Data.ini")
        Dim sData As String = Path.Combine(sDir, "Backend.dat")
        File.WriteAllText(sData, "")
        File.WriteAllText(sIni, sData & Environment.NewLine)
        Assert.Equal(sData, Utils.GetDataIniDataFileLocation(sIni))
        File.Delete(sData)
        Assert.Equal("", Utils.GetDataIniDataFileLocation(sIni))
    End Sub

End Class
