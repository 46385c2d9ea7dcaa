' Converts a DVR-MS recording to AVI in two graph runs: DVR-MS to an intermediate MPEG file, then
' that MPEG file to AVI, deleting the MPEG file once both runs succeed. EvalChapters divides the
' context's split points and enabled segments so the first run only trims disabled segments at the
' two ends and the second run applies the inner split points, shifted onto the trimmed timeline.
' Run passes one child service container to both runs and swaps its progress monitor slot, so each
' run reports into its half of a MultiTasksProgressMonitor. Stop sets a flag that Run checks
' between the runs; InputFile and Aborted read the AVI graph once it exists.
#Region "Imports"

Imports System.IO
Imports System
Imports System.Threading
Imports System.ComponentModel.Design
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Imports ElvaRia.Options
Imports CaptureAndConvert
Imports CaptureAndConvert.Graphs
Imports CaptureAndConvert.Constants
Imports ElvaRia.Components.Configuration

#End Region

Namespace VideoConversion

    ''' <summary>
    ''' Used to handle dvr-ms to Avi. Steps are: dvr-ms->mpeg->avi.
    ''' </summary>
    Public Class Dvrms2AviSafeModeConverter
        Implements IVideoConverter

#Region "Construction / Destruction"

        ''' <summary>
        ''' Supplies the source file, target directory, split points, enabled segments and graph
        ''' settings for both runs.
        ''' </summary>
        Private _context As ConversionContext

        Public Sub New(ByVal context As ConversionContext)
            MyBase.New()
            _context = context
        End Sub

#End Region

#Region "Member Variables"

        ''' <summary>
        ''' _dvrmsGraph runs step 1; _aviGraph runs step 2 and stays Nothing until step 1 has
        ''' returned without error.
        ''' </summary>
        Dim _dvrmsGraph As DVRMS2AVIConvertGraph
        Dim _aviGraph As ConvertGraph
        ''' <summary>
        ''' Set only when Run catches an exception, and read through HasError.
        ''' </summary>
        Dim IsError As Boolean = False
        ''' <summary>
        ''' Set by Stop and cleared near the start of Run; Run reads it once, between the two steps.
        ''' </summary>
        Dim _stopRequested As Boolean = False

#End Region

#Region "Events"

        Public Event Completed(ByVal sender As Object, ByVal args As EventArgs) Implements IVideoConverter.Completed
#End Region

#Region "Properties"

        ''' <summary>
        ''' Nothing until step 2 finishes, then a copy of the AVI graph's output list.
        ''' </summary>
        Public ReadOnly Property OutputFileNames() As String() Implements IVideoConverter.OutputFileNames
            Get
                Return _outputFileNames
            End Get
        End Property
        Private _outputFileNames As String()

        Public ReadOnly Property InputFile() As String Implements IVideoConverter.InputFile
            Get
                ' _aviGraph is created in step 2; until then the source file is the input.
                If _aviGraph Is Nothing Then Return _context.GetFirstSourceFile()
                Return _aviGraph.SourceFilename
            End Get
        End Property

        Public ReadOnly Property Aborted() As Boolean Implements IVideoConverter.Aborted
            Get
                'If the graph is not finished, return true.
                If _aviGraph Is Nothing Then Return True
                ' Progress is a fraction, so only an AVI run that reached 1 counts as not aborted.
                Return _aviGraph.Progress < 1
            End Get
        End Property

        Public ReadOnly Property HasError() As Boolean Implements IVideoConverter.HasError
            Get
                Return IsError
            End Get
        End Property

        Public ReadOnly Property SubtitleEncoding() As CaptureAndConvert.SubtitleEncodingType Implements IVideoConverter.SubtitleEncoding
            Get
                Throw New NotImplementedException
            End Get
        End Property

#End Region

