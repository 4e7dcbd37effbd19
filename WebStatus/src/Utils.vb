Option Compare Text

Imports System.IO
Imports System.Data.OleDb
Imports System.Configuration
Imports Microsoft.Win32
Imports System.Xml

''' <summary>
''' WebStatus Utility Functions
''' </summary>
Module Utils

    Public Const AppName As String = "CD WebStatus v2.0.2"
    Private Const CONFIG_FILE As String = "ws.xml"
    Private Const PROVIDER_CONN_STRING As String = "PROVIDER=Microsoft.Jet.OLEDB.4.0;User ID=Admin;Password=;"

    ''' <summary>
    ''' Used when the config file has no updatecheckperiodinseconds tag, or when its value
    ''' cannot be converted.
    ''' </summary>
    Private m_nSyncPeriodInSeconds As Long = 15  ' the recommended frequency to check status of monitored folders
    Private m_bDebugMode As Boolean  ' default to FALSE
    Private m_sAuthCode As String
    Private m_nAuthCodeID As Integer
    Private m_sDataFilePath As String
    Private m_sConnectionString As String
    Private m_sHomeDirectory As String
    Private m_sUpdateTimes As String


#Region "Logging and Reporting"

    ''' <summary>
    ''' Log a message to the WebStatus log file
    ''' Note that logging does not now occur to the EventLog. The log is a regular file.
    ''' </summary>
    Public Sub LogMessage(ByVal sSource As String, ByVal sMsg As String)
        Dim Stream As FileStream = Nothing
        Dim Logger As StreamWriter = Nothing

        Dim bContinue As Boolean
        Try
            ' FileMode.Append creates the log if needed; FileShare.Write lets other writers
            ' append at the same time.
            Stream = New FileStream(GetHomeDir() & "\WebStatus.log", FileMode.Append, FileAccess.Write, FileShare.Write)
            ' Set only once the stream is open, so Finally closes nothing when the open
            ' failed.
            bContinue = True
            Logger = New StreamWriter(Stream)
            Try
                Logger.WriteLine("[" & DateTime.Now.ToShortDateString & " " & _
                                 DateTime.Now.ToLongTimeString & "] " & _
                                 sSource & " - " & sMsg)
                Logger.Flush()
            Catch e As IOException
            End Try
        Catch e As IOException
        Finally
            If bContinue Then
                Logger.Close()
                Stream.Close()
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Debug notes are written to the log when m_bDebugMode is set to true
    ''' </summary>
    Public Sub DebugNote(ByVal sMsg As String)
        ' Until ReadSettings meets a debug tag, m_bDebugMode is False and notes are dropped.
        If m_bDebugMode Then
            LogMessage(AppName & " - Debug", sMsg)
        End If
    End Sub

#End Region


