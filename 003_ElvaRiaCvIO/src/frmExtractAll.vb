' Shows the library's videos as a checkable tree and extracts the checked ones to a chosen folder,
' with the work done by a CvExtractor controller. On load the form registers a repeating
' thread-pool wait on the extractor's signal handle for progress updates, subscribes to its four
' finished/aborted events, disables its controls and starts the analysis. When analysis finishes,
' a separate thread rebuilds the tree from CvState's root category, refreshes the title and
' re-enables the controls. Checking nodes writes Selected flags into the categories and records,
' spreading down to children and up to parents, and each user check refreshes the title's count
' and size. Start, Stop and closing the form drive the extractor, and the extraction events
' restore the idle layout or open the destination folder.
Imports ElvaRia.CvControls
Imports System.IO
Imports ElvaRiaPackageUtil

Public Class frmExtractAll
    Inherits System.Windows.Forms.Form

#Region "Constants"

    ''' <summary>
    ''' 60 * 60 * 1000 ms = 3,600,000 ms, one hour; used as the wait timeout in RegisteControllers,
    ''' and because that wait repeats, a timeout only produces one skipped callback before waiting
    ''' resumes.
    ''' </summary>
    Private Const WAIT_TIMEOUT As Integer = 60 * 60 * 1000
    ''' <summary>
    ''' Appended after the Personal folder and a separator in InitializeControls; the trailing
    ''' backslash keeps the default in the same ends-with-separator form that the browse handler
    ''' produces.
    ''' </summary>
    Private Const DESTINATION_FOLDER_DEFAULT As String = "Extracted ElvaRia Videos\"

    ''' <summary>
    ''' Image list positions for the three node kinds: root (built in BuildTree), category and video
    ''' (built in AddChildNode); each node sets both ImageIndex and SelectedImageIndex so the icon
    ''' does not change on selection.
    ''' </summary>
    Private Const TREEVIEW_IMAGE_INDEX_ROOT As Integer = 2
    Private Const TREEVIEW_IMAGE_INDEX_CATEGORY As Integer = 1
    Private Const TREEVIEW_IMAGE_INDEX_VIDEO As Integer = 0
#End Region

#Region "Memember Variables"

    ' extractor controller
    Private cntCtrl As CvExtractor
    ' tree build thread
    Private thdProc As Threading.Thread
#End Region

#Region "Constructors"
    ''' <summary>
    ''' The extractor is only created here, not started; Load attaches the wait callback and the
    ''' four event handlers before it starts the analysis, so the finished and aborted events
    ''' already have listeners.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' setup label of controls on UI
        InitializeControls()

        ' create the extractor component
        Me.cntCtrl = New CvExtractor()

    End Sub

#End Region

#Region "Form Events"
    Private Sub frmExtractAll_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' hide option button
        Me.btnOptions.Visible = False

        ' registe events
        Me.RegisteControllers()

        ' disable controls
        Call Me.SetFormControlEnableStatus(False)
        ' This status text stays until UpdateTitle overwrites the title once the tree has been
        ' built.
        CvUiUtil.UpdateControlText(Me.lblTitle, "Analysing Library Videos...")

        ' start process
        Call Me.cntCtrl.StartAnalyseNonCvVideoDetailsProcess()

    End Sub

    ''' <summary>
    ''' ProcessState is tested as a ThreadState flag set: masking with Unstarted (8) | Stopped (16)
    ''' | Aborted (256) gives zero only while work is live, e.g. Running (0) prompts the user while
    ''' Stopped (16) lets the form close without asking. With no controller the close is never
    ''' blocked.
    ''' </summary>
    Private Sub frmExtractAll_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Dim sQuit As DialogResult = DialogResult.None

        'stop process
        If Me.cntCtrl Is Nothing Then : Exit Sub
        ElseIf (Me.cntCtrl.ProcessState And (Threading.ThreadState.Unstarted Or _
                                             Threading.ThreadState.Stopped Or _
                                             Threading.ThreadState.Aborted)) = 0 Then
            sQuit = MsgBox("ElvaRia Record Extraction Facility is still in progress. Do you want to quit?", _
                           MsgBoxStyle.Question Or MsgBoxStyle.YesNo, Me.Text)
            ' No cancels the close; any other answer calls StopProcess with no argument and lets
            ' the form close.
            If sQuit = DialogResult.No Then
                'cancel closing
                e.Cancel = True
            Else : Me.cntCtrl.StopProcess()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Programmatic changes to Checked raise AfterCheck with TreeViewAction.Unknown, so skipping
    ''' that action means only user clicks start propagation; the recursive Checked writes in
    ''' SetNodeCheckStatus and SetParentNodeCheckStatus therefore do not re-enter this handler.
    ''' Nodes without a Tag carry no model object and are ignored.
    ''' </summary>
    Private Sub tvVideoList_AfterCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles tvVideoList.AfterCheck
        'select or unselect videos
        If e Is Nothing Then : Exit Sub
        ElseIf (e.Node Is Nothing) Then : Exit Sub
        ElseIf (e.Action = TreeViewAction.Unknown) Then : Exit Sub
        ElseIf (e.Node.Tag Is Nothing) Then : Exit Sub
        End If
        ' The model and the child and parent check marks are updated first, so UpdateTitle counts
        ' the new selection.
        Call SetNodeCheckStatus(e.Node)
        Call UpdateTitle()
    End Sub

    ''' <summary>
    ''' The dialog opens at the current text; on OK any trailing separators are trimmed and exactly
    ''' one is added, so "C:\Out" and "C:\Out\" both become "C:\Out\". Cancel leaves the text
    ''' unchanged.
    ''' </summary>
    Private Sub btnBrowseDesPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowseDesPath.Click
        Dim sFolderName As DialogResult = DialogResult.None
        Dim sPath As String = String.Empty

        fbdDesPath.SelectedPath = Me.txtDesPath.Text
        sFolderName = fbdDesPath.ShowDialog()
        If sFolderName = DialogResult.OK Then
            sPath = fbdDesPath.SelectedPath
            sPath = sPath.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar
            Me.txtDesPath.Text = sPath
        End If
    End Sub

    ''' <summary>
    ''' The button is hidden on load, although both enable-status helpers still toggle its Enabled
    ''' flag.
    ''' </summary>
    Private Sub btnOptions_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnOptions.Click
        Using fOption As frmOption = New frmOption()
            fOption.ShowDialog(Me)
        End Using
        Return
    End Sub

    ''' <summary>
    ''' The running layout is applied before the extractor is asked to start, so the user cannot
    ''' start twice; if StartExtractVideoProcess throws, the idle layout is restored and the
    ''' exception is dropped without a message. The destination is passed exactly as typed in the
    ''' text box.
    ''' </summary>
    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click
        Try
            'start extract
            Call Me.SetControlEnableStatusWhenProcStarts(True)
            Call Me.cntCtrl.StartExtractVideoProcess(Me.txtDesPath.Text)
        Catch ex1 As Threading.ThreadAbortException
            Call Me.SetControlEnableStatusWhenProcStarts(False)
        Catch ex As Exception
            Call Me.SetControlEnableStatusWhenProcStarts(False)
        End Try
        Return
    End Sub

    ''' <summary>
    ''' Without a controller only the two buttons are reset; otherwise Stop is disabled and
    ''' StopProcess(False) is called, and the remaining controls stay in the running layout until an
    ''' extraction finished or aborted handler switches them back.
    ''' </summary>
    Private Sub btnStop_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnStop.Click
        If Me.cntCtrl Is Nothing Then
            CvUiUtil.UpdateControlEnableStatus(Me.btnStart, True)
            CvUiUtil.UpdateControlEnableStatus(Me.btnStop, False)
            Return
        End If

        'stop process
        CvUiUtil.UpdateControlEnableStatus(Me.btnStop, False)
        Call Me.cntCtrl.StopProcess(False)

    End Sub

    ''' <summary>
    ''' Close raises the Closing handler, so a live process still triggers the quit prompt.
    ''' </summary>
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
#End Region

