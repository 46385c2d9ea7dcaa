' A header panel that shows a record's series name and title. LoadContent looks up the series by
' the record's SeriesID through a library data source that is disposed afterwards, and falls back
' to "Record <ID>" when the title is empty. When no series is found, it hides the series labels
' and centres the title labels vertically. When there is no Record, all four labels are hidden.
Imports ElvaRia.Data.Local.Controllers
Imports ElvaRia.Tracking
Imports CvPkgUtil = ElvaRiaPackageUtil

Partial Friend Class VideoTitlePanel
    Inherits ContentPanel
    Implements IWithRecord

#Region "IWithRecord"
    Public Property Record As ICvdbRecordWithChapter Implements IWithRecord.Record
#End Region

    Public Sub New()
        InitializeComponent()

        lblSeriesTitle.ForeColor = UiCss.TitleFontColor
        lblSeries.ForeColor = UiCss.NormalTextFontColor
        lblTitleTitle.ForeColor = UiCss.TitleFontColor
        lblTitle.ForeColor = UiCss.NormalTextFontColor
    End Sub

    Public Overrides Sub LoadContent()
        MyBase.LoadContent()

        If Record IsNot Nothing Then
            '--- Load the series for this record ---
            Dim series As CvPkgUtil.CvSeries = Nothing
            ' A SeriesID of zero or less means the record has no series, so no lookup is made.
            If Record.SeriesID > 0 Then
                Dim libDs As CvLibraryDataSource = Nothing
                Try
                    Dim seriesId = Record.SeriesID
                    libDs = CvLibraryData.CreateDataSource()
                    libDs.LoadSeries(seriesId)
                    Dim libData = CvLibraryData.GetLibraryDataCollection(libDs)
                    ' A series missing from the loaded collection leaves series as Nothing, which
                    ' later collapses the series row.
                    If libData.SeriesList.ContainsKey(seriesId) Then
                        series = libData.SeriesList(seriesId)
                        lblSeries.Text = series.Name
                    End If
                Catch ex As Exception
                Finally
                    ' The data source is disposed whether or not the lookup succeeded; a failed
                    ' lookup also leaves series as Nothing.
                    If libDs IsNot Nothing Then libDs.Dispose()
                End Try
            End If

            '--- Initialize the video title ---
            Dim titleText As String = Nothing
            If Not String.IsNullOrEmpty(Record.Title) Then
                titleText = Record.Title
            Else
                titleText = String.Format("Record {0}", Record.ID)
            End If
            lblTitle.Text = titleText


            If series Is Nothing Then
                '--- Hide the series name & title ---
                lblSeriesTitle.Visible = False
                lblSeries.Visible = False
                ' Moves the title caption so it is centred in the panel. For example, Height 60,
                ' label height 20 and Top 35 give an offset of 20 - 35 = -15, which moves it up to
                ' 20. The value label shifts by the same amount, so the two keep their spacing.
                Dim offset As Integer = CInt((Me.Height - lblTitleTitle.Height) / 2) - lblTitleTitle.Top
                lblTitleTitle.Top += offset
                lblTitle.Top += offset
            End If
        Else
            lblSeriesTitle.Visible = False
            lblSeries.Visible = False
            lblTitleTitle.Visible = False
            lblTitle.Visible = False
        End If
    End Sub

End Class
