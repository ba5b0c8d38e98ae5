' Passes this project's errors to the ErrorReporter library. LogAndReportError reports the error
' first and then writes it to a log file. Each path turns the optional info list into an array, or
' passes Nothing when no list is given.
Imports ErrorReporter

Module Logging
    Private Const ProjectName As String = "ControlsSl"
#Region "Variables"
    Private _errorSender As ErrorReporter.ErrorReporter
#End Region

    Public Sub LogAndReportError(ByVal source As String, ByVal ex As Exception, Optional ByVal additionalInfo As List(Of String) = Nothing)
        ReportError(source, ex, additionalInfo)
        LogToFile(source, ex, additionalInfo)
    End Sub

    Public Sub ReportError(ByVal source As String, ByVal ex As Exception, Optional ByVal additionalInfo As List(Of String) = Nothing)
        ' The sender is created on the first report and then reused for every later report from
        ' this module.
        If _errorSender Is Nothing Then _errorSender = New ErrorReporter.ErrorReporter(ProjectName, Nothing)
        Dim additionalInfoArray As String() = If(additionalInfo Is Nothing, Nothing, additionalInfo.ToArray())
        _errorSender.SendError(source, ex, additionalInfoArray)
    End Sub

    Public Sub LogToFile(ByVal source As String, ByVal ex As Exception, Optional ByVal additionalInfo As List(Of String) = Nothing)
        Dim additionalInfoArray As String() = If(additionalInfo Is Nothing, Nothing, additionalInfo.ToArray())
        ErrorReporter.ErrorLogger.LogToFile(ProjectName, source, ex, additionalInfoArray, False)
    End Sub

End Module