#Region "CvExtractor Events"

    ' timeout / callback managerment
    Private Sub WaitForCvExtractorCallbackOrTimeout(ByVal lpState As Object, ByVal blIsTimeout As Boolean)
        Dim intProgress As Integer = 0
        Dim cpProgress As CvProgress = Nothing

        ' Runs on a thread-pool thread each time the extractor's signal handle is set. lpState is
        ' the Progress object captured once at registration, so every callback receives that same
        ' object and reads its current fields.
        Try
            '' handle time-out 
            If blIsTimeout Then
                ' A one-hour timeout with no signal updates nothing; the registration was made
                ' with executeOnlyOnce False, so the wait continues.
                Exit Sub
            End If

            If (lpState Is Nothing) Then Exit Sub
            ' Any other state type is ignored rather than cast, so a wrong object never reaches
            ' the UI helpers.
            If Not (TypeOf (lpState) Is CvProgress) Then Exit Sub

            cpProgress = lpState

            ' update progress bar
            Try
                ' Progress is read as a fraction and scaled up, rounding up: 0.423 becomes 42.3
                ' and then 43, so any non-zero progress shows at least 1. A failure here is
                ' swallowed so the message below is still updated.
                intProgress = Math.Ceiling(cpProgress.Progress * 100)
                CvUiUtil.UpdateProgressBarValue(Me.pgbProcess, intProgress)
            Catch ex1 As System.Threading.ThreadAbortException
                'don't care
            Catch ex As Exception
                'don't care
            End Try

            ' update message
            CvUiUtil.UpdateControlText(Me.lblMessage, cpProgress.Message)
        Catch ex1 As System.Threading.ThreadAbortException
            'don't care
        Catch ex As Exception
            'don't care
        End Try
        Return
    End Sub

    ''' <summary>
    ''' e is converted to CvEventArgs by an implicit cast; if that cast fails or Exception is
    ''' Nothing, the resulting error is caught below and logged, not shown. A ThreadAbortException
    ''' inside the event args means a deliberate stop, so no popup is built for it.
    ''' </summary>
    Private Sub OnAnalyseAborted(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sMessage As String = Nothing
        Dim cvArg As CvEventArgs = Nothing

        Try
            ' convert event args to get more information
            cvArg = e

            ' error code
            If (TypeOf cvArg.Exception Is System.Threading.ThreadAbortException) Then
                'don't care
            ElseIf Not String.IsNullOrEmpty(cvArg.Message) Then
                ' When the event carries its own message, it goes before the exception text;
                ' otherwise only the exception's ToString is included.
                sMessage = "ElvaRia Record Extraction Facility encountered a problem " & _
                         "in record analyse process." & vbCrLf & "Please re-start the program and try again." & _
                         vbCrLf & vbCrLf & "For further assistant, please contact ElvaRia staff." & vbCrLf & vbCrLf & "Problem details: " & _
                         vbCrLf + cvArg.Message + vbCrLf + cvArg.Exception.ToString
            Else
                sMessage = "ElvaRia Record Extraction Facility encountered a problem " & _
                         "in record analyse process." & vbCrLf & "Please re-start the program and try again." & _
                         vbCrLf & vbCrLf & "For further assistant, please contact ElvaRia staff." & vbCrLf & vbCrLf & "Problem details: " & _
                         vbCrLf + cvArg.Exception.ToString
            End If

            'show error message
            If Not String.IsNullOrEmpty(sMessage) Then Call CvUiUtil.ShowPopupMessage(Me, sMessage)

        Catch ex1 As System.Threading.ThreadAbortException
            ' Rethrown so that an abort of the raising thread keeps unwinding instead of being
            ' absorbed here.
            Throw ex1
        Catch ex As Exception
            ' Any other failure while reporting is logged under a fixed identifier string, and the
            ' user sees nothing.
            ElvaRiaPackageUtil.Log.LoggerManager(Of CvLogger).RecordMessage(ex, Nothing, "{2EE33912-3915-4BD5-9055-64ADB0F9085B}")
        End Try
        Return
    End Sub

    ''' <summary>
    ''' The tree is cleared and rebuilt on its own thread, so the idle layout and "Ready" are
    ''' applied here while the build may still be running; BuildTree later re-enables everything
    ''' again and turns Stop off.
    ''' </summary>
    Private Sub OnAnalyseFinished(ByVal sender As Object, ByVal e As System.EventArgs)
        Try

            ' build tree
            Call Me.StartBuildTreeProcess()

            ' update controls enbale status
            Call Me.SetControlEnableStatusWhenProcStarts(False)

            ' reset progress bar value
            CvUiUtil.UpdateProgressBarValue(Me.pgbProcess, 0)
            CvUiUtil.UpdateControlText(Me.lblMessage, "Ready")

        Catch ex1 As System.Threading.ThreadAbortException
            Throw ex1
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of CvLogger).RecordMessage(ex, Nothing, "{E5654DDF-AC8C-43EB-9E6D-F94ABF649552}")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the same kind of popup as OnAnalyseAborted and also restores the idle layout, so the
    ''' user can pick videos and start again. The cast and null rules are the same as in that
    ''' handler.
    ''' </summary>
    Private Sub OnExtractionAborted(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sMessage As String = String.Empty
        Dim cvArg As CvEventArgs = Nothing

        Try
            ' convert event args to get more information
            cvArg = e

            ' error code
            If (TypeOf cvArg.Exception Is System.Threading.ThreadAbortException) Then
                'don't care
            ElseIf Not String.IsNullOrEmpty(cvArg.Message) Then
                sMessage = "ElvaRia Record Extraction Facility encountered a problem " & _
                         "in record extracting process." & vbCrLf & "Please re-start the program and try again." & _
                         vbCrLf & vbCrLf & "For further assistant, please contact ElvaRia staff." & vbCrLf & vbCrLf & "Problem details: " & _
                         vbCrLf + cvArg.Message + vbCrLf + cvArg.Exception.ToString
            Else
                sMessage = "ElvaRia Record Extraction Facility encountered a problem " & _
                         "in record extracting process." & vbCrLf & "Please re-start the program and try again." & _
                         vbCrLf & vbCrLf & "For further assistant, please contact ElvaRia staff." & vbCrLf & vbCrLf & "Problem details: " & _
                         vbCrLf + cvArg.Exception.ToString
            End If

            ' show error msg
            If Not String.IsNullOrEmpty(sMessage) Then Call CvUiUtil.ShowPopupMessage(Me, sMessage)

            ' enable control
            Call Me.SetControlEnableStatusWhenProcStarts(False)

        Catch ex1 As System.Threading.ThreadAbortException
            ' Rethrow keeps an abort of the raising thread unwinding.
            Throw ex1
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of CvLogger).RecordMessage(ex, Nothing, "{31612ACA-81CB-4F78-9E57-E5406A489B9C}")
        End Try
    End Sub

    ''' <summary>
    ''' Restores the idle layout first, then tries to open the destination folder; the success text
    ''' is built but never displayed.
    ''' </summary>
    Private Sub OnExtractionFinished(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim sMessage As String = String.Empty

        Try
            sMessage = "Videos extracted successfully."

            ' enable control
            Call Me.SetControlEnableStatusWhenProcStarts(False)

            'open explorer
            Try
                ' Process.Start with a folder path opens it in the shell; if it fails, for example
                ' because the folder does not exist, the error is only logged and the layout is
                ' already restored.
                System.Diagnostics.Process.Start(Me.txtDesPath.Text)
            Catch ex1 As System.Threading.ThreadAbortException
                Throw ex1
            Catch ex As Exception
                ElvaRiaPackageUtil.Log.LoggerManager(Of CvLogger).RecordMessage(ex, Nothing, "{92A9366D-D939-480D-8506-9F4FE6B19ED0}")
            End Try

        Catch ex1 As System.Threading.ThreadAbortException
            Throw ex1
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of CvLogger).RecordMessage(ex, Nothing, "{EBB9A5EA-9C12-4E8E-9C00-FE4503D378A2}")
        End Try
    End Sub

#End Region

#Region "Form Initialize"

    ' setup callback handler
    Private Function RegisteControllers() As Boolean

        ' install call back handler
        Me.cntCtrl.RegisteredWaitHandle = _
            Threading.ThreadPool.RegisterWaitForSingleObject(Me.cntCtrl.SignalHandle, _
            AddressOf Me.WaitForCvExtractorCallbackOrTimeout, Me.cntCtrl.Progress, WAIT_TIMEOUT, False)

        ' track exit event
        AddHandler Me.cntCtrl.AnalyseAborted, AddressOf OnAnalyseAborted
        ' Each AddHandler here has a matching RemoveHandler in UnregisterControllers; both use the
        ' same AddressOf targets, so removal detaches exactly these delegates.
        AddHandler Me.cntCtrl.AnalyseFinished, AddressOf OnAnalyseFinished
        AddHandler Me.cntCtrl.ExtractionAborted, AddressOf OnExtractionAborted
        AddHandler Me.cntCtrl.ExtractionFinished, AddressOf OnExtractionFinished

    End Function

    ''' <summary>
    ''' Releases the repeating wait first, passing Nothing so no handle is signalled when it ends,
    ''' and then detaches the four event handlers. When there is no controller, nothing is removed,
    ''' and the wait is skipped if RegisteredWaitHandle was never set.
    ''' </summary>
    Private Function UnregisterControllers() As Boolean
        If Not Me.cntCtrl Is Nothing AndAlso Not Me.cntCtrl.RegisteredWaitHandle Is Nothing Then
            Call Me.cntCtrl.RegisteredWaitHandle.Unregister(Nothing)
        End If

        If Me.cntCtrl Is Nothing Then : Exit Function
        End If
        RemoveHandler Me.cntCtrl.AnalyseAborted, AddressOf OnAnalyseAborted
        RemoveHandler Me.cntCtrl.AnalyseFinished, AddressOf OnAnalyseFinished
        RemoveHandler Me.cntCtrl.ExtractionAborted, AddressOf OnExtractionAborted
        RemoveHandler Me.cntCtrl.ExtractionFinished, AddressOf OnExtractionFinished
    End Function

    ''' <summary>
    ''' The default destination is the Personal folder plus DESTINATION_FOLDER_DEFAULT, for example
    ''' "&lt;Personal&gt;\Extracted ElvaRia Videos\".
    ''' </summary>
    Private Sub InitializeControls()
        Me.lblDescriptin.Text = "Please select the videos which you wish to extract from ElvaRia."
        Me.lblTitle.Font = New Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        ' Personal folder + separator + "Extracted ElvaRia Videos\" gives a path that already ends
        ' in a separator.
        Me.txtDesPath.Text = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal) _
                            + Path.DirectorySeparatorChar _
                            + DESTINATION_FOLDER_DEFAULT
        ' Keeps the browse dialog's starting folder in step with the default shown in the text
        ' box.
        Me.fbdDesPath.SelectedPath = Me.txtDesPath.Text
    End Sub
