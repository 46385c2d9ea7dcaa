' Sets up logging for the usage report. CvLogger gives the base logger a folder under the
' application base directory and a file prefix, and CvLog is the LoggerManager closed over
' CvLogger, forwarding messages to its base.
Imports ElvaRia.CvControls
Imports ElvaRiaPackageUtil.Log
Imports UsageReport.CvConstants

Public Class CvLogger
    Inherits LoggerBase

    Public Sub New()
        MyBase.New()

        Me.DirectoryPath = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs\ElvaRia Library Usage Report\")
        Me.FilePrefix = "LibraryUsageReport"
    End Sub

End Class


Public Class CvLog
    Inherits LoggerManager(Of CvLogger)

    Public Enum MessageDetailLevel
        BasicMessage = 1
        DetailMessage = 2
        ErrorMessage = 4
        ErrorTrace = 8
    End Enum

    ''' <summary>
    ''' Runs once, before any shared member of CvLog is first used, so CategoryName is already set
    ''' when the first RecordMessage call arrives.
    ''' </summary>
    Shared Sub New()
        '''''''''''''''''''''''''''''''''''''
        ' Every thing can change here.
        '''''''''''''''''''''''''''''''''''''
        CategoryName = CvConstants.CV_USAGE_REPORT_NAMESPACE
    End Sub

    Public Overloads Shared Sub RecordMessage(ByVal lpEx As System.Exception, ByVal lpStrMsg As String, ByVal lpStrTraceCode As String, ByVal intMsgLevel As MessageDetailLevel)
        LoggerManager(Of CvLogger).RecordMessage(lpEx, lpStrMsg, lpStrTraceCode)
    End Sub

End Class
