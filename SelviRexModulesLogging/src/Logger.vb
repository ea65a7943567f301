''' <summary>
''' Writes through NLog into the file that LogConfig set up. Messages take String.Format
''' arguments. A block started with NewBlock is marked in the log until EndBlock.
''' </summary>
Public Class Logger

    Private ReadOnly _Logger As NLog.Logger
    Private _Block As String

    Friend Sub New(Logger As NLog.Logger)
        _Logger = Logger
    End Sub

    Public Sub Debug(Message As String, ParamArray Args As Object())
        _Logger.Debug(Message, Args)
    End Sub

    Public Sub Info(Message As String, ParamArray Args As Object())
        _Logger.Info(Message, Args)
    End Sub

    Public Sub Warn(Message As String, ParamArray Args As Object())
        _Logger.Warn(Message, Args)
    End Sub

    Public Sub [Error](Exception As Exception)
        _Logger.Error(Exception, Exception.Message)
    End Sub

    Public Sub [Error](Exception As Exception, Message As String, ParamArray Args As Object())
        _Logger.Error(Exception, Message, Args)
    End Sub

    ''' <summary>
    ''' A new block ends the one before it.
    ''' </summary>
    Public Sub NewBlock(Name As String)
        If _Block IsNot Nothing Then EndBlock()
        _Block = Name
        _Logger.Info("----- {0} -----", Name)
    End Sub

    Public Sub EndBlock()
        If _Block Is Nothing Then Exit Sub
        _Logger.Info("----- End of {0} -----", _Block)
        _Block = Nothing
    End Sub

End Class