#End Region

#Region "Manage Ui Controls"

    ''' <summary>
    ''' Applies one flag to every input control, Stop included. Load uses False for the analysis
    ''' phase; BuildTree uses True and then turns Stop off separately. Returns False on any
    ''' exception, and none of the callers check the result.
    ''' </summary>
    Private Function SetFormControlEnableStatus(ByVal blEnabled As Boolean) As Boolean
        Try

            CvUiUtil.UpdateControlEnableStatus(Me.tvVideoList, blEnabled)
            CvUiUtil.UpdateControlEnableStatus(Me.txtDesPath, blEnabled)
            CvUiUtil.UpdateControlEnableStatus(Me.btnBrowseDesPath, blEnabled)
            CvUiUtil.UpdateControlEnableStatus(Me.txtDesPath, blEnabled)

            CvUiUtil.UpdateControlEnableStatus(Me.btnOptions, blEnabled)
            CvUiUtil.UpdateControlEnableStatus(Me.btnStart, blEnabled)
            CvUiUtil.UpdateControlEnableStatus(Me.btnStop, blEnabled)

            Return True
        Catch ex1 As Threading.ThreadAbortException
            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' True gives the running layout, with everything off except Stop; False gives the idle layout,
    ''' with everything on except Stop. The tree view is included so checks cannot change while
    ''' extraction is running.
    ''' </summary>
    Private Function SetControlEnableStatusWhenProcStarts(ByVal blProcStarts As Boolean) As Boolean
        Try
            If blProcStarts Then
                CvUiUtil.UpdateControlEnableStatus(Me.tvVideoList, False)
                CvUiUtil.UpdateControlEnableStatus(Me.txtDesPath, False)
                CvUiUtil.UpdateControlEnableStatus(Me.btnBrowseDesPath, False)

                CvUiUtil.UpdateControlEnableStatus(Me.btnOptions, False)
                CvUiUtil.UpdateControlEnableStatus(Me.btnStart, False)
                CvUiUtil.UpdateControlEnableStatus(Me.btnStop, True)
            Else
                CvUiUtil.UpdateControlEnableStatus(Me.tvVideoList, True)
                CvUiUtil.UpdateControlEnableStatus(Me.txtDesPath, True)
                CvUiUtil.UpdateControlEnableStatus(Me.btnBrowseDesPath, True)

                CvUiUtil.UpdateControlEnableStatus(Me.btnOptions, True)
                CvUiUtil.UpdateControlEnableStatus(Me.btnStart, True)
                CvUiUtil.UpdateControlEnableStatus(Me.btnStop, False)
            End If
            Return True
        Catch ex1 As Threading.ThreadAbortException
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region "Manage Tree Update Thread"

    Private Function StartBuildTreeProcess() As Boolean
        Try
            ' Any earlier build thread is aborted and joined before the nodes are cleared, so an
            ' old thread cannot add its root after the clear; thdProc then refers only to the
            ' newest thread.
            Me.StopThreadProcess()

            ' The clear goes through UiEventArgs naming the Nodes collection and its Clear
            ' operation, not a direct call on the tree view.
            CvUiUtil.UpdateControlContent(Me.tvVideoList, New UiEventArgs("Nodes", "Clear", Nothing))

            ' start new thread
            Me.thdProc = New Threading.Thread(New Threading.ThreadStart(AddressOf Me.BuildTree))
            Me.thdProc.Start()

            Return True
        Catch ex1 As Threading.ThreadAbortException
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same flag test as the Closing handler: a thread is aborted only when none of
    ''' Unstarted, Stopped or Aborted is set. Join then blocks until the aborted thread has finished
    ''' unwinding. Every exception, including ThreadStateException from a thread that ended between
    ''' the test and Abort, is ignored.
    ''' </summary>
    Private Sub StopThreadProcess()
        Try
            If Me.thdProc Is Nothing Then : Exit Sub
            Else
                Try
                    If (thdProc.ThreadState And (Threading.ThreadState.Unstarted Or _
                                               Threading.ThreadState.Stopped Or _
                                               Threading.ThreadState.Aborted)) = 0 Then

                        Me.thdProc.Abort()
                        Me.thdProc.Join()

                    End If
                Catch ex1 As Threading.ThreadAbortException
                    'don't care
                Catch ex2 As Threading.ThreadStateException
                    'don't care
                Catch ex3 As Exception
                    'don't care
                End Try
            End If
        Catch ex1 As Threading.ThreadAbortException
            'don't care
        Catch ex As Exception
            'don't care
        End Try
    End Sub