#Region "Server Communication"

    ''' <summary>
    ''' Ask the web service for the ID that belongs to the given authorization code.
    ''' Returns the ID, or zero if the code was not accepted.
    ''' </summary>
    Public Function AuthCodeVerified(ByVal sAuthCode As String) As Integer
        Dim bRetry As Boolean
        Dim bVerified As Boolean
        Dim nTries As Integer = 0

        If sAuthCode.Length > 0 Then
            Dim oService As galrenor.wsws
            Dim nRetryLimit As Integer = My.Settings.NetworkRetryLimit
            Try
                oService = New galrenor.wsws
                oService.Url = My.Settings.wswsURL
                LogMessage(AppName, "Target server: " & oService.Url)
                bRetry = True
                While bRetry
                    nTries += 1
                    bRetry = nTries <= nRetryLimit
                    ' The service's answer is stored even when it is zero or negative, so a
                    ' rejected code replaces any ID accepted before it.
                    m_nAuthCodeID = oService.GetToken(sAuthCode)
                    If m_nAuthCodeID > 0 Then
                        bRetry = False
                        bVerified = True
                    Else
                        bRetry = False
                        bVerified = False
                    End If
                End While
            Catch ex As System.Net.WebException
                LogMessage(AppName, "Web Error in AuthCodeVerified: " & ex.ToString())
            Catch ex As System.Web.Services.Protocols.SoapException
                LogMessage(AppName, "SOAP Error in AuthCodeVerified: " & ex.ToString())
            Catch ex As Exception
                LogMessage(AppName, "Unexpected error in AuthCodeVerified: " & ex.ToString())
            Finally
                oService = Nothing
            End Try
        Else
            DebugNote("in AuthCodeVerified() with empty authcode.")
        End If

        ' Zero unless this call verified the code, so an empty code or a caught exception never
        ' returns an ID that an earlier call stored.
        If Not bVerified Then Return 0
        Return m_nAuthCodeID

    End Function


    ''' <summary>
    ''' Send the local data to the web service
    ''' </summary>
    Public Sub SendDataToServer()
        Dim oSync As New Synchronizer(AuthCode, m_sConnectionString)
        Try
            oSync.Connect(My.Settings.wswsURL)
            oSync.Synchronize()
        Catch ex As Exception
            LogMessage(AppName, "Error during synchronization: " & ex.ToString())
        Finally
            ' Disconnect runs whether or not Connect succeeded.
            oSync.Disconnect()
            oSync = Nothing
            ' Collect, wait for finalizers, then collect again so objects released by those
            ' finalizers are reclaimed before the next sync.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
        End Try
    End Sub

#End Region


#Region "Settings Accessors"

    Public Sub SetUpdateTimes(ByVal sTimes As String)
        DebugNote("in SetUpdateTimes() with: " & sTimes)
        If sTimes = "" Then
            ' An empty list becomes a single daily update at 0000.
            m_sUpdateTimes = "0000"
        Else
            m_sUpdateTimes = sTimes
        End If
    End Sub


    ''' <summary>
    ''' Fill the list with the configured update times (HHmm), up to the number allowed per day
    ''' </summary>
    Public Sub GetUpdateTimes(ByRef alUpdateTimes As ArrayList, ByVal nUpdatesAllowedPerDay As Integer)
        If m_sUpdateTimes = "" Then
            DebugNote("in GetUpdateTimes() with: " & m_sUpdateTimes & ". Setting to 0000")
            m_sUpdateTimes = "0000"
        End If

        If InStr(m_sUpdateTimes, ",") = 0 Then
            DebugNote("in GetUpdateTimes() and there are no commas.")
            ' Each entry is trimmed, padded to four digits ("930" is "0930") and cut to its first
            ' four characters. Example: "0800, 1230,1700" with 2 allowed per day adds "0800" and
            ' "1230".
            alUpdateTimes.Add(m_sUpdateTimes.Trim.PadLeft(4, "0"c).Substring(0, 4))
        Else
            Dim aTimes() As String
            Dim i As Integer
            aTimes = m_sUpdateTimes.Split(","c)
            For i = 0 To aTimes.Length - 1
                ' The per-day limit applies only to comma lists; a single time is always
                ' added.
                If i >= nUpdatesAllowedPerDay Then Exit For
                aTimes(i) = aTimes(i).Trim.PadLeft(4, "0"c)
                DebugNote("in GetUpdateTimes(). Adding time: " & aTimes(i).Substring(0, 4) & ".")
                alUpdateTimes.Add(aTimes(i).Substring(0, 4))
            Next
        End If
    End Sub


    Public Function GetFormattedTime() As String
        Return Date.Now.ToString("HHmm")
    End Function

    Public Function GetFormattedTime(ByVal dTime As Date) As String
        Return dTime.ToString("HHmm")
    End Function


    Public Sub SetDebugMode(ByVal sValue As String)
        m_bDebugMode = IsFlagSet(sValue)
    End Sub

    Private Function IsFlagSet(ByVal sValue As String) As Boolean
        Static acTrueFlags() As Char = {"Y"c, "y"c, "T"c, "t"c, "1"c, "2"c, "3"c, "4"c}
        ' Only the first character counts: "Yes", "true" and "1" set the flag, while "No" and
        ' "0" do not, nor does an empty value.
        Return Not (Left(sValue, 1).IndexOfAny(acTrueFlags) = -1)
    End Function

    Public Function GetDebugMode() As Boolean
        Return m_bDebugMode
    End Function


    Public Property AuthCode() As String
        Get
            Return m_sAuthCode
        End Get
        Set(ByVal value As String)
            m_sAuthCode = value
        End Set
    End Property

    Public Property AuthCodeID() As Integer
        Get
            Return m_nAuthCodeID
        End Get
        Set(ByVal value As Integer)
            m_nAuthCodeID = value
        End Set
    End Property


    Public Sub SetSyncPeriodInSeconds(ByVal sSeconds As String)
        ' Unlike the config reader, this applies no 60-second cap, and CLng throws on
        ' non-numeric text.
        m_nSyncPeriodInSeconds = CLng(sSeconds)
    End Sub

    Public Function GetSyncPeriodInSeconds() As Long
        Return m_nSyncPeriodInSeconds
    End Function


    ''' <summary>
    ''' The folder this program runs from; C:\TEMP if it cannot be determined
    ''' </summary>
    Public Function GetHomeDir() As String
        ' Cached after the first call. The C:\TEMP fallback applies only when the process path
        ' comes back empty.
        If m_sHomeDirectory = "" Then
            m_sHomeDirectory = GetMyDir()
            If m_sHomeDirectory = "" Then
                m_sHomeDirectory = "C:\TEMP"
            End If
        End If
        Return m_sHomeDirectory
    End Function

    Private Function GetMyDir() As String
        Dim oDir As DirectoryInfo
        Dim oFile As FileInfo
        Dim oProcess As Process
        Dim sDir As String = ""

        Try
            oProcess = Process.GetCurrentProcess()
            oFile = New FileInfo(oProcess.MainModule.FileName)
            oDir = oFile.Directory
            sDir = oDir.FullName
        Catch ex As IOException
            LogMessage(AppName, ex.Message)
        Finally
            oFile = Nothing
            oDir = Nothing
            oProcess = Nothing
        End Try

        Return sDir

    End Function


    ''' <summary>
    ''' Join the items of a list into one string, each followed by a space
    ''' </summary>
    Public Function Flatten(ByVal arrList As ArrayList) As String
        Dim sResult As String = ""
        Dim sItem As String
        For Each sItem In arrList
            ' Every item is followed by a space, so {"a","b"} gives "a b " with a trailing
            ' space.
            sResult = sResult & sItem.ToString() & " "
        Next
        Return sResult
    End Function

