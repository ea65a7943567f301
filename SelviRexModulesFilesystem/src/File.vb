Imports SelviRex.Modules.Logging

Public Class File

    Private ReadOnly _Logger As Logger

    Public Sub New(LogConfig As LogConfig)
        _Logger = LogConfig.GetLogger()
    End Sub

    ''' <summary>
    ''' Copies the folder tree SourceDirectory into TargetDirectory, creating folders as needed.
    ''' Without Overwrite, an existing target file makes the copy throw.
    ''' </summary>
    Public Sub CopyDirectory(SourceDirectory As String, TargetDirectory As String, Overwrite As Boolean)
        _Logger.Debug("Copying directory [{0}] to [{1}]", SourceDirectory, TargetDirectory)
        Directory.CreateDirectory(TargetDirectory)

        For Each oFile As String In Directory.GetFiles(SourceDirectory)
            IO.File.Copy(oFile, Path.Combine(TargetDirectory, Path.GetFileName(oFile)), Overwrite)
        Next

        For Each oDirectory As String In Directory.GetDirectories(SourceDirectory)
            CopyDirectory(oDirectory, Path.Combine(TargetDirectory, Path.GetFileName(oDirectory)), Overwrite)
        Next
    End Sub

End Class
