Imports System.Data.OleDb
Imports WebStatus.galrenor
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Fetches SQL queries from a web service according to the local database's version, runs each
''' query against a local OLE DB database, and posts the XML results with per-result hashes back to
''' the service. Call Connect before Synchronize, because both service calls use the proxy it
''' creates.
''' </summary>
Public Class Synchronizer

    ''' <summary>
    ''' Holds Nothing until Connect runs and again after Disconnect, so GetQueries and SendResults
    ''' fail outside that window.
    ''' </summary>
    Private _wsService As wsws
    ''' <summary>
    ''' Sent to the server with the query request, copied into the result container, and mixed into
    ''' every result hash.
    ''' </summary>
    Private ReadOnly _authCode As String
    Private ReadOnly _authCodeId As Integer
    Private ReadOnly _connectionString As String
    ''' <summary>
    ''' Opened by OpenDbConnection and cleared by CloseDbConnection, so it exists only for the
    ''' duration of a Synchronize run.
    ''' </summary>
    Private _dbLocal As OleDbConnection
    Private _rethrowExceptions As Boolean


    ''' <summary>
    ''' When False, errors are only logged and the caller carries on; when True, they are logged and
    ''' then thrown again.
    ''' </summary>
    Public Property RethrowExceptions() As Boolean
        Get
            Return _rethrowExceptions
        End Get
        Set(ByVal Value As Boolean)
            _rethrowExceptions = Value
        End Set
    End Property


    Public Sub New(ByVal authCode As String, ByVal connectionString As String)
        _authCode = authCode
        _connectionString = connectionString
    End Sub


    ''' <summary>
    ''' The Nothing check makes repeated calls, or a call before Connect, do nothing.
    ''' </summary>
    Public Sub Disconnect()

        If Not _wsService Is Nothing Then
            _wsService.Dispose()
            _wsService = Nothing
        End If
    End Sub

    Public Sub Connect(ByVal url As String)
        Try
            _wsService = New wsws
            _wsService.Url = url

            ' 5 * 1000 * 60 = 300000 milliseconds, giving each web service call up to five
            ' minutes.
            _wsService.Timeout = 5 * 1000 * 60
        Catch ex As Exception
            LogMessage(AppName, "Unexpected error in SendDataToServer: " & ex.ToString)
            If _rethrowExceptions Then
                Throw ex
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Steps must run in this order: read the version, fetch the queries for it, run them, then
    ''' send the results. If the database cannot be opened, none of these steps run.
    ''' </summary>
    Public Sub Synchronize()


        DebugNote("")
        DebugNote("------------------------------")
        DebugNote("Starting synchronization")

        If OpenDbConnection() Then

            Dim cdVersion As String
            Dim resultContainer As ClientDataContainer
            Dim versionInfo As VersionContainer

            Try

                Try
                    cdVersion = GetCdVersion()
                    DebugNote("Credit Detailer Version: " & cdVersion)

                    DebugNote("Retrieving queries ...")

                    versionInfo = GetQueries(cdVersion)

                    If versionInfo Is Nothing Then
                        LogMessage(AppName, "Unable to retrieve queries: the remote server didn't return any data")

                        ' Leaving from inside the Try still runs the Finally below, so the
                        ' connection is closed here too.
                        Exit Sub
                    End If

                    DebugNote("WsVersion: " & versionInfo.VersionNumber)

                    DebugNote(String.Format("Found {0} queries:", versionInfo.Queries.Length))
                    For Each queryItem As QueryContainer In versionInfo.Queries
                        DebugNote(String.Format(" - {0}", queryItem.EntityName))
                    Next

                    DebugNote("Executing queries ...")

                    resultContainer = ExecuteQueries(versionInfo)

                    DebugNote(String.Format("Returned {0} result sets:", resultContainer.ClientData.Length))
                    For Each queryResult As ClientQueryResult In resultContainer.ClientData
                        DebugNote(String.Format(" - {0}", queryResult.EntityName))
                    Next

                    DebugNote("Sending result sets to the server ...")

                    Me.SendResults(resultContainer)
                    DebugNote("Synchronization completed successfully")
                Catch ex As Exception
                    LogMessage(AppName, "Unexpected error in Synchronize: " & ex.ToString)
                    If _rethrowExceptions Then
                        Throw ex
                    End If
                End Try

            Finally
                ' Runs after success, after a caught error and after the early exit above.
                CloseDbConnection()

                versionInfo = Nothing
                resultContainer = Nothing
            End Try
        End If
    End Sub


    Private Function GetQueries(ByVal cdVersion As String) As VersionContainer
        Return _wsService.GetVersionContainer(cdVersion, _authCode)
    End Function

    Private Sub SendResults(ByVal container As ClientDataContainer)
        _wsService.Synchronize(container)
    End Sub


    ''' <summary>
    ''' Reads VersionID from the settings row whose ID is 1. ExecuteScalar returns an Object, which
    ''' is narrowed to String on return; if no row exists, the result is Nothing.
    ''' </summary>
    Private Function GetCdVersion() As String
        Dim cmd As New OleDbCommand
        cmd.Connection = _dbLocal
        cmd.CommandType = CommandType.Text
        cmd.CommandText = "SELECT tblSettings.VersionID FROM tblSettings WHERE tblSettings.ID = 1"
        Return cmd.ExecuteScalar()
    End Function


    ''' <summary>
    ''' Returns False instead of throwing when RethrowExceptions is off, which lets Synchronize skip
    ''' the whole run.
    ''' </summary>
    Private Function OpenDbConnection() As Boolean

        Dim result As Boolean = False
        LogMessage(AppName, "Opening db connection")
        Try
            _dbLocal = New OleDbConnection(_connectionString)
            _dbLocal.Open()

            result = True

        Catch ex1 As OleDbException
            LogMessage(AppName, "OleDb exception in GetLocalData() error: " & ex1.Message)
            If _rethrowExceptions Then
                Throw ex1
            End If
        Catch ex2 As Exception
            LogMessage(AppName, "general exception in GetLocalData() error: " & ex2.ToString)
            If _rethrowExceptions Then
                Throw ex2
            End If
        End Try

        ' Drops a connection object that was created but failed to open.
        If Not result Then CloseDbConnection()


        Return result

    End Function

    Private Sub CloseDbConnection()
        ' The field is cleared only when the connection was open, so a closed but non-Nothing
        ' connection stays assigned.
        If Not (_dbLocal Is Nothing) AndAlso _dbLocal.State = ConnectionState.Open Then
            _dbLocal.Close()

            _dbLocal = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Runs every query on one shared command and adapter. Each result's table is turned into XML
    ''' text plus a schema, and each result is hashed.
    ''' </summary>
    Private Function ExecuteQueries(ByVal versionInfo As VersionContainer) As ClientDataContainer

        Dim resultContainer As New ClientDataContainer
        resultContainer.AuthCode = _authCode

        Dim command As New OleDbCommand
        command.Connection = _dbLocal
        Dim adapter As New OleDbDataAdapter
        adapter.SelectCommand = command

        Dim resultSet As New DataSet("DataSync")
        resultSet.BeginInit()

        ' One slot per query. A query that fails leaves its slot Nothing, and an empty query list
        ' gives an empty array.
        ReDim resultContainer.ClientData(versionInfo.Queries.Length - 1)

        For i As Integer = 0 To versionInfo.Queries.Length - 1

            Try

                Dim queryResult As ClientQueryResult

                command.CommandText = versionInfo.Queries(i).Query

                Dim queryItem As QueryContainer = versionInfo.Queries(i)

                ' The DataSet is reused, so clearing it keeps each result's XML limited to the
                ' current query's table.
                resultSet.Tables.Clear()
                adapter.Fill(resultSet, queryItem.EntityName)

                queryResult = New ClientQueryResult
                queryResult.EntityName = queryItem.EntityName
                queryResult.ClientKeyField = queryItem.ClientKeyField
                ' Line feeds become spaces and carriage returns are removed, so a CRLF pair turns
                ' into a single space.
                queryResult.ClientData = resultSet.GetXml.Replace(vbLf, " ").Replace(vbCr, "")
                queryResult.Schema = resultSet.GetXmlSchema
                ' Must come after ClientData is set, because the hash is computed from it.
                queryResult.Hash = GenerateHash(resultContainer.AuthCode, queryResult)

                resultContainer.ClientData(i) = queryResult

            Catch ex1 As OleDbException
                LogMessage(AppName, "OleDb error in GetLocalData() error: " & ex1.ToString)
                If _rethrowExceptions Then
                    Throw ex1
                End If
            Catch ex2 As Exception
                LogMessage(AppName, "general exception in GetLocalData() error: " & ex2.ToString)
                If _rethrowExceptions Then
                    Throw ex2
                End If
            End Try
        Next
        ' Removes slots left empty by failed queries. After this, ClientData can be shorter than
        ' Queries, and its positions no longer line up with query indexes.
        resultContainer.ClientData = Array.FindAll(resultContainer.ClientData, Function(r) r IsNot Nothing)

        resultSet.Dispose()
        adapter.Dispose()
        command.Dispose()

        Return resultContainer

    End Function

    ''' <summary>
    ''' Hashes the UTF-16 bytes of authCode, a fixed literal, EntityName and ClientData with all
    ''' line feeds, tabs, carriage returns and spaces removed, so results that differ only in
    ''' whitespace hash alike.
    ''' </summary>
    Private Function GenerateHash(ByVal authCode As String, ByVal queryResult As ClientQueryResult) As String

        Dim hasher As MD5 = MD5.Create()
        Dim hashMaterial As Byte() = hasher.ComputeHash(System.Text.Encoding.Unicode.GetBytes(authCode & "YOUR_HASH_SALT" & queryResult.EntityName & queryResult.ClientData.Replace(vbLf, "").Replace(vbTab, "").Replace(vbCr, "").Replace(" ", "")))
        Dim sBuilder As New System.Text.StringBuilder()

        For i As Integer = 0 To hashMaterial.Length - 1
            ' Each byte becomes two lowercase hex digits (for example, byte 10 becomes "0a"), so
            ' the 16-byte MD5 yields a 32-character string.
            sBuilder.Append(hashMaterial(i).ToString("x2"))
        Next i

        Return sBuilder.ToString()
    End Function

End Class
