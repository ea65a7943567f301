Imports SelviRex.Modules.Logging

''' <summary>
''' Access to a Microsoft SQL Server database. Errors are logged, never thrown.
''' </summary>
Public Class MSSQLServer

    Private ReadOnly _Logger As Logger
    Private ReadOnly _ConnectionString As String

    ''' <summary>
    ''' True once a connection to the server has opened.
    ''' </summary>
    Public ReadOnly Property DBInitialized As Boolean = False

    ''' <summary>
    ''' Opens a first connection, waiting at most Timeout seconds for it.
    ''' </summary>
    Public Sub New(LogConfig As LogConfig, ConnectionString As String, Timeout As Integer)
        _Logger = LogConfig.GetLogger()
        Try
            _ConnectionString = New SqlConnectionStringBuilder(ConnectionString) With {.ConnectTimeout = Timeout}.ConnectionString
            Using oConnection As New SqlConnection(_ConnectionString)
                oConnection.Open()
            End Using
            _DBInitialized = True
        Catch ex As Exception
            _Logger.Error(ex, "Could not connect to the database")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row; Nothing when there is no row or the command
    ''' fails.
    ''' </summary>
    Public Function GetScalarValue(SqlCommand As String, Timeout As Integer) As Object
        Try
            Using oConnection As New SqlConnection(_ConnectionString)
                oConnection.Open()
                Using oCommand As New SqlCommand(SqlCommand, oConnection) With {.CommandTimeout = Timeout}
                    Return oCommand.ExecuteScalar()
                End Using
            End Using
        Catch ex As Exception
            _Logger.Error(ex, "Error in GetScalarValue: {0}", SqlCommand)
            Return Nothing
        End Try
    End Function

End Class