#Region "Functions"

        ''' <summary>
        ''' Eval chapters and subtitle chapters in of both step 1 and step 2. 
        ''' Note! subtile chapters, sublang chapters and captions chapters share the same Eval range. 
        ''' Each virtual chapter should have a corresponding subtitle file.
        ''' Note! If the two steps will be done by just 1-round conversion, the function will return two null array boths. 
        ''' </summary>
        ''' <param name="step1Pts">The split points needed to format between dvr-ms and mpeg2</param>
        ''' <param name="step1Enabled">The chapters that should be kept in Eval range when dvr-ms transoding to mpeg2</param>
        ''' <param name="step2Pts">The split points needed to format between mpeg2 and avi </param>
        ''' <param name="step2Enabled">The chapters that should be kept in Eval range when mpeg2 transoding to avi</param>
        ''' <remarks>Note! The return array length should be x and x+1. ( x =< 2) </remarks>
        Private Sub EvalChapters(ByRef step1Pts As Long(), ByRef step1Enabled As Boolean(), _
                                      ByRef step2Pts As Long(), ByRef step2Enabled As Boolean())

            ' With no split points the source is one segment, so neither step splits and both keep
            ' the context's enabled flags unchanged.
            If _context.SplitPoints.Length = 0 Then

                step1Pts = New Long() {}
                step1Enabled = _context.EnabledSegments
                step2Pts = New Long() {}
                step2Enabled = _context.EnabledSegments
                Return
            End If

            ' segStart is where the kept span begins: 0 when segment 0 is enabled, else the first
            ' split point; segStartIdx is the first segment passed to step 2. Only segment 0 is
            ' tested, so at most one opening segment is dropped.
            Dim segStart As Long
            Dim segStartIdx As Integer
            If _context.EnabledSegments(0) Then
                segStart = 0
                segStartIdx = 0
            Else
                segStart = _context.SplitPoints(0)
                segStartIdx = 1
            End If

            ' The same at the end: Long.MaxValue stands for the end of the file when the last
            ' segment is enabled, otherwise the span ends at the last split point and segEndIdx
            ' skips the final segment.
            Dim segEnd As Long
            Dim segEndIdx As Integer
            If _context.EnabledSegments.Last() Then
                segEnd = Long.MaxValue
                segEndIdx = _context.EnabledSegments.Length - 1
            Else
                segEnd = _context.SplitPoints.Last()
                segEndIdx = _context.EnabledSegments.Length() - 2
            End If

            ' Step 1 keeps exactly one span; e.g. SplitPoints {100,200,300} and EnabledSegments
            ' {False,True,True,False} give step1Pts {100,300} and step1Enabled {False,True,False}.
            If segStart = 0 AndAlso segEnd = Long.MaxValue Then
                step1Pts = New Long() {}
                step1Enabled = New Boolean() {True}
            ElseIf segStart > 0 AndAlso segEnd = Long.MaxValue Then
                step1Pts = New Long() {segStart}
                step1Enabled = New Boolean() {False, True}
            ElseIf segStart = 0 AndAlso segEnd < Long.MaxValue Then
                step1Pts = New Long() {segEnd}
                step1Enabled = New Boolean() {True, False}
            Else
                step1Pts = New Long() {segStart, segEnd}
                step1Enabled = New Boolean() {False, True, False}
            End If

            ' Step 2 gets the split points inside the span, rebased to the trimmed file; in the
            ' example segStartIdx 1 and segEndIdx 2 copy one point, 200, which becomes 100.
            step2Pts = CType(Array.CreateInstance(GetType(Long), segEndIdx - segStartIdx), Long())
            Array.Copy(_context.SplitPoints, segStartIdx, step2Pts, 0, step2Pts.Length)
            For i As Integer = 0 To step2Pts.Length - 1
                step2Pts(i) = step2Pts(i) - segStart
            Next

            ' There is always one more flag than points; in the example EnabledSegments(1) and (2)
            ' give {True,True}.
            step2Enabled = CType(Array.CreateInstance(GetType(Boolean), segEndIdx - segStartIdx + 1), Boolean())
            Array.Copy(_context.EnabledSegments, segStartIdx, step2Enabled, 0, step2Enabled.Length)
        End Sub

        Public Sub [Stop]() Implements IVideoConverter.Stop
            ' Both graphs are targeted; the flag keeps Run from starting the avi step.
            _stopRequested = True
            GraphExecutor.StopGraph(_dvrmsGraph)
            ' The AVI graph exists only after step 1 has returned.
            If Not _aviGraph Is Nothing Then GraphExecutor.StopGraph(_aviGraph)
        End Sub

        ''' <summary>
        ''' Runs both steps on the calling thread, each blocking in GraphExecutor.RunGraph until its
        ''' graph ends.
        ''' </summary>
        Public Sub Run(ByVal services As IServiceProvider) Implements IVideoConverter.Run
            RaiseEvent Start(Me, EventArgs.Empty)
            _stopRequested = False
            Try

                Dim step1Pts As Long()
                Dim step2Pts As Long()
                Dim step1Enabled As Boolean()
                Dim step2Enabled As Boolean()
                EvalChapters(step1Pts, step1Enabled, step2Pts, step2Enabled)

                Dim statusBar As IStatusBarService = CType(services.GetService(GetType(IStatusBarService)), IStatusBarService)
                Dim monitor As IProgressMonitor = CType(services.GetService(GetType(IProgressMonitor)), IProgressMonitor)

                Dim tok As MultiTasksProgressMonitor = Nothing
                ' The first graph writes MPEG and only trims the ends; the cast requires
                ' GraphCreator to return a DVRMS2AVIConvertGraph, otherwise the
                ' InvalidCastException reaches the Catch below.
                _dvrmsGraph = CType(GraphCreator.CreateConvertGraph(_context.ApplicationSource, VideoContainerType.MPEG, step1Pts, _context.UseFrame, step1Enabled, _context.GetFirstSourceFile(), _context.TargetDirectory), DVRMS2AVIConvertGraph)

                ' Weights 0.5 and 0.5 give each step half of the overall progress.
                If Not monitor Is Nothing Then
                    tok = New MultiTasksProgressMonitor(monitor, New Double() {0.5, 0.5})
                End If

                ' The child container answers anything not added to it from services, such as the
                ' message and status bar services GraphExecutor reads.
                Dim svrContainer = New ServiceContainer(services)

                If Not tok Is Nothing Then svrContainer.AddService(GetType(IProgressMonitor), tok(0))

                If Not statusBar Is Nothing Then statusBar.SetStatus("Transcoding dvr-ms to mpeg.")

                ' A failure of step 1 is thrown here and ends Run before step 2 is built.
                GraphExecutor.RunGraph(_dvrmsGraph, svrContainer)

                ' Step 1 keeps a single span, so its first output is the file step 2 reads.
                Dim mpegFilePath As String = _dvrmsGraph.OutputFiles(0)

                ' Remove progress monitor
                svrContainer.RemoveService(GetType(IProgressMonitor), False)
                ' The old slot had to be removed first because AddService throws when the type is
                ' already registered.
                If Not tok Is Nothing Then svrContainer.AddService(GetType(IProgressMonitor), tok(1))

                _aviGraph = GraphCreator.CreateConvertGraph(_context.ApplicationSource, VideoContainerType.AVI, step2Pts, _context.UseFrame, step2Enabled, mpegFilePath, _context.TargetDirectory)
                ' A stop during step 1 returns here, so Completed is not raised and
                ' OutputFileNames stays Nothing.
                If _stopRequested Then Return

                If Not statusBar Is Nothing Then statusBar.SetStatus("Transcoding mpeg to avi.")
                GraphExecutor.RunGraph(_aviGraph, svrContainer)

                _outputFileNames = CType(_aviGraph.OutputFiles.Clone(), String())

                ' remove intermedia file.
                File.Delete(mpegFilePath)
            Catch ex As Exception
                ' Throw without an argument keeps the original stack trace; Completed below is
                ' skipped on failure.
                IsError = True
                RaiseEvent FatalError(Me, New EventArgWrapper(ex))
                Throw
            End Try

            RaiseEvent Completed(Me, EventArgs.Empty)
        End Sub

#End Region

#Region "Events"
        Public Event Start As EventHandler Implements IVideoConverter.Start
        ''' <summary>
        ''' Raised with the caught exception wrapped in EventArgWrapper, just before it is rethrown.
        ''' </summary>
        Public Event FatalError As EventHandler Implements IVideoConverter.FatalError
#End Region

#Region "Implements IDisposable"

        Dim disposedValue As Boolean = False        ' To detect redundant calls

        ''' <summary>
        ''' Disposes whichever graphs were created and drops the references; the disposing flag is
        ''' not consulted and later calls do nothing.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If Not _dvrmsGraph Is Nothing Then
                    _dvrmsGraph.Dispose()
                    _dvrmsGraph = Nothing
                End If

                If Not _aviGraph Is Nothing Then
                    _aviGraph.Dispose()
                    _aviGraph = Nothing
                End If
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class

End Namespace