#Region "Process - Tree Update Thread"
    ''' <summary>
    ''' Runs on thdProc. The whole subtree is built on the detached root node first and attached in
    ''' one CvUiUtil call, then the title and controls are refreshed. An abort or error ends the
    ''' build silently, with no root added if it happens before the attach.
    ''' </summary>
    Private Sub BuildTree()
        Dim stVideoState As CvState = Nothing
        Dim clsLicense As CvLicense = Nothing
        Dim trNode As TreeNode = Nothing

        Try
            ' create state object to update or remove library item state
            stVideoState = CvState.GetCurrentState()

            ' get library information
            clsLicense = New CvLicense()

            ' create root node
            trNode = New TreeNode()
            trNode.Text = clsLicense.Name
            ' The root's Tag is the state's root category, which AddChildNode reads as its
            ' starting LibraryCategory and which the check handlers treat as a category node.
            trNode.Tag = stVideoState.RootCategory
            ' set the image key
            trNode.ImageIndex = TREEVIEW_IMAGE_INDEX_ROOT
            trNode.SelectedImageIndex = TREEVIEW_IMAGE_INDEX_ROOT

            ' add all children to root node
            Call Me.AddChildNode(trNode)

            ' expand root node (before it joins the tree view, which this thread does not own)
            trNode.Expand()

            ' add root node to tree view
            CvUiUtil.AddChildNode(Me.tvVideoList, trNode)

            ' update title to show how many videos
            Call Me.UpdateTitle()

            ' enable control
            Me.SetFormControlEnableStatus(True)
            ' SetFormControlEnableStatus(True) also enabled Stop, so it is turned off here because
            ' nothing is running after the tree is built.
            CvUiUtil.UpdateControlEnableStatus(Me.btnStop, False)

        Catch ex1 As Threading.ThreadAbortException
            ' no error reporting
        Catch ex As Exception
            ' no error reporting
        End Try
    End Sub

    ''' <summary>
    ''' Called from the tree thread after building and from the UI thread after each user check; the
    ''' counts and byte size are all read from the current CvState root category, and the label is
    ''' set through CvUiUtil.
    ''' </summary>
    Private Sub UpdateTitle()

        Dim intVideoCount As Integer = 0
        Dim intSelectedVideoCount As Integer = 0
        Dim lngSelectedVideoSize As Long = 0
        Dim intSelectVideoSize As Integer = 0
        Dim sTitle As String = String.Empty
        Dim stVideoState As CvState = Nothing
        Dim thrException As Threading.ThreadAbortException = Nothing
        Dim excInternal As Exception = Nothing

        Try
            ' get library information
            stVideoState = CvState.GetCurrentState()

            ' get all video count
            intVideoCount = stVideoState.RootCategory.GetNumberOfVideos()

            ' get how many videos are selected
            intSelectedVideoCount = stVideoState.RootCategory.GetNumberOfSelectedVideos

            ' get selected size
            lngSelectedVideoSize = stVideoState.RootCategory.GetSelectedRecordSize()
            ' byte -> kb -> mb
            intSelectVideoSize = lngSelectedVideoSize \ 1024 \ 1024
            ' The division by 1024 twice is integer division, so any selection under 1 MB,
            ' including 500,000 bytes (which gives 0), is shown as 1 MB.
            If intSelectVideoSize = 0 Then
                intSelectVideoSize = 1
            End If

            ' set title
            If intSelectedVideoCount > 0 Then
                ' At 1024 MB or more the size is shown in GB with up to three decimals: 1536 MB
                ' gives 1.5 GB and 3072 MB gives 3 GB; the MB value has already been floored, so
                ' the GB figure is based on whole megabytes.
                If intSelectVideoSize >= 1024 Then
                    sTitle = "Number of Videos Available: " + CStr(intVideoCount) + " (" + _
                        CStr(intSelectedVideoCount) + " selected, Total Size: " + _
                        CStr(Math.Round(intSelectVideoSize / 1024, 3)) + " GB)"
                Else
                    sTitle = "Number of Videos Available: " + CStr(intVideoCount) + " (" + _
                        CStr(intSelectedVideoCount) + " selected, Total Size: " + _
                        CStr(intSelectVideoSize) + " MB)"
                End If
            Else
                ' With nothing selected, only the total count is shown and the size is left out.
                sTitle = "Number of Videos Available: " + CStr(intVideoCount)
            End If

            'set text
            CvUiUtil.UpdateControlText(Me.lblTitle, sTitle)

        Catch ex1 As Threading.ThreadAbortException
            ' Caught exceptions are only kept in locals; the title is left unchanged.
            thrException = ex1
            ' no error reporting
        Catch ex As Exception
            excInternal = ex
            ' no error reporting
        End Try

    End Sub

    ''' <summary>
    ''' Fills lpNodeParent recursively from its LibraryCategory Tag, adding child categories first
    ''' and then the category's own videos. A parent without a category Tag gets no children.
    ''' </summary>
    Private Sub AddChildNode(ByRef lpNodeParent As TreeNode)
        Dim lbParent As LibraryCategory = Nothing
        Dim lbChild As LibraryCategory = Nothing
        Dim trNodeChildVid As TreeNode = Nothing
        Dim trNode As TreeNode = Nothing
        Dim vidChild As CvRecord = Nothing
        Dim thrException As Threading.ThreadAbortException = Nothing
        Dim excInternal As Exception = Nothing

        Try
            If lpNodeParent Is Nothing Then : Exit Sub
            ElseIf (lpNodeParent.Tag Is Nothing) Then : Exit Sub
            ElseIf Not (TypeOf lpNodeParent.Tag Is LibraryCategory) Then : Exit Sub
            End If

            ' forward state root category -> video collection
            lbParent = lpNodeParent.Tag

            For Each lbChild In lbParent.Children
                trNode = Nothing

                ' add the category
                Try
                    ' Only categories reporting more than zero videos get a node, so empty
                    ' branches never appear in the tree.
                    If lbChild.GetNumberOfVideos > 0 Then
                        trNode = New TreeNode
                        trNode.Text = lbChild.Title
                        trNode.Tag = lbChild

                        ' set the image key
                        trNode.ImageIndex = TREEVIEW_IMAGE_INDEX_CATEGORY
                        trNode.SelectedImageIndex = TREEVIEW_IMAGE_INDEX_CATEGORY

                        ' build children
                        Call Me.AddChildNode(trNode)

                        ' The child is attached only after its own subtree is complete; each child
                        ' has its own Try, so a failing child is skipped and its siblings are
                        ' still added.
                        lpNodeParent.Nodes.Add(trNode)
                    End If
                Catch ex1 As Threading.ThreadAbortException
                    thrException = ex1
                    ' don't care
                Catch ex As Exception
                    excInternal = ex
                    ' don't care
                End Try
            Next

            ' Videos are added after all subcategories, so under each category the subcategory
            ' nodes appear first and the record nodes follow.
            For Each vidChild In lbParent.Videos
                trNodeChildVid = Nothing

                ' add child
                Try
                    trNodeChildVid = New TreeNode
                    trNodeChildVid.Text = vidChild.Title
                    trNodeChildVid.Tag = vidChild

                    ' set the image key
                    trNodeChildVid.ImageIndex = TREEVIEW_IMAGE_INDEX_VIDEO
                    trNodeChildVid.SelectedImageIndex = TREEVIEW_IMAGE_INDEX_VIDEO

                    lpNodeParent.Nodes.Add(trNodeChildVid)
                Catch ex1 As Threading.ThreadAbortException
                    thrException = ex1
                    'don't care
                Catch ex As Exception
                    excInternal = ex
                    'don't care
                End Try
            Next

        Catch ex1 As Threading.ThreadAbortException
            thrException = ex1
            'don't care
        Catch ex As Exception
            excInternal = ex
            'don't care
        End Try

    End Sub

    ''' <summary>
    ''' Walks upward from lpNode. A checked node checks its parent and marks the parent category
    ''' Selected, then continues from the parent. An unchecked node unchecks the parent only when
    ''' the category reports zero selected videos, e.g. unchecking one of two checked videos leaves
    ''' the parent checked and stops. Unchecking the last one clears the parent and continues
    ''' upward.
    ''' </summary>
    Private Sub SetParentNodeCheckStatus(ByRef lpNode As TreeNode)
        Dim lbCategory As LibraryCategory = Nothing
        Dim trNodeParent As TreeNode = Nothing
        Dim vidParent As CvRecord = Nothing

        Try
            If lpNode Is Nothing Then : Exit Sub
            End If

            ' forword to parent node
            trNodeParent = lpNode.Parent
            If trNodeParent Is Nothing Then : Exit Sub
            ElseIf trNodeParent.Tag Is Nothing Then : Exit Sub
            End If

            ' Parents whose Tag is not a LibraryCategory stop the walk without changing anything.
            If TypeOf trNodeParent.Tag Is LibraryCategory Then
                lbCategory = trNodeParent.Tag

                ' setup node check status
                If lpNode.Checked Then
                    ' if this node is selected
                    ' set parent node and category to selected status
                    trNodeParent.Checked = True
                    lbCategory.Selected = True

                    ' update parent node status recursely
                    Call Me.SetParentNodeCheckStatus(trNodeParent)
                    Exit Sub
                ElseIf lbCategory.GetNumberOfSelectedVideos = 0 Then
                    ' if no child category is selected 
                    ' set parent node and category to unselected status
                    trNodeParent.Checked = False
                    lbCategory.Selected = False

                    ' update parent node status recursely
                    Call Me.SetParentNodeCheckStatus(trNodeParent)
                    Exit Sub
                End If
            Else
                vidParent = TryCast(lpNode.Parent.Tag, CvRecord)
            End If

        Catch ex1 As Threading.ThreadAbortException
            'don't care
        Catch ex As Exception
            'don't care
        End Try
    End Sub

    ''' <summary>
    ''' Copies a node's check state into the model. A record updates its own Selected flag and then
    ''' walks up. A category updates itself, pushes the state to every child (recursing into
    ''' subcategories), and then walks up from itself.
    ''' </summary>
    Private Sub SetNodeCheckStatus(ByRef lpNode As TreeNode)
        Dim lbCategory As LibraryCategory = Nothing
        Dim vidChild As CvRecord = Nothing
        Dim trNodeChild As TreeNode = Nothing
        Dim trException As Threading.ThreadAbortException = Nothing
        Dim excInternal As Exception = Nothing

        Try

            If lpNode Is Nothing Then : Exit Sub
            ElseIf (lpNode.Tag Is Nothing) Then : Exit Sub
            End If

            If TypeOf lpNode.Tag Is CvRecord Then
                vidChild = lpNode.Tag
                vidChild.Selected = lpNode.Checked

                ' since, a record is selected, 
                ' we also needs to continue up searching to its parent
                ' and, checking is all children of this parent are selected
                Call Me.SetParentNodeCheckStatus(lpNode)
                Exit Sub

            ElseIf TypeOf (lpNode.Tag) Is LibraryCategory Then

                ' convert node to category
                lbCategory = lpNode.Tag
                lbCategory.Selected = lpNode.Checked

                ' check or uncheck every child node
                For Each trNodeChild In lpNode.Nodes
                    Try
                        ' Setting Checked here raises AfterCheck with an Unknown action, which the
                        ' handler ignores, so the model is updated explicitly in the branches
                        ' below.
                        trNodeChild.Checked = lpNode.Checked
                        ' A child without a Tag still receives the check mark but has no model
                        ' object to update.
                        If trNodeChild.Tag Is Nothing Then
                            Continue For

                        ElseIf TypeOf (trNodeChild.Tag) Is LibraryCategory Then

                            ' for category, checking all children's children
                            Call Me.SetNodeCheckStatus(trNodeChild)
                            Continue For

                        ElseIf TypeOf (trNodeChild.Tag) Is CvRecord Then
                            vidChild = trNodeChild.Tag
                            ' Records directly under the category take the category's state; the
                            ' walk up from lpNode after the loop covers them all at once.
                            vidChild.Selected = lpNode.Checked
                        End If
                    Catch ex1 As Threading.ThreadAbortException
                        trException = ex1
                        ' don't care
                    Catch ex As Exception
                        excInternal = ex
                        ' don't care
                    End Try
                Next

                ' since, a record is selected, 
                ' we also needs to continue up searching to its parent
                ' and, checking is all children of this parent are selected
                Call Me.SetParentNodeCheckStatus(lpNode)
            End If

        Catch ex1 As Threading.ThreadAbortException
            trException = ex1
            ' don't care
        Catch ex As Exception
            excInternal = ex
            ' don't care
        End Try
    End Sub

#End Region

#End Region


End Class