#End Region


#Region "Data Acquisition"

    ''' <summary>
    ''' Locate the credit program's data file. Check Detailer.mdb first, and
    ''' if it's not found look for its predecessor, Data.ini. Perform a different
    ''' check to see if there's a reference to a MDB file in the registry. Finally,
    ''' if none of these happy paths work, check a combination of registry settings
    ''' and default locations. If it can be found, it better be an MDB file with a table
    ''' called tblSettings in it - at the moment, that's the only way I know how to check
    ''' identify a file to ensure the user isn't pointing somety else's data file.
    ''' </summary>
    Function GetDataFileLocation() As String
        Dim sDataLocation As String = ""
        Dim sErrorMessage As String = "This is not the correct file. Restart the installer to try again. Contact support if you need assistance."
        Dim sErrorMessage2 As String = "The necessary data file is not where it is supposed to be. Please ensure the credit program was not renamed or moved after installation."
        Dim sMDBlocation As String = ""
        ' Search order is the fixed default folder, then the install folder from the registry,
        ' then a folder typed by the user. A data file counts only if it has a tblSettings
        ' table. The result is the accepted data file; an empty result means none was.
        If File.Exists("C:\ZalreVo\Detailer.mdb") Then
            ' JetTableExistIn throws wsException when a database cannot be opened, so such a
            ' failure leaves this function instead of reaching a message box.
            If JetTableExistIn("tblSettings", "C:\ZalreVo\Detailer.mdb") Then
                sMDBlocation = "C:\ZalreVo\Detailer.mdb"
            Else
                If File.Exists("C:\ZalreVo\Data.ini") Then
                    sDataLocation = GetDataIniDataFileLocation("C:\ZalreVo\Data.ini")
                    If File.Exists(sDataLocation) Then
                        If JetTableExistIn("tblSettings", sDataLocation) Then
                            sMDBlocation = sDataLocation
                        Else
                            ' problem
                            Dim sFile2Location As String = InputBox("Enter File2 file location:", "Specify Location of Data File", "")
                            If sFile2Location <> "" Then
                                ' In these prompts the user's folder is checked for
                                ' Backend.dat, not Detailer.mdb.
                                If File.Exists(sFile2Location & "\Backend.dat") AndAlso JetTableExistIn("tblSettings", sFile2Location & "\Backend.dat") Then
                                    sMDBlocation = sFile2Location & "\Backend.dat"
                                Else
                                    MsgBox(sErrorMessage)
                                End If
                            End If
                        End If
                    Else
                        Dim sFile2Location As String = InputBox("Enter File2 file location:", "<title>", "")
                        If sFile2Location <> "" Then
                            If File.Exists(sFile2Location & "\Backend.dat") AndAlso JetTableExistIn("tblSettings", sFile2Location & "\Backend.dat") Then
                                sMDBlocation = sFile2Location & "\Backend.dat"
                            Else
                                MsgBox(sErrorMessage)
                            End If
                        End If
                    End If
                Else
                    MsgBox(sErrorMessage2)
                End If
            End If
        Else
            ' here's where my initial assumption is wrong. Problems arise when there is no data in the registry - sometimes, I'm sure
            Dim sFileLocation As String = RegValue(RegistryHive.LocalMachine, "\Software\ZalreVo\ZalreVo", "InstallDir")
            ' An empty string means the key or value was missing or unreadable, and the user
            ' is then asked for the folder.
            If sFileLocation <> "" Then
                If File.Exists(sFileLocation & "\Detailer.mdb") Then
                    If JetTableExistIn("tblSettings", sFileLocation & "\Detailer.mdb") Then
                        sMDBlocation = sFileLocation & "\Detailer.mdb"
                    Else
                        If File.Exists(sFileLocation & "\Data.ini") Then
                            sDataLocation = GetDataIniDataFileLocation(sFileLocation & "\Data.ini")
                            If File.Exists(sDataLocation) Then
                                If JetTableExistIn("tblSettings", sDataLocation) Then
                                    sMDBlocation = sDataLocation
                                Else
                                    ' problem
                                    Dim sFile2Location As String = InputBox("Enter File2 file location:", "<title>", "")
                                    If sFile2Location <> "" Then
                                        If File.Exists(sFile2Location & "\Backend.dat") AndAlso JetTableExistIn("tblSettings", sFile2Location & "\Backend.dat") Then
                                            sMDBlocation = sFile2Location & "\Backend.dat"
                                        Else
                                            MsgBox(sErrorMessage)
                                        End If
                                    End If
                                End If
                            Else
                                Dim sFile2Location As String = InputBox("Enter File2 file location:", "<title>", "")
                                If sFile2Location <> "" Then
                                    If File.Exists(sFile2Location & "\Backend.dat") AndAlso JetTableExistIn("tblSettings", sFile2Location & "\Backend.dat") Then
                                        sMDBlocation = sFile2Location & "\Backend.dat"
                                    Else
                                        MsgBox(sErrorMessage)
                                    End If
                                End If
                            End If
                        Else
                            MsgBox(sErrorMessage2)
                        End If
                    End If
                End If
            Else
                ' Here the typed folder goes through the same Detailer.mdb and Data.ini checks
                ' as the other locations.
                Dim sFile2Location As String = InputBox("Enter Backend.dat file location:", "Enter Full Path and Filename to DataFile", "")
                If sFile2Location <> "" Then
                    If File.Exists(sFile2Location & "\Detailer.mdb") Then
                        If JetTableExistIn("tblSettings", sFile2Location & "\Detailer.mdb") Then
                            sMDBlocation = sFile2Location & "\Detailer.mdb"
                        Else
                            If File.Exists(sFile2Location & "\Data.ini") Then
                                sDataLocation = GetDataIniDataFileLocation(sFile2Location & "\Data.ini")
                                If File.Exists(sDataLocation) Then
                                    If JetTableExistIn("tblSettings", sDataLocation) Then
                                        sMDBlocation = sDataLocation
                                    Else
                                        MsgBox(sErrorMessage)
                                    End If
                                Else
                                    MsgBox(sErrorMessage2)
                                End If
                            Else
                                MsgBox(sErrorMessage2)
                            End If
                        End If
                    Else
                        MsgBox(sErrorMessage2)
                    End If
                Else
                    MsgBox(sErrorMessage2)
                End If
            End If
        End If

        Return sMDBlocation

    End Function

    ''' <summary>
    ''' Look inside Data.Ini to find the file location. Return the filename on success
    ''' or a blank string on failure.
    ''' </summary>
    Public Function GetDataIniDataFileLocation(ByVal sFilename As String) As String
        Dim sData As String
        Dim sData2 As String = ""

        ' now read the data inside Data.ini. It contains the 
        ' path to the File2 file, so no need to mess with the user.
        sData = My.Computer.FileSystem.ReadAllText(sFilename)
        ' Every line break is removed, not just a trailing one, so the whole file is read as
        ' one path. That path is returned only if the file exists; otherwise the result is
        ' blank.
        sData = sData.Replace(Environment.NewLine, "")
        If File.Exists(sData) Then
            sData2 = sData
        End If
        Return sData2

    End Function


    ''' <summary>
    ''' Given a full filename, locate the last backslash, and return the folder that contains the file.
    ''' E.G., "c:\temp\test.dat" would return "c:\temp"
    ''' </summary>
    ''' <remarks>If there is no folder, currently we return the location of this program/service.</remarks>
    Public Function GetFolderFromFileName(ByVal sFilename As String) As String
        Dim nLastBackslash As Integer
        Dim sFileFolder As String = ""

        nLastBackslash = sFilename.LastIndexOf("\", StringComparison.OrdinalIgnoreCase)
        ' Index 0 is treated like no backslash at all: "\test.dat" and "test.dat" both give
        ' the home directory.
        If nLastBackslash > 0 Then
            sFileFolder = sFilename.Substring(0, nLastBackslash)
        Else
            sFileFolder = GetHomeDir()
        End If
        Return sFileFolder

    End Function

#End Region


#Region "Data Validation"

    ''' <summary>
    ''' Check to see if a table exists in a particular place
    ''' </summary>
    ''' <remarks>Note that credit prog must not bet running since JET will block.</remarks>
    Function JetTableExistIn(ByVal sTableName As String, ByVal sDatabaseName As String) As Boolean

        Dim sConnStr As String

        sConnStr = PROVIDER_CONN_STRING & "Data Source=" & sDatabaseName & ";"

        Dim JetConnection As OleDbConnection

        Try                ' Instantiate Connection with connection string
            JetConnection = New OleDbConnection(sConnStr)
        Catch eOleDb As OleDbException
            Throw New wsException("TableExistsIn(): Error creating connection string: " & eOleDb.ToString())
        Catch e As Exception
            Throw New wsException("TableExistsIn(): Error creating connection string: " & e.ToString())
        End Try

        Try                ' open the database connection
            JetConnection.Open()
        Catch eOleDb As OleDbException
            Throw New wsException("TableExistsIn(): Error opening database (" & sDatabaseName & ")." & vbCrLf & eOleDb.ToString())
        Catch e As Exception
            Throw New wsException("TableExistsIn(): Error opening database (" & sDatabaseName & "): " & e.ToString())
        End Try

        Dim dt As DataTable
        Dim dr As DataRow
        Dim bFound As Boolean

        ' Four Nothing restrictions return every table the provider lists, system tables
        ' included.
        dt = JetConnection.GetOleDbSchemaTable(OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, Nothing})

        For Each dr In dt.Rows
            ' Column 2 of an OLE DB Tables schema row is TABLE_NAME. Option Compare Text makes
            ' this = case-insensitive, so "TBLSETTINGS" matches as well.
            If dr.ItemArray()(2).ToString = sTableName Then
                bFound = True
            End If
        Next
        dt.Dispose()
        dt = Nothing

        If Not JetConnection Is Nothing Then
            If JetConnection.State = ConnectionState.Open Then
                JetConnection.Close()
                JetConnection = Nothing
            End If
        End If

        Return bFound

    End Function

