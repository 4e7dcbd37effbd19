' On install, writes an XML config file into the target directory. It holds the auth code passed
' to the installer, the path of a Jet database found by searching fixed paths, the registry and a
' user prompt, and update times built from that database's settings table. Install stores the
' context parameters in fields and then calls CreateConfigFile, which calls GetDataFileLocation
' (using GetDataIniDataFileLocation, RegValue and JetTableExistIn) and GetUpdateTimesFromDb.
' Uninstall deletes config, install state and log files from two fixed folders. Option Compare
' Text makes every = comparison of strings in this file case-insensitive.
Option Compare Text

Imports System.IO
Imports System.Configuration.Install
Imports Microsoft.Win32
Imports System.Security.Permissions
Imports System.Data.OleDb


''' <summary>
''' RunInstaller(True) lets installer tooling find and create this class, then call Install and
''' Uninstall on it.
''' </summary>
<System.ComponentModel.RunInstaller(True)> Public Class Installer1
    Inherits System.Configuration.Install.Installer

    ''' <summary>
    ''' Created by InitializeComponent and disposed in Dispose; nothing else is put in it here.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    'Installer overrides Dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer / DO NOT MODIFY MANUALLY - You can use the component designer to modify this procedure.
    'You can modify it using the component designer.  Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

    ''' <summary>
    ''' Incomplete Jet connection string; GetUpdateTimesFromDb and JetTableExistIn append "Data
    ''' Source=&lt;path&gt;;" to finish it, so every database open uses the Admin user with an empty
    ''' password.
    ''' </summary>
    Private Const PROVIDER_CONN_STRING As String = "PROVIDER=Microsoft.Jet.OLEDB.4.0;" _
    & "User ID=Admin;" _
    & "Password=;"
    ''' <summary>
    ''' Joined to m_sInstallDirectory with a backslash to form the config path, e.g. "C:\App" gives
    ''' "C:\App\ws.xml".
    ''' </summary>
    Private Const CONFIG_FILE As String = "ws.xml"

    ''' <summary>
    ''' Set from the "td" parameter in Install and read by CreateConfigFile, so Install must set it
    ''' before the config is written; GetFolderFromFileName also uses it as its fallback folder.
    ''' </summary>
    Private m_sInstallDirectory As String
    ''' <summary>
    ''' Taken from the "sAuthCode" parameter and written into the AuthCode element.
    ''' </summary>
    Private m_sAuthCode As String

    Public Sub New()
        MyBase.New()
        InitializeComponent() 'Required by the Component Designer
    End Sub

    ''' <summary>
    ''' The base Install runs first, so an exception there stops the config from being written.
    ''' </summary>
    Public Overrides Sub Install(ByVal stateSaver As System.Collections.IDictionary)
        MyBase.Install(stateSaver)

        ' A missing parameter comes back as Nothing, which later string concatenation treats as
        ' empty text.
        m_sAuthCode = Context.Parameters("sAuthCode")
        m_sInstallDirectory = Context.Parameters("td")

        ' An IOException from CreateConfigFile is rethrown and leaves Install, which makes the
        ' install fail.
        CreateConfigFile(m_sAuthCode)
    End Sub

    'Watch for runtime error
    Public Overrides Sub Uninstall(ByVal savedState As System.Collections.IDictionary)
        ' Holds each path in turn; File.Delete does not throw for a file that does not exist, so
        ' deleting a missing file simply has no effect.
        Dim sFilename As String

        ' The outer Catch shows a message instead of rethrowing, so a failing uninstall never
        ' raises an error to the caller.
        Try
            ' If the base Uninstall throws, none of the files below is deleted and only the
            ' message box appears.
            MyBase.Uninstall(savedState)

            'Attempt to delete the config, install state and log files
            Try
                ' Each delete has its own empty Catch, so a locked or protected file does not stop
                ' the later deletes.
                sFilename = "c:\Program Files\ZalreVo\WebStatus\ws.xml"
                File.Delete(sFilename)
            Catch ex As Exception
            End Try

            Try
                sFilename = "c:\Program Files\ZalreVo\WebStatus\acSetup.InstallState"
                File.Delete(sFilename)
            Catch ex As Exception
            End Try

            Try
                sFilename = "c:\Program Files\ZalreVo\WebStatus\WebStatus.log"
                File.Delete(sFilename)
            Catch ex As Exception
            End Try


            ' Repeats the three deletes for the folder directly under C:\. The paths are fixed, so
            ' files in any other install directory are left in place.
            Try
                sFilename = "c:\ZalreVo\WebStatus\ws.xml"
                File.Delete(sFilename)
            Catch ex As Exception
            End Try

            Try
                sFilename = "c:\ZalreVo\WebStatus\acSetup.InstallState"
                File.Delete(sFilename)
            Catch ex As Exception
            End Try

            Try
                sFilename = "c:\ZalreVo\WebStatus\WebStatus.log"
                File.Delete(sFilename)
            Catch ex As Exception
            End Try

        Catch ex As Exception
            MsgBox("Error performing un-installer tasks for CD WebStatus - " _
            & ex.ToString, MsgBoxStyle.Exclamation, "WebStatus Un-Installer")

        End Try

    End Sub

    ''' <summary>
    ''' Writes the config only when it does not exist yet, so a reinstall keeps the earlier auth
    ''' code, data path and times. If the writer is opened and an IOException occurs, any partly
    ''' written file is deleted and the exception is passed on.
    ''' </summary>
    Private Sub CreateConfigFile(ByVal sCode As String)
        Dim swWS As StreamWriter = Nothing
        Dim bFileCreated As Boolean = False

        Dim sFile As String = m_sInstallDirectory

        Try
            ' When the file already exists, the whole body is skipped and nothing is read or
            ' prompted.
            If Not File.Exists(sFile & "\" & CONFIG_FILE) Then
                'Create the file in installer temp directory
                File.Create(sFile & "\" & CONFIG_FILE).Close()

                ' Marks the file as created by this call; this flag decides both the delete on
                ' error and the Close in Finally.
                bFileCreated = True

                ' The file was just created empty, so appending writes from its start.
                swWS = New StreamWriter(sFile & "\" & CONFIG_FILE, True)

                'Write the XML to the file

                swWS.Write("<?xml version=" & """1.0" & """ ?>")
                swWS.WriteLine("")

                swWS.Write("<config>")
                swWS.WriteLine("")

                swWS.Write("  <AuthCode>")
                swWS.Write(sCode)
                swWS.Write("</AuthCode>")
                swWS.WriteLine("")

                swWS.Write("  <DataFile>")
                Dim sDataFilename As String
                Dim sUpdateTimes As String
                ' May show message boxes and an input prompt partway through writing the file. It
                ' returns "" when no file passed its checks.
                sDataFilename = GetDataFileLocation()
                ' GetDataFileLocation returns "" when nothing was verified. This fixed path is written
                ' as-is and is not checked. GetUpdateTimesFromDb then fails on it and the default
                ' times are used.
                If sDataFilename.Length = 0 Then
                    ' Used when the search found nothing.
                    sDataFilename = "C:\ZalreVo\data\Backend.dat"
                End If
                ' The path is written as it is, with no escaping.
                swWS.Write(sDataFilename)
                swWS.Write("</DataFile>")
                swWS.WriteLine("")


                ' The check period is fixed at 15 seconds.
                swWS.Write("  <UpdateCheckPeriodInSeconds>15</UpdateCheckPeriodInSeconds>")
                swWS.WriteLine("")

                'Get the default update times (if any) for the installer
                sUpdateTimes = GetUpdateTimesFromDb(sDataFilename)
                ' The fixed list is used whenever the database could not be opened or read,
                ' including when the fallback path does not exist.
                If sUpdateTimes = "" Then
                    swWS.Write("  <UpdateTimes>0900,1200,1500,1700,1900</UpdateTimes>")
                    swWS.WriteLine("")
                Else
                    swWS.Write("  <UpdateTimes>" & sUpdateTimes & "</UpdateTimes>")
                    swWS.WriteLine("")
                End If

                swWS.Write("</config>")
                swWS.WriteLine("")
            End If

        Catch ex As IO.IOException
            ' A half-written config would be kept by the next install, so it is removed and the
            ' install fails.
            If swWS IsNot Nothing Then swWS.Close()
            ' Only a file this call created is removed; an existing config is never deleted here.
            If bFileCreated Then File.Delete(sFile & "\" & CONFIG_FILE)
            Throw
        Finally
            ' On the error path the writer was already closed; closing a StreamWriter a second
            ' time is harmless.
            If bFileCreated = True Then
                swWS.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' sDataFile is the Jet Data Source, the full database file path. Returns ""
    ''' on any connection or read failure.
    ''' </summary>
    Public Function GetUpdateTimesFromDb(ByVal sDataFile As String) As String
        Dim bError As Boolean
        Dim oConn As OleDb.OleDbConnection = Nothing
        Dim oRead As OleDbDataReader = Nothing
        Dim sUpdateTimes As String
        Dim sFullConnString As String

        sUpdateTimes = ""

        ' For "C:\ZalreVo\data\Backend.dat" this gives "PROVIDER=Microsoft.Jet.OLEDB.4.0;User
        ' ID=Admin;Password=;Data Source=C:\ZalreVo\data\Backend.dat;".
        sFullConnString = PROVIDER_CONN_STRING & "Data Source=" & sDataFile & ";"

        Try
            oConn = New OleDbConnection(sFullConnString)
        Catch exconn As OleDbException
            bError = True
        Catch ex As Exception
            bError = True
        End Try

        ' If the constructor failed, oConn is Nothing and Open throws a NullReferenceException,
        ' which the general Catch turns into bError.
        Try
            oConn.Open()
        Catch oleDbEx As OleDbException
            bError = True
        Catch ex As Exception
            bError = True
        End Try

        ' When bError is set, nothing is read and the empty string is returned.
        If bError = False Then
            Try
                Dim oCmdSettings As OleDbCommand
                Dim dtOpen As DateTime
                Dim dtClose As DateTime

                Try
                    oCmdSettings = New OleDbCommand()
                    oCmdSettings.CommandText = "SELECT Openhour, Closehour FROM tblSettings;"
                    oCmdSettings.Connection = oConn
                    oRead = oCmdSettings.ExecuteReader
                    ' Only the first row of tblSettings is used. With no rows, Read returns False,
                    ' GetDateTime throws, and the result is "".
                    oRead.Read()
                    dtOpen = oRead.GetDateTime(0)
                    dtClose = oRead.GetDateTime(1)

                    ' Adds a time every three hours from the open time while it is before the
                    ' close time. With 08:00 and 17:00 it adds 0800, 1100 and 1400, then stops at
                    ' 17:00. If the open time is at or after the close time, nothing is added. The
                    ' comparison covers the whole DateTime, date included.
                    Do Until dtOpen >= dtClose
                        sUpdateTimes = sUpdateTimes & dtOpen.ToString("HHmm") & ","
                        dtOpen = dtOpen.AddHours(3)
                    Loop

                    ' Always ends with the close time and one hour after it; the added hour wraps
                    ' past midnight, e.g. 2330 gives 0030.
                    sUpdateTimes = sUpdateTimes & dtClose.ToString("HHmm") & "," & dtClose.AddHours(1).ToString("HHmm")
                    oCmdSettings.Dispose()

                Catch oleDBEx As OleDbException
                    ' Any partly built list is dropped, so callers get either a complete list or
                    ' "".
                    sUpdateTimes = ""
                Catch ex As Exception
                    sUpdateTimes = ""
                End Try


            Finally
                ' Runs only when the connection opened; the reader and the open connection are
                ' closed here whether or not the query succeeded.
                If oRead IsNot Nothing Then
                    oRead.Close()
                    oRead.Dispose()
                End If

                'Dispose of the connection object
                If Not oConn Is Nothing Then
                    If oConn.State = ConnectionState.Open Then
                        oConn.Close()
                        oConn = Nothing
                    End If
                End If
            End Try
        End If

        Return sUpdateTimes
    End Function

    ''' <summary>
    ''' Tries, in order, C:\ZalreVo\Path.ini, C:\ZalreVo\Detailer3.05.accdr, the registry InstallDir
    ''' (its Path.ini, then its accdr) and finally a user prompt. The first source that exists ends
    ''' the search even if its file fails the checks, so later sources are not tried. A file is
    ''' accepted only if it exists and contains a tblSettings table; otherwise "" is returned after
    ''' a message box.
    ''' </summary>
    Public Function GetDataFileLocation() As String
        Dim bHandled As Boolean
        Dim sDataFile As String = ""
        Dim sWrongFileErrMsg As String = "This is not the correct file. Restart the " _
        & "installer to try again. Contact support if you need assistance."
        Dim sDataFileErrMsg As String = "The necessary data file is not " _
        & "where it is supposed to be. Please ensure the credit program " _
        & "was not renamed or moved after installation."

        Dim sIniDatapath As String = ""
        Dim fiop As FileIOPermission
        Dim sDatapath As String

        Dim sFullPath As String

        fiop = New FileIOPermission(FileIOPermissionAccess.Read, "C:\ZalreVo\Path.ini")

        bHandled = False

        'If C:\ZalreVo and the Path.ini exists, use that as it is the most current.
        'If not, try the registry.
        'Finally, give the user a chance to specify the location.
        If System.IO.File.Exists("C:\ZalreVo\Path.ini") Then
            ' Returns "" when the path in the ini is not an existing file; File.Exists("") is
            ' False, so that case shows the missing-file message.
            sIniDatapath = GetDataIniDataFileLocation("C:\ZalreVo\Path.ini")

            If sIniDatapath <> "" Then fiop.AddPathList(FileIOPermissionAccess.Read Or FileIOPermissionAccess.PathDiscovery, sIniDatapath)
            If File.Exists(sIniDatapath) Then
                If JetTableExistIn("tblSettings", sIniDatapath) Then
                    sDataFile = sIniDatapath
                Else
                    MsgBox(sWrongFileErrMsg, MsgBoxStyle.Exclamation, "WebStatus Installer 1")
                End If
            Else
                MsgBox(sDataFileErrMsg, MsgBoxStyle.Exclamation, "WebStatus Installer 2")
            End If

            ' Set even when the file was rejected, so neither the accdr nor the registry is tried
            ' after a Path.ini is found.
            bHandled = True
        End If

        'If C:\ZalreVo\Detailer3.05.accdr exists, use that
        If bHandled = False Then
            If File.Exists("C:\ZalreVo\Detailer3.05.accdr") Then
                If JetTableExistIn("tblSettings", "C:\ZalreVo\Detailer3.05.accdr") Then
                    sDataFile = "C:\ZalreVo\Detailer3.05.accdr"
                Else
                    MsgBox(sWrongFileErrMsg, MsgBoxStyle.Exclamation, "WebStatus Installer 3")
                End If

                bHandled = True
            End If
        End If

        'Check registry location
        If bHandled = False Then
            ' RegValue returns "" when the key or value is missing or cannot be read, which skips
            ' straight to the user prompt.
            sFullPath = RegValue(Microsoft.Win32.RegistryHive.LocalMachine, _
            "\Software\ZalreVo\ZalreVo", "InstallDir", "")

            'Test to see if the value exists
            If sFullPath <> "" Then
                'If it does, test to see if the Path.ini file or an .accdr file exists
                'If so, open that and test the data file location contained within
                fiop.AddPathList(FileIOPermissionAccess.Read Or FileIOPermissionAccess.PathDiscovery, sFullPath & "\Path.ini")
                ' A registry Path.ini takes priority over the accdr in the same folder.
                If File.Exists(sFullPath & "\Path.ini") Then
                    sDatapath = GetDataIniDataFileLocation(sFullPath & "\Path.ini")

                    If sDatapath <> "" Then fiop.AddPathList(FileIOPermissionAccess.Read Or FileIOPermissionAccess.PathDiscovery, sDatapath)
                    If File.Exists(sDatapath) Then
                        If JetTableExistIn("tblSettings", sDatapath) Then
                            sDataFile = sDatapath
                        Else
                            MsgBox(sWrongFileErrMsg, MsgBoxStyle.Exclamation, "WebStatus Installer 4")
                        End If
                    Else
                        MsgBox(sDataFileErrMsg, MsgBoxStyle.Exclamation, "WebStatus Installer 5")
                    End If

                    bHandled = True
                End If

                ' Reached only when InstallDir is set but holds no Path.ini; this branch always
                ' ends the search, whether or not the accdr exists.
                If bHandled = False Then
                    fiop.AddPathList(FileIOPermissionAccess.Read Or FileIOPermissionAccess.PathDiscovery, sFullPath & "\Detailer3.05.accdr")
                    If File.Exists(sFullPath & "\Detailer3.05.accdr") Then
                        If JetTableExistIn("tblSettings", sFullPath & "\Detailer3.05.accdr") Then
                            sDataFile = sFullPath & "\Detailer3.05.accdr"
                        Else
                            MsgBox(sWrongFileErrMsg, MsgBoxStyle.Exclamation, "WebStatus Installer 6")
                        End If
                    Else
                        MsgBox(sDataFileErrMsg, MsgBoxStyle.Exclamation, "WebStatus Installer 7")
                    End If

                    bHandled = True
                End If

            End If

        End If

        If bHandled = False Then
            Dim sUserInput As String
            ' InputBox returns "" when the user cancels, which leads to the final "Unable to
            ' verify" message.
            sUserInput = InputBox("Enter ""Backend.dat"" file location:", "Specify Location of Data File")

            ' The input may be a database file or a folder; a file is checked first.
            If sUserInput <> "" Then
                Try
                    fiop.AddPathList(FileIOPermissionAccess.Read Or FileIOPermissionAccess.PathDiscovery, sUserInput)
                    If File.Exists(sUserInput) Then
                        If JetTableExistIn("tblSettings", sUserInput) Then
                            sDataFile = sUserInput
                        Else
                            MsgBox(sWrongFileErrMsg, MsgBoxStyle.Exclamation, "WebStatus Installer 8")
                        End If
                    ElseIf Not IO.Directory.Exists(sUserInput) Then
                        MsgBox(sDataFileErrMsg, MsgBoxStyle.Exclamation, "WebStatus Installer 9")
                    End If
                    ' A folder is left to the directory branch below, as is any input that threw
                    ' before this line.
                    bHandled = Not IO.Directory.Exists(sUserInput)

                Catch ex As IO.IOException
                Catch ex As Exception
                End Try

                ' Reached for a folder, or when the file check above threw; in that case a folder
                ' name has "\Backend.dat" appended and is checked as a file.
                If bHandled = False Then
                    Try
                        'Is it a directory?
                        If IO.Directory.Exists(sUserInput) Then
                            'Does it contain a Backend.dat file?
                            fiop.AddPathList(FileIOPermissionAccess.Read Or FileIOPermissionAccess.PathDiscovery, sUserInput & "\Backend.dat")
                            If File.Exists(sUserInput & "\Backend.dat") Then
                                If JetTableExistIn("tblSettings", sUserInput & "\Backend.dat") Then
                                    sDataFile = sUserInput & "\Backend.dat"
                                Else
                                    MsgBox(sWrongFileErrMsg, MsgBoxStyle.Exclamation, "WebStatus Installer 10")
                                End If
                            Else
                                MsgBox(sDataFileErrMsg, MsgBoxStyle.Exclamation, "WebStatus Installer 11")
                            End If
                        Else
                            MsgBox(sDataFileErrMsg, MsgBoxStyle.Exclamation, "WebStatus Installer 12")
                        End If
                        ' Not reached when an exception occurs, which leaves bHandled False and
                        ' shows the final message.
                        bHandled = True

                    Catch ex As IO.IOException
                    Catch ex As Exception
                    End Try
                End If
            End If

        End If

        ' Shown for cancelled or empty input and after exceptions in the prompt branches, never
        ' after a rejected file.
        If bHandled = False Then
            MsgBox("Unable to verify the data file location.", MsgBoxStyle.Exclamation, "WebStatus Installer 13")
        End If

        Return sDataFile
    End Function

    ''' <summary>
    ''' Reads the whole ini and removes every line break, so "D:\Data\Backend.dat" followed by a
    ''' newline becomes "D:\Data\Backend.dat"; several lines would be joined into one string.
    ''' Returns "" unless the result is an existing file. A read failure is not caught here.
    ''' </summary>
    Private Function GetDataIniDataFileLocation(ByVal sFilename As String) As String
        Dim sPath As String
        Dim sData As String = ""

        sPath = My.Computer.FileSystem.ReadAllText(sFilename)
        sPath = sPath.Replace(Environment.NewLine, "")
        If File.Exists(sPath) Then sData = sPath

        Return sData
    End Function

    ''' <summary>
    ''' Maps the hive to its base key, opens the subkey read-only and returns the value converted to
    ''' text, or "" when the key or value is missing. Failures are reported through ErrInfo instead
    ''' of being thrown.
    ''' </summary>
    Private Function RegValue(ByVal Hive As RegistryHive _
        , ByVal Key As String _
        , ByVal ValueName As String _
        , Optional ByRef ErrInfo As String = "") As String
        Dim RK As RegistryKey = Nothing
        Dim RSK As RegistryKey
        Dim sValue As String = ""

        Select Case Hive
            Case RegistryHive.ClassesRoot
                RK = Registry.ClassesRoot
            Case RegistryHive.CurrentConfig
                RK = Registry.CurrentConfig
            Case RegistryHive.CurrentUser
                RK = Registry.CurrentUser
            Case RegistryHive.DynData
                RK = Registry.DynData
            Case RegistryHive.LocalMachine
                RK = Registry.LocalMachine
            Case RegistryHive.PerformanceData
                RK = Registry.PerformanceData
            Case RegistryHive.Users
                RK = Registry.Users
        End Select
        Try
            RSK = RK.OpenSubKey(Key)
            ' Wert abfragen und zurückgeben   
            If Not RSK Is Nothing Then
                ' CStr turns non-string values into text, e.g. a DWORD of 5 gives "5".
                sValue = CStr(RSK.GetValue(ValueName, ""))
                RSK.Close()
            End If
        Catch exIO As IO.IOException
            ErrInfo = exIO.Message
        Catch exAE As ArgumentException
            ErrInfo = exAE.Message
        Catch exSe As Security.SecurityException
            ErrInfo = exSe.Message
        Catch ex As Exception
            ErrInfo = ex.Message
        Finally
            ' A value that exists but is empty is reported the same way as a missing one.
            If ErrInfo = "" And sValue = "" Then
                ErrInfo = "No value found for requested registry key"
            End If
        End Try
        Return sValue
    End Function

    ''' <summary>
    ''' Returns the text before the last backslash, e.g. "C:\ZalreVo\data\Backend.dat" gives
    ''' "C:\ZalreVo\data". With no backslash, or one only at position 0, it returns the install
    ''' directory.
    ''' </summary>
    Private Function GetFolderFromFileName(ByVal sFilename As String) As String
        Dim idxLastSlash As Integer
        Dim sDir As String = ""

        idxLastSlash = sFilename.LastIndexOf("\", StringComparison.OrdinalIgnoreCase)

        If idxLastSlash > 0 Then
            sDir = sFilename.Substring(0, idxLastSlash)
        Else
            sDir = m_sInstallDirectory
        End If

        Return sDir
    End Function

    ''' <summary>
    ''' Opens the database with the Jet provider and scans the schema table list for an exact name
    ''' match. It returns False for any file that cannot be created as a connection or opened. An
    ''' exception from the schema query is not caught here.
    ''' </summary>
    Private Function JetTableExistIn(ByVal sTableName As String, ByVal sDatabaseName As String) As Boolean
        Dim berror As Boolean
        Dim bExists As Boolean
        Dim oConn As OleDb.OleDbConnection = Nothing
        Dim sConnStr As String = PROVIDER_CONN_STRING & "Data Source=" & sDatabaseName & ";"

        Try
            oConn = New OleDbConnection(sConnStr)
        Catch exconn As OleDbException
            berror = True
            bExists = False
        Catch ex As Exception
            berror = True
            bExists = False
        End Try

        Dim oTable As DataTable
        Dim oRow As DataRow

        ' A failed constructor or Open skips the schema query and returns False.
        If berror = False Then
            Try
                oConn.Open()
            Catch oleDbEx As OleDbException
                berror = True
                bExists = False
            Catch ex As Exception
                berror = True
                bExists = False
            End Try

            If berror = False Then
                ' get the data for the desired tableName
                ' Four Nothing restrictions list every table the provider reports. Column 2 is
                ' TABLE_NAME. Option Compare Text makes the name comparison below
                ' case-insensitive.
                oTable = oConn.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, _
                New Object() {Nothing, Nothing, Nothing, Nothing})

                'see if it contains sTableName
                For Each oRow In oTable.Rows
                    '2 is the table name
                    If oRow.ItemArray(2).ToString = sTableName Then
                        ' The loop keeps going after a match; the result stays True.
                        bExists = True
                    End If
                Next

                oTable.Dispose()
                oTable = Nothing

                'Dispose of the connection object
                If Not oConn Is Nothing Then
                    ' The connection is closed only on this path, after the table list is read.
                    If oConn.State = ConnectionState.Open Then
                        oConn.Close()
                        oConn = Nothing
                    End If
                End If
            End If
        End If

        Return bExists
    End Function
End Class
