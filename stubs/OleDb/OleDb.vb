' Stand-in for the Windows Jet OLE DB provider (System.Data.OleDb), which Mono does not have.
' The file named by Data Source is opened as a SQLite database through Mono.Data.Sqlite, and
' SQLite's errors reach the callers as OleDbException. It holds only the members this project
' calls; both parts compile it in as source where the OS is not Windows.
Imports System.IO
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Friend Class OleDbException
        Inherits Exception

        Public Sub New(ByVal message As String, ByVal inner As Exception)
            MyBase.New(message, inner)
        End Sub

        ''' <summary>
        ''' Runs a call on SQLite, turning its errors into OleDbException.
        ''' </summary>
        Friend Shared Function Run(Of T)(ByVal oCall As Func(Of T)) As T
            Try
                Return oCall()
            Catch ex As SqliteException
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Function
    End Class

    Friend NotInheritable Class OleDbSchemaGuid
        Public Shared ReadOnly Tables As Guid = Guid.NewGuid()
    End Class

    Friend Class OleDbConnection
        Private ReadOnly m_sDataSource As String
        Friend Sqlite As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Dim oBuilder As New Common.DbConnectionStringBuilder()
            oBuilder.ConnectionString = connectionString
            If oBuilder.ContainsKey("Data Source") Then
                m_sDataSource = CStr(oBuilder("Data Source"))
            End If
        End Sub

        Public ReadOnly Property State() As ConnectionState
            Get
                If Sqlite Is Nothing Then Return ConnectionState.Closed
                Return Sqlite.State
            End Get
        End Property

        Public Sub Open()
            ' SQLite would create a missing file; Jet reports it.
            If Not File.Exists(m_sDataSource) Then
                Throw New OleDbException("Could not find file '" & m_sDataSource & "'.", Nothing)
            End If
            Try
                Sqlite = New SqliteConnection("Data Source=" & m_sDataSource)
                Sqlite.Open()
            Catch ex As SqliteException
                Throw New OleDbException(ex.Message, ex)
            End Try
        End Sub

        Public Sub Close()
            If Sqlite IsNot Nothing Then Sqlite.Close()
        End Sub

        ' Only the Tables schema is asked for, with no restrictions: TABLE_NAME is column 2.
        Public Function GetOleDbSchemaTable(ByVal schema As Guid, ByVal restrictions As Object()) As DataTable
            Return OleDbException.Run(Function() Sqlite.GetSchema("Tables"))
        End Function
    End Class

    Friend Class OleDbCommand
        Public Property Connection As OleDbConnection
        Public Property CommandText As String
        Public Property CommandType As CommandType

        Friend Function ToSqlite() As SqliteCommand
            Return New SqliteCommand(CommandText, Connection.Sqlite)
        End Function

        Public Function ExecuteScalar() As Object
            Return OleDbException.Run(Function() ToSqlite().ExecuteScalar())
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return OleDbException.Run(Function() New OleDbDataReader(ToSqlite().ExecuteReader()))
        End Function

        Public Sub Dispose()
        End Sub
    End Class

    Friend Class OleDbDataReader
        Private ReadOnly m_oReader As SqliteDataReader

        Friend Sub New(ByVal oReader As SqliteDataReader)
            m_oReader = oReader
        End Sub

        Public Function Read() As Boolean
            Return m_oReader.Read()
        End Function

        Public Function GetDateTime(ByVal ordinal As Integer) As DateTime
            Return m_oReader.GetDateTime(ordinal)
        End Function

        Public Sub Close()
            m_oReader.Close()
        End Sub

        Public Sub Dispose()
            m_oReader.Dispose()
        End Sub
    End Class

    Friend Class OleDbDataAdapter
        Public Property SelectCommand As OleDbCommand

        Public Function Fill(ByVal dataSet As DataSet, ByVal srcTable As String) As Integer
            Return OleDbException.Run(Function() New SqliteDataAdapter(SelectCommand.ToSqlite()).Fill(dataSet, srcTable))
        End Function

        Public Sub Dispose()
        End Sub
    End Class

End Namespace