#End Region


#Region "Registry and Settings Functions"

    ''' <summary>
    ''' ReadSettings reads from the config file and sets various items of interest.
    ''' DataFile is the MS Access datafile; its location comes from the config file or,
    ''' if the config file does not name it, from the credit program's install location.
    ''' </summary>
    Public Sub ReadSettings()
        Dim config As XmlTextReader
        Dim sFilespec As String

        ' check and log whether config file exists
        sFilespec = GetHomeDir() & "\" & CONFIG_FILE
        If File.Exists(sFilespec) Then
            DebugNote("Reading config from " & sFilespec)
            config = New XmlTextReader(sFilespec)
            Try
                While (config.Read())
                    ' Only element nodes are examined. Tag names are lowercased first, so they
                    ' match in any case.
                    If config.NodeType = XmlNodeType.Element Then
                        DebugNote(" config tag: " & config.Name.ToLower)

                        ' check against a list of tags we want to trap for during config file reading
                        Select Case config.Name.ToLower
                            Case Is = "authcode"
                                m_sAuthCode = config.ReadString.Replace(Environment.NewLine, "")

                            Case Is = "datafile"
                                m_sDataFilePath = config.ReadString.Replace(Environment.NewLine, "")
                                m_sConnectionString = PROVIDER_CONN_STRING & "Data Source=" & _
                                    m_sDataFilePath & ";"

                            Case Is = "updatecheckperiodinseconds"
                                Try
                                    ' Values above 60 are capped, so 90 becomes 60. A
                                    ' non-numeric value falls back to 15. Smaller values, zero
                                    ' included, are kept as read.
                                    m_nSyncPeriodInSeconds = CLng(config.ReadString.Replace(Environment.NewLine, ""))
                                    If m_nSyncPeriodInSeconds > 60 Then m_nSyncPeriodInSeconds = 60
                                Catch ex As Exception
                                    m_nSyncPeriodInSeconds = 15
                                End Try

                            Case Is = "updatetimes"
                                SetUpdateTimes(config.ReadString.Replace(Environment.NewLine, ""))

                            Case Is = "debug"
                                SetDebugMode(config.ReadString.Replace(Environment.NewLine, ""))

                        End Select
                    End If
                End While
            Catch objError As IOException
                Utils.LogMessage(AppName, "ReadSettings() error: " & objError.ToString)
            Catch objError As XmlException
                Utils.LogMessage(AppName, "ReadSettings() error: " & objError.ToString)
            Finally
                config.Close()
                ' This runs even after an IO or XML error. GetDataFileLocation can show input and
                ' message boxes.
                If m_sDataFilePath = "" Then
                    m_sDataFilePath = GetDataFileLocation()
                    m_sConnectionString = PROVIDER_CONN_STRING & "Data Source=" & m_sDataFilePath & ";"
                End If
            End Try
        Else
            Utils.LogMessage(AppName, "Config file is missing - " & sFilespec)
        End If

    End Sub


    ''' <summary>
    ''' Get a value from a requested registry key
    ''' </summary>
    ''' <param name="Hive">Enumerated</param>
    ''' <param name="Key">e.g., Software\Foxit Software</param>
    ''' <param name="ValueName">e.g., DownloadFeed</param>
    ''' <remarks>ValueName returns the value, e.g., the value of DownloadFeed.
    ''' ErrInfo returns the error information captured but, more importantly, 
    ''' ErrInfo also returns the same information that is sent back with the
    ''' return value. (E.G., if the return value sends -1, ErrInfo will have a
    ''' statement like "no value found for the requested registry key.")</remarks>
    Public Function RegValue(ByVal Hive As RegistryHive, ByVal Key As String, ByVal ValueName As String, _
        Optional ByRef ErrInfo As String = "") As String

        '
        ' PURPOSE:  Get a value from a requested registry key
        '
        ' EXAMPLE:  RegValue(RegistryHive.LocalMachine, _
        '                    "Software\Foxit Software", _
        '                    "DownloadFeed", _
        '                    ErrInfo)

        Dim rootKey As Microsoft.Win32.RegistryKey = Nothing
        Dim RegKey As Microsoft.Win32.RegistryKey
        Dim value As String = ""

        Select Case Hive
            Case RegistryHive.ClassesRoot
                rootKey = Registry.ClassesRoot

            Case RegistryHive.CurrentConfig
                rootKey = Registry.CurrentConfig

            Case RegistryHive.CurrentUser
                rootKey = Registry.CurrentUser

            Case RegistryHive.DynData
                rootKey = Registry.DynData

            Case RegistryHive.LocalMachine
                rootKey = Registry.LocalMachine

            Case RegistryHive.PerformanceData
                rootKey = Registry.PerformanceData

            Case RegistryHive.Users
                rootKey = Registry.Users

        End Select

        Try
            ' A hive not listed above leaves rootKey Nothing; the general catch then records
            ' the error message in ErrInfo.
            RegKey = rootKey.OpenSubKey(Key)        ' May not have permission
            If Not (RegKey Is Nothing) Then
                ' A missing value returns the "" default; a non-string value is converted by
                ' CStr.
                value = CStr(RegKey.GetValue(ValueName, "")) ' Cast Object to String
                RegKey.Close()
            End If

        Catch ex As System.IO.IOException
            ErrInfo = ex.Message
        Catch ex As System.ArgumentException
            ErrInfo = ex.Message
        Catch ex As System.Security.SecurityException
            ErrInfo = ex.Message
        Catch ex As Exception
            ErrInfo = ex.Message
        Finally
            ' ErrInfo is ByRef, so a non-empty value passed in by the caller is kept and this
            ' message is not set.
            If (ErrInfo = "") And (value = "") Then
                ErrInfo = "No value found for requested registry key"
            End If
        End Try

        Return value

    End Function

#End Region


End Module
