Option Compare Text

Imports System.ComponentModel.Design
Imports System.ComponentModel.Design.Serialization
Imports System.ComponentModel
Imports System.ServiceProcess
Imports System.Reflection
Imports System.Threading
Imports System.Collections
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Discovery
Imports System.Xml.Serialization

' WebStatus namespace - contains all classes of the WebStatus service.
' Service class - module of the service executable itself.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class wsService
    Inherits System.ServiceProcess.ServiceBase

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    ' The main entry point for the process

    <MTAThread()> _
    Public Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New wsService()}
        ' Blocks until every listed service has stopped.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ' Required by the Component Designer

    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ServiceName = "wsService"
    End Sub

    ' Dispose of cleans up any resources being used.

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not components Is Nothing Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' OnStart - performs intialization when the service starts.

    Protected Overrides Sub OnStart(ByVal args() As String)

        Utils.DebugNote("Starting the WebStatus service...")

        ' OnStart must return quickly to the service controller, so all work runs on a
        ' separate thread.
        wsServiceThread = New Thread(AddressOf MainProcessingThread)
        ' Lowest priority keeps the polling loop from competing with foreground work.
        wsServiceThread.Priority = ThreadPriority.Lowest
        wsServiceThread.Start()

    End Sub

    ' OnStop - performs cleanup code when the service stops.

    Protected Overrides Sub OnStop()
        ' Document that the service is stopping.
        m_bTimeToExit = True
        ' OnStop does not wait. The main thread sees the flag within about one second and then
        ' waits for the upload thread.
        Utils.DebugNote("Stopping the WebStatus service...")
    End Sub

    ' Main processing thread.

    Private Sub MainProcessingThread()
        Dim bFirstTime As Boolean
        Dim sAuthCode As String = ""
        Dim sLastUpdatedTime As String
        Dim bInvalid As Boolean

        Utils.ReadSettings()

        ' Document the ReadSettings in the log.
        Utils.DebugNote("Read configuration")

        sAuthCode = Utils.AuthCode

        ' Under VB string comparison, a Nothing code equals "", so a missing code is treated
        ' as invalid without calling the server.
        If (sAuthCode <> "") Then
            Utils.DebugNote("Have AuthCode - " & sAuthCode)
            ' Only a positive result counts as verified. Zero or a negative value marks the
            ' code invalid.
            If (Utils.AuthCodeVerified(sAuthCode) > 0) Then
                Utils.DebugNote("AuthCode verified.")
                Dim iMaxUpdates As Integer = My.Settings.MaxNumOfUpdatesAllowedInDay
                ' The setting only sizes the list at first, because an ArrayList grows past
                ' its initial capacity.
                m_alUpdateTimes = New ArrayList(iMaxUpdates)
                Utils.GetUpdateTimes(m_alUpdateTimes, iMaxUpdates)
            Else
                bInvalid = True
            End If
        Else
            bInvalid = True
        End If


        If (bInvalid) Then
            Utils.AuthCodeID = -1
            Utils.LogMessage(Utils.AppName, "Invalid AuthCode - while starting service.")
            Utils.LogMessage(Utils.AppName, String.Format("AuthCode: '{0}'", sAuthCode))
            ' The loop below never runs in this case, so m_alUpdateTimes stays Nothing and is
            ' never read.
            m_bTimeToExit = True ' No sense in doing anything else, the server will reject all our calls 
        End If

        ' Seeding with the current time means the first upload waits for the first change of
        ' GetFormattedTime, not for the moment the service starts.
        sLastUpdatedTime = Utils.GetFormattedTime()

        bFirstTime = True

        While Not m_bTimeToExit

            ' Sleep for a second             
            System.Threading.Thread.Sleep(1000)

            ' Do the processing of the jobs

            If (Utils.GetFormattedTime() <> sLastUpdatedTime) Then
                ' It's a new minute...
                ' save new time as last updated...
                sLastUpdatedTime = Utils.GetFormattedTime()
                ' Write to log if we should upload

                Utils.DebugNote("Time: " & sLastUpdatedTime & " and updates are at: " & Utils.Flatten(m_alUpdateTimes))

                ' Because Or evaluates both sides, IsTimeToPerformUpdate still runs and logs
                ' on the first pass.
                If (IsTimeToPerformUpdate(sLastUpdatedTime) Or bFirstTime) Then
                    bFirstTime = False
                    Utils.LogMessage(Utils.AppName, "Time to do an upload: " & sLastUpdatedTime)
                    ' Each upload gets a new thread and replaces the reference, so shutdown
                    ' only waits for the most recent one.
                    wsUpdateThread = New Thread(AddressOf Utils.SendDataToServer)
                    wsUpdateThread.Start()
                End If
            End If

        End While

        ShutdownUpdateThread()

        Utils.DebugNote("Exiting main processing thread.")

    End Sub

    Public Sub ShutdownUpdateThread()
        Utils.DebugNote("in ShutdownUpdateThread()")
        m_bUpdateCanceled = True
        If (Not wsUpdateThread Is Nothing) Then
            If (wsUpdateThread.IsAlive) Then
                Utils.DebugNote("calling thd.Join()")
                ' The wait is capped at the sync period, so a stuck upload cannot block
                ' shutdown indefinitely. The thread may still be running afterwards.
                wsUpdateThread.Join(TimeSpan.FromSeconds(Utils.GetSyncPeriodInSeconds()))
                Utils.DebugNote("After calling thd.Join()")
            End If
        End If
        If (Not wsUpdateThread Is Nothing) Then
            Utils.DebugNote("WebStatus service shutting down. Couldn't join update thread: " & wsUpdateThread.ThreadState.ToString)
        End If
    End Sub

    Private Sub AddScheduledUpdateTime(ByVal sTime As String)
        m_alUpdateTimes.Add(sTime)
    End Sub

    Private Sub RemoveScheduledUpdateTime(ByVal sTime As String)
        m_alUpdateTimes.Remove(sTime)
    End Sub

    Private Function IsTimeToPerformUpdate(ByVal sTimestamp As String) As Boolean
        ' ArrayList.Contains uses ordinal equality, not Option Compare Text. Scheduled entries
        ' must match GetFormattedTime's output exactly.
        Dim bResult As Boolean = m_alUpdateTimes.Contains(sTimestamp)
        Utils.DebugNote("IsTimeToPerformUpdate() at " & sTimestamp & " with return value of " & bResult.ToString & " - " & Utils.Flatten(m_alUpdateTimes))
        Return bResult
    End Function

    ''' <summary>
    ''' These fields are shared between the service, main and upload threads.
    ''' </summary>
    Private m_alUpdateTimes As ArrayList
    Private wsServiceThread As Thread
    Private wsUpdateThread As Thread
    Private m_bUpdateCanceled As Boolean
    Private m_bTimeToExit As Boolean
End Class
