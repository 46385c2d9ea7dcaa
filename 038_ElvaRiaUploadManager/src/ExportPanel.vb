' Exports the link list to an Excel file at a location the user picks, then tries to open it. The
' click handler offers a generated temporary path as the default file name in a save dialog. It
' then runs the exporter on the chosen path and asks the shell to open the result. Errors are
' logged and shown through the root form, which is resolved as a service. The wait cursor set at
' the start is reset in every case.
Imports System.IO
Imports System.Windows.Forms

Friend Class ExportPanel
    Inherits ContentPanel

    Public Sub New()
        InitializeComponent()

        'Set up the buttons.
        btnExportExcel.InitializeImageList(My.Resources.GeneralButtonImages.export_list_button, 38)
        btnExportExcel.KeepActivatedState = False
    End Sub

    Private Sub btnExportExcel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExportExcel.Click
        Dim filePath As String = Nothing

        Try
            Cursor = Cursors.AppStarting
            ' Only the file name of this generated path is used, as the dialog's default; the
            ' export goes to whatever path the user confirms.
            filePath = CvExcelExporter.GenerateTempExcelFilePath()

            'Ask the user where to save the exported file.
            Using sfDialog As New SaveFileDialog()
                sfDialog.FileName = Path.GetFileName(filePath)
                sfDialog.Filter = "Microsoft Excel 2003 spreadsheet (*.xls)|*.xls|All files (*.*)|*.*"
                sfDialog.AddExtension = True
                sfDialog.RestoreDirectory = True

                If sfDialog.ShowDialog(Me) = DialogResult.OK Then
                    filePath = sfDialog.FileName
                Else
                    ' Cancelling skips the export entirely, and the Finally block still restores
                    ' the cursor.
                    Return
                End If
            End Using

            Using excelExporter As New CvExcelExporter
                excelExporter.ExportHomeLinksToExcel(filePath)

                Try
                    ' The path is quoted so a path with spaces reaches the shell as one argument,
                    ' which opens it with the associated application.
                    System.Diagnostics.Process.Start(String.Format("""{0}""", filePath))
                Catch ex As Exception
                    ' At this point the export has already succeeded, so a failure to open the
                    ' file is logged and only the saved location is shown, not an error.
                    ElvaRiaPackageUtil.Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, Nothing, "{FF86CBD7-3450-45FB-BAA6-A372E3E08168}")
                    CvUiUtil.ShowMessageEx( _
                        GetRootForm(), _
                        String.Format("File has been saved to:{1}{0}", filePath, vbCrLf), _
                        "ElvaRia Online", _
                        MessageBoxButtons.OK, _
                        MessageBoxIcon.Information, _
                        MessageBoxDefaultButton.Button1)
                End Try
            End Using
        Catch ex As Threading.ThreadAbortException
            ' Thread aborts are rethrown so they are not reported to the user as an export
            ' failure.
            Throw ex
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of ManagerLogger).RecordMessage(ex, "Error occurred while starting to export the video link list.", "{24625690-255D-43ba-BD3C-2F69484600FC}")
            CvUiUtil.ShowMessageEx( _
                GetRootForm(), _
                String.Format("Error occurred while exporting video links.{1}{1}Details: {0}", ex.Message, vbCrLf), _
                "ElvaRia Online", _
                MessageBoxButtons.OK, _
                MessageBoxIcon.Error, _
                MessageBoxDefaultButton.Button1)
        Finally
            ' Runs on success, cancel and error alike.
            Cursor = Cursors.Default
        End Try
    End Sub

    Private Function GetRootForm() As IRootForm
        Return Me.GetServiceInType(Of IRootForm)()
    End Function
End Class
