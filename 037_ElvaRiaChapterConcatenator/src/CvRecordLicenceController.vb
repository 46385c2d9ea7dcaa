' Checks the content licences of the library's video records and keeps
' MainForm.RootForm.InvalidVideos holding the sorted IDs of records that must be withheld from
' users. ValidateExpiredLicensedRecords picks a server or manager route by
' MainForm.isLocalManager. Both routes build a LocalContentValidator over the data source's raw
' data, attach shared event handlers and call Run. The completed handler splits the validator's
' results into valid, expired and unlicensed records, may offer the server user a renewal through
' Subscriptions, and otherwise rebuilds the invalid list; the aborted handler reports the failure
' and marks every licensed record invalid. Every write to InvalidVideos happens under a lock on
' that list.
Imports ElvaRia.License.Validator
Imports ElvaRia.Data.Local
Imports ElvaRia.License
Imports System.Threading

Friend Class CvRecordLicenceController

  ''' <summary>
  ''' Licensee name read once in the shared constructor and copied into the CustomInfo of each
  ''' validator built here.
  ''' </summary>
  Private Shared schoolName As String
  ''' <summary>
  ''' Caption for the message boxes this class shows.
  ''' </summary>
  Private Shared appName As String

  ' --------------------------------
  Shared Sub New()

    ' Runs once before any shared member is first used; the Using block disposes the licence
    ' object after its name is copied.
    Using licence As New ElvaRiaPackageUtil.CvLicense
      schoolName = licence.Name
    End Using

    If MainForm.isLocalManager Then
      appName = "ElvaRia Chapter Concatenator"
    Else
      appName = "ElvaRia Chapter Concatenator"
    End If

  End Sub

  ' --------------------------------
  Public Shared Sub ValidateExpiredLicensedRecords(ByVal datasource As ILibraryDataSource)
    ' True selects the server route, which also handles aborts and can offer renewal; false
    ' selects the manager route.
    If MainForm.isLocalManager Then
      ValidateExpiredLicensedRecordsInServer(datasource)
    Else
      ValidateExpiredLicensedRecordsInManager(datasource)
    End If
  End Sub

  ' --------------------------------
  Private Shared Sub ValidateExpiredLicensedRecordsInServer(ByVal datasource As ILibraryDataSource)

    ' One CustomInfo instance is shared by the repository and the validator, so both check against
    ' the same licensee.
    Dim licenceInfo As New ElvaRia.License.CustomInfo With {.SchoolName = schoolName}
    Dim licenceRepository As New LocalLicenceRepository With {.Licensee = licenceInfo}
    Dim validator As New LocalContentValidator With {.Licensee = licenceInfo, .DataSource = datasource.RawData, .LicenceRepository = licenceRepository}

    AddHandler validator.ProcessStarted, AddressOf Validator_ProcessStarted
    AddHandler validator.ProcessAborted, AddressOf Validator_ProcessAborted
    AddHandler validator.ProcessCompleted, AddressOf Validator_ProcessCompleted

    ' Handlers are attached before Run so that none of the events raised during the run is missed.
    validator.Run()

  End Sub

  ' --------------------------------
  Private Shared Sub Validator_ProcessStarted(ByVal sender As Object, ByVal e As EventArgs)

  End Sub

  ' --------------------------------
  Private Shared Sub Validator_ProcessAborted(ByVal sender As Object, ByVal e As ContentValidationEventArgs)

    ' A missing exception or a thread abort ends the handler silently, leaving InvalidVideos
    ' unchanged.
    If e.Exception Is Nothing OrElse TypeOf e.Exception Is ThreadAbortException Then Exit Sub

    Dim msg As String = Nothing
    If TypeOf e.Exception Is License.LicenseException Then
      If e.Exception.InnerException Is Nothing Then
        msg = String.Format("ElvaRia content licence validation failed.{0}{0}{1}{0}{0}None of the licensed videos will be available to ElvaRia users.", ControlChars.NewLine, e.Exception.Message)
      Else
        msg = String.Format("ElvaRia content licence validation failed.{0}{0}{1}{0}{0}None of the licensed videos will be available to ElvaRia users.", ControlChars.NewLine, e.Exception.Message)
      End If
    Else
      msg = String.Format("ElvaRia content licence validation failed.{0}{0}Error occurred while validating content licence.{0}{0}None of the licensed videos will be available to ElvaRia users.{0}{0}Details: {1}", ControlChars.NewLine, e.Exception.Message)
    End If
    ' The user is told before the invalid list changes, and the same message is logged with its
    ' exception.
    CvUiUtil.ShowMessage(MainForm.RootForm, msg, appName, MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
    ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(e.Exception, msg, "{34F17974-1445-4342-8EC6-50EF30E48FA5}")

    Dim validator As LocalContentValidator = CType(sender, LocalContentValidator)
    ' With validation failed, nothing is known to be valid, so every record the repository reports
    ' as licensed is marked invalid; IDs are sorted ascending, e.g. 7, 2, 5 becomes 2, 5, 7.
    Dim licenceExpiredRecordList As IEnumerable(Of ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow) = LocalLicenceRepository.GetLicensedRecordList(validator.DataSource)
    ' Clear and AddRange run under one lock so other code locking the same list never sees it half
    ' rebuilt.
    SyncLock MainForm.RootForm.InvalidVideos
      MainForm.RootForm.InvalidVideos.Clear()
      MainForm.RootForm.InvalidVideos.AddRange((From licensedRecord In licenceExpiredRecordList Select licensedRecord.ID).OrderBy(Function(id) id))
    End SyncLock

  End Sub

  ' --------------------------------
  Private Shared Sub Validator_ProcessCompleted(ByVal sender As Object, ByVal e As ContentValidationEventArgs)
    Try

      Dim validator As LocalContentValidator = CType(sender, LocalContentValidator)
      Dim licenceExpiredRecordList As IEnumerable(Of ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow) = LocalLicenceRepository.GetLicensedRecordList(validator.DataSource)
      ' Records from non-expired results; used below to drop any record that also appears under a
      ' valid licence.
      Dim validRecordList As IEnumerable(Of ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow) = GetValidRecordList(e.Results)

      Dim licenceExpiredRecordList2 As New List(Of ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow)
      Dim unlicensedRecordList2 As New List(Of ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow)

      For Each result As ContentValidationResult In e.Results
        If result.LicenceExpired AndAlso result.Records IsNot Nothing Then
          ' Left anti-join that keeps the result's records whose ID matches no valid record, e.g.
          ' records with IDs 1, 2, 3 and valid IDs {2} give 1 and 3.
          Dim re = From recordRow In result.Records _
                  Group Join validRecord In validRecordList On recordRow.ID Equals validRecord.ID Into recordGroup = Group _
                  From emptyRecord In recordGroup.DefaultIfEmpty Where emptyRecord Is Nothing Select recordRow


          ' An expired result that still carries a licence object counts as expired; one without a
          ' licence counts as unlicensed.
          If result.Licence IsNot Nothing Then
            licenceExpiredRecordList2.AddRange(re)
          Else
            unlicensedRecordList2.AddRange(re)
          End If
        End If
      Next

      ' Distinct uses the row type's default equality, so a record listed under several results is
      ' counted once only where its rows compare equal.
      Dim licenceExpiredRecordList3 = licenceExpiredRecordList2.Distinct.ToList
      Dim unlicensedRecordList3 = unlicensedRecordList2.Distinct.ToList

      ' E.g. 2 expired plus 1 unlicensed gives 3; a count of zero skips everything below and
      ' leaves InvalidVideos as it was.
      Dim count = licenceExpiredRecordList3.Count + unlicensedRecordList3.Count


      If count > 0 Then
        Dim msg As String

        ' Only the server route asks about renewal; the manager route goes straight to rebuilding
        ' the invalid list.
        If MainForm.isLocalManager Then
          msg = ConstructErrorMessageInServer(licenceExpiredRecordList3, unlicensedRecordList3)

          If CvUiUtil.ShowMessage(MainForm.RootForm, msg, appName, MessageBoxButtons.YesNo, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
            ' The record count is passed to Subscriptions; a successful Renew clears the invalid
            ' list and exits, while a No answer or a failed renewal falls through to the rebuild
            ' below.
            Dim subscriptions As New Subscriptions(True, MainForm.LibraryDatabasePath, count)

            If subscriptions.Renew Then
              SyncLock MainForm.RootForm.InvalidVideos
                MainForm.RootForm.InvalidVideos.Clear()
              End SyncLock

              Exit Sub
            End If
          End If

        End If

        Dim invalidRecords As IEnumerable(Of ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow)

        ' getting invalid record list whose content licences have either expired or no longer exist.
        invalidRecords = From licensedRecord In licenceExpiredRecordList _
                 Group Join validRecord In validRecordList On licensedRecord.ID Equals validRecord.ID Into recordGroup = Group _
                 From emptyRecord In recordGroup.DefaultIfEmpty Where emptyRecord Is Nothing Select licensedRecord


        ' The rebuild takes all licensed records from the repository, not the expired and
        ' unlicensed lists above, and removes any with a valid licence; IDs go in ascending order.
        SyncLock MainForm.RootForm.InvalidVideos
          MainForm.RootForm.InvalidVideos.Clear()
          MainForm.RootForm.InvalidVideos.AddRange((From row In invalidRecords Select row.ID).OrderBy(Function(id) id))
        End SyncLock

      End If

    Catch ex As Exception
      ' Any failure is only logged, so InvalidVideos keeps whatever it held before.
      ElvaRiaPackageUtil.Log.LoggerManager(Of GeneralLogger).RecordMessage(ex, "Error occurred while filtering licensed record.", "{6045AD9B-0C7C-456A-885F-DF8ED93714CA}")
    End Try
  End Sub

  ' --------------------------------
  Private Shared Function GetValidRecordList(ByVal results As IEnumerable(Of ContentValidationResult)) As IEnumerable(Of ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow)
    Dim validRecords As New List(Of ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow)

    For Each result In results
      ' Results whose Records is Nothing are skipped.
      If (Not result.LicenceExpired) AndAlso result.Records IsNot Nothing Then
        validRecords.AddRange(result.Records)
      End If
    Next

    ' Distinct is deferred, so the returned sequence re-filters the list each time it is
    ' enumerated, as each join in the completed handler does.
    Return validRecords.Distinct
  End Function

  ' --------------------------------
  Private Shared Function ConstructErrorMessageInServer(ByVal recordsWithExpiredLicence As List(Of ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow), ByVal recordsWithoutLicence As List(Of ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow)) As String
    Dim msg As String = Nothing
    ' Never zero here because the caller checks count > 0, e.g. 2 expired and 1 unlicensed give a
    ' heading for 3 videos, a tabbed line for the 2 expired, a tabbed line for the 1 unlicensed,
    ' then the renewal question.
    Dim videoCount As Integer = recordsWithExpiredLicence.Count + recordsWithoutLicence.Count

    Dim listIndent As String = ControlChars.Tab

    If videoCount = 1 Then
      msg = String.Format("ElvaRia contains {0} video, which is not available to ElvaRia users:{1}{1}", videoCount, ControlChars.NewLine)
    Else
      msg = String.Format("ElvaRia contains {0} videos, which are not available to ElvaRia users:{1}{1}", videoCount, ControlChars.NewLine)
    End If

    ' A category with no records adds no line to the message.
    If recordsWithExpiredLicence.Count > 0 Then
      If recordsWithExpiredLicence.Count = 1 Then
        msg = String.Format("{0}{1}{2} video's content licence has expired.{3}", msg, listIndent, recordsWithExpiredLicence.Count, ControlChars.NewLine)
      Else
        msg = String.Format("{0}{1}{2} videos' content licences have expired.{3}", msg, listIndent, recordsWithExpiredLicence.Count, ControlChars.NewLine)
      End If
    End If

    If recordsWithoutLicence.Count > 0 Then
      If recordsWithoutLicence.Count = 1 Then
        msg = String.Format("{0}{1}{2} video does not have content licence.{3}", msg, listIndent, recordsWithoutLicence.Count, ControlChars.NewLine)
      Else
        msg = String.Format("{0}{1}{2} videos do not have content licences.{3}", msg, listIndent, recordsWithoutLicence.Count, ControlChars.NewLine)
      End If
    End If

    ' The closing question pairs with the Yes/No dialog shown in the completed handler.
    msg = String.Format("{0}{1}Would you like to attempt to renew these videos?{1}{1}NOTE: This process may take several minutes to complete", msg, ControlChars.NewLine)

    Return msg
  End Function

  ' --------------------------------
  Private Shared Sub ValidateExpiredLicensedRecordsInManager(ByVal datasource As ILibraryDataSource)


    Dim licenceInfo As New ElvaRia.License.CustomInfo With {.SchoolName = schoolName}
    Dim licenceRepository As New LocalLicenceRepository With {.Licensee = licenceInfo}
    ' Only the started and completed handlers are attached on this route, so an abort here does
    ' not reach Validator_ProcessAborted.
    Dim validator As New LocalContentValidator With {.Licensee = licenceInfo, .DataSource = datasource.RawData, .LicenceRepository = licenceRepository}

    AddHandler validator.ProcessStarted, AddressOf Validator_ProcessStarted
    AddHandler validator.ProcessCompleted, AddressOf Validator_ProcessCompleted

    validator.Run()

  End Sub

  ' --------------------------------
  Private Shared Function ConstructErrorMessageInManager(ByVal licenceExpiredRecordList As List(Of ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow)) As String
    Dim msg As String
    ' Counts only expired records; the heading and the expired line both use this one count, so
    ' e.g. 4 records give "4 videos" in each.
    Dim videoCount As Integer = licenceExpiredRecordList.Count

    ' removed unlicensed records.  No need to inform manager about the removal
    Dim count As Integer = videoCount
    If count = 1 Then
      msg = String.Format("ElvaRia contains {0} video, which is not available to ElvaRia users:{1}{1}", count, ControlChars.NewLine)
    Else
      msg = String.Format("ElvaRia contains {0} videos, which are not available to ElvaRia users:{1}{1}", count, ControlChars.NewLine)
    End If
    Dim listIndent As String = ControlChars.Tab
    If videoCount = 1 Then
      msg = String.Format("{0}{1}{2} video's content licence has expired.{3}", msg, listIndent, videoCount, ControlChars.NewLine)
    Else
      msg = String.Format("{0}{1}{2} videos' content licences have expired.{3}", msg, listIndent, videoCount, ControlChars.NewLine)
    End If

    ' Ends with advice instead of a question, as no renewal is offered from this message.
    msg = String.Format("{0}{1}You may need to contact your ElvaRia administrator to renew those videos.", msg, ControlChars.NewLine)

    Return msg
  End Function

End Class
