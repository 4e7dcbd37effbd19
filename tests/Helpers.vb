Imports System.IO
Imports System.Windows.Forms
Imports Mono.Data.Sqlite
Imports Xunit

' The parts keep their state in shared fields, and the wsws stand-in owns its port.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Helpers

    Public Const TEST_CODE As String = "DEMO-0001"
    Public Const TEST_CODE_ID As Integer = 101

    Function NewFolder() As String
        Dim sDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(sDir)
        Return sDir
    End Function

    ''' <summary>
    ''' Utils.GetHomeDir(), where WebStatus.log and ws.xml live. README's test command runs the
    ''' tests under a copy of mono in a temporary folder, so the log never lands in /usr/bin.
    ''' </summary>
    Function HomeDir() As String
        Assert.DoesNotContain("/usr/", WebStatus.Utils.GetHomeDir() & "/")
        Return WebStatus.Utils.GetHomeDir()
    End Function

    Function ReadLog(ByVal sDir As String) As String
        Dim sLog As String = Path.Combine(sDir, "WebStatus.log")
        If Not File.Exists(sLog) Then Return ""
        Return File.ReadAllText(sLog)
    End Function

    ''' <summary>
    ''' Makes a SQLite data file by running the SQL, with the values as @p0, @p1 ...
    ''' </summary>
    Function MakeDataFile(ByVal sFile As String, ByVal sSql As String, ByVal ParamArray aValues() As Object) As String
        Using oConn As New SqliteConnection("Data Source=" & sFile)
            oConn.Open()
            Using oCmd As New SqliteCommand(sSql, oConn)
                For i As Integer = 0 To aValues.Length - 1
                    oCmd.Parameters.AddWithValue("@p" & i, aValues(i))
                Next
                oCmd.ExecuteNonQuery()
            End Using
        End Using
        Return sFile
    End Function

    ''' <summary>
    ''' A data file of version 3.05, open 09:00 to 17:00, with the tables that the stand-in's
    ''' queries read.
    ''' </summary>
    Function MakeCreditFile(ByVal sFile As String) As String
        Return MakeDataFile(sFile, "CREATE TABLE tblSettings (ID INTEGER, VersionID TEXT, Openhour DATETIME, Closehour DATETIME);" & _
            "INSERT INTO tblSettings VALUES (1, @p0, @p1, @p2);" & _
            "CREATE TABLE tblCustomers (CustomerID INTEGER, Name TEXT, Balance REAL);" & _
            "INSERT INTO tblCustomers VALUES (1, @p3, 120.5), (2, @p4, 0);", _
            "3.05", New Date(1899, 12, 30, 9, 0, 0), New Date(1899, 12, 30, 17, 0, 0), "Ann Lee", "Bo Kim")
    End Function

    ''' <summary>
    ''' Runs the action while another thread answers each dialog it opens: the next of the
    ''' answers goes into the dialog's text box, if it has one, and its accept button is pressed.
    ''' Gives the title of each dialog answered.
    ''' </summary>
    Function WithDialogs(ByVal oAction As Action, ByVal ParamArray aAnswers() As String) As List(Of String)
        Dim oTitles As New List(Of String)
        Dim oAnswered As New List(Of Form)
        Dim bDone As Boolean
        Dim oThread As New Threading.Thread(
            Sub()
                While Not bDone
                    Threading.Thread.Sleep(200)
                    Dim aForms() As Form = {}
                    Try
                        aForms = Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible AndAlso Not oAnswered.Contains(f)).ToArray()
                    Catch ex As InvalidOperationException
                    End Try
                    For Each oForm As Form In aForms
                        Dim sAnswer As String = If(oTitles.Count < aAnswers.Length, aAnswers(oTitles.Count), "")
                        Try
                            oForm.Invoke(Sub()
                                             For Each oBox As TextBox In oForm.Controls.OfType(Of TextBox)()
                                                 oBox.Text = sAnswer
                                             Next
                                             CType(oForm.AcceptButton, Button).PerformClick()
                                         End Sub)
                            oAnswered.Add(oForm)
                            oTitles.Add(oForm.Text)
                        Catch ex As Exception
                            ' Not ready yet: tried again at the next look.
                        End Try
                    Next
                End While
            End Sub)
        oThread.Start()
        Try
            oAction()
        Finally
            bDone = True
            oThread.Join()
        End Try
        Return oTitles
    End Function

    Function CallPrivate(ByVal oTarget As Object, ByVal sMethod As String, ByVal ParamArray aArgs() As Object) As Object
        Return oTarget.GetType().GetMethod(sMethod, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(oTarget, aArgs)
    End Function

End Module

''' <summary>
''' The wsws stand-in on its port for the tests of the "wsws" collection, storing uploads in a
''' new folder; stopped when they end, so the other tests find no server.
''' </summary>
Public Class WswsServer
    Implements IDisposable

    Public ReadOnly UploadFolder As String = NewFolder()
    Private ReadOnly m_oProcess As Process

    Public Sub New()
        Dim oStart As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "wsws.exe") & """ """ & UploadFolder & """")
        oStart.UseShellExecute = False
        oStart.RedirectStandardOutput = True
        m_oProcess = Process.Start(oStart)
        Assert.StartsWith("wsws listening", m_oProcess.StandardOutput.ReadLine())
    End Sub

    Function Uploads() As String()
        Return Directory.GetFiles(UploadFolder).Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s).ToArray()
    End Function

    Sub ClearUploads()
        For Each sFile As String In Directory.GetFiles(UploadFolder)
            File.Delete(sFile)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_oProcess.Kill()
        m_oProcess.WaitForExit()
    End Sub
End Class

<CollectionDefinition("wsws")>
Public Class WswsCollection
    Implements ICollectionFixture(Of WswsServer)
End Class
