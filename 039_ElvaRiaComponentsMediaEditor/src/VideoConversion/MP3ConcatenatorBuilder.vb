' Converts a WTV recording to MP3 files and joins pieces that share a virtual chapter. The builder
' returns an MP3Concatenator only when the MP3 strategy bit is set and the first source file ends
' in .wtv. The converter first runs one graph that writes an MP3 per enabled segment, named from
' the segment captions. Segments sharing a non-empty virtual chapter name are then joined, one
' concatenation graph per name, into a file named after that chapter, and the joined pieces are
' deleted. Pieces used in no join are kept; when the graph reports single-chapter splicing, its
' first output is the only result.
#Region "Imports"

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel.Design
Imports System.IO

Imports ElvaRia.Options
Imports ElvaRia.Components.Configuration

Imports CaptureAndConvert
Imports CaptureAndConvert.Graphs

#End Region

Namespace VideoConversion

    ''' <summary>
    ''' used to create IVideoConventer to handle the convertion of wtv to mp3
    ''' </summary>
    Public Class MP3ConcatenatorBuilder
        Implements IVideoConverterBuilder

        ''' <summary>
        ''' Only the MP3 bit is tested, so other strategy bits may also be set; the extension test
        ''' is case-insensitive.
        ''' </summary>
        Public Function CreateConverter(ByVal context As ConversionContext) As IVideoConverter Implements IVideoConverterBuilder.CreateConverter
            If (context.Strategy And ConversionStrategy.MP3) = ConversionStrategy.MP3 AndAlso Path.GetExtension(context.GetFirstSourceFile()).ToLower() = ".wtv" Then
                Return New MP3Concatenator(context)
            End If
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Convert wtv to mp3
    ''' </summary>
    <CLSCompliant(False)> Public Class MP3Concatenator
        Implements IVideoConverter

        ''' <summary>
        ''' Set only when Run catches an exception, and read through HasError.
        ''' </summary>
        Private IsError As Boolean = False
        Private _context As ConversionContext

#Region "Construction / Destruction"

        Public Sub New(ByVal context As ConversionContext)
            MyBase.New()
            _context = context
        End Sub

#End Region

#Region "Member Variables"

        ''' <summary>
        ''' wtvtomp3Graph writes one MP3 per enabled segment; mp3concatenator holds the current join
        ''' graph and is replaced for each virtual chapter.
        ''' </summary>
        Private wtvtomp3Graph As ConvertGraph
        Private mp3concatenator As ConvertGraph
        ''' <summary>
        ''' Set by Stop and not cleared by Run, which checks it before each join.
        ''' </summary>
        Private stopRequested As Boolean = False

#End Region

#Region "Events"

        Public Event Completed(ByVal sender As Object, ByVal args As EventArgs) Implements IVideoConverter.Completed
        Public Event FatalError(ByVal sender As Object, ByVal args As EventArgs) Implements IVideoConverter.FatalError

#End Region

#Region "Properties"

        ''' <summary>
        ''' Returns a new array, so callers cannot change the internal list.
        ''' </summary>
        Public ReadOnly Property OutputFileNames() As String() Implements IVideoConverter.OutputFileNames
            Get
                Return _outputFileNames.ToArray()
            End Get
        End Property

        ''' <summary>
        ''' Filled by Run as results are kept, and replaced with a one-item list in the
        ''' single-chapter case.
        ''' </summary>
        Private _outputFileNames As New List(Of String)
        Public ReadOnly Property InputFile() As String Implements IVideoConverter.InputFile
            Get
                ' Reads the last concatenation graph created by Run, or the first source file when
                ' no concatenation graph exists.
                If mp3concatenator Is Nothing Then Return _context.GetFirstSourceFile()
                Return mp3concatenator.SourceFilename
            End Get
        End Property

        Public ReadOnly Property SubtitleEncoding() As CaptureAndConvert.SubtitleEncodingType Implements IVideoConverter.SubtitleEncoding
            Get
                Return SubtitleEncodingType.UTF8
            End Get
        End Property

        Public ReadOnly Property Aborted() As Boolean Implements IVideoConverter.Aborted
            Get
                ' True after a stop, which may leave virtual chapters unjoined, or when the last
                ' graph run did not reach a progress of 1.
                If stopRequested Then Return True
                ' Until a join graph exists, the conversion graph's progress decides.
                If mp3concatenator Is Nothing Then Return wtvtomp3Graph.Progress < 1
                Return mp3concatenator.Progress < 1
            End Get
        End Property

        Public ReadOnly Property HasError() As Boolean Implements IVideoConverter.HasError
            Get
                Return IsError
            End Get
        End Property

#End Region


#Region "Functions"

        Public Sub [Stop]() Implements IVideoConverter.Stop
            ' Stops the WTV-to-MP3 graph and any concatenation in progress.
            stopRequested = True
            GraphExecutor.StopGraph(wtvtomp3Graph)
            If Not mp3concatenator Is Nothing Then GraphExecutor.StopGraph(mp3concatenator)
        End Sub

        ''' <summary>
        ''' Runs every graph on the calling thread, each blocking in GraphExecutor.RunGraph until it
        ''' ends.
        ''' </summary>
        Public Sub Run(ByVal services As System.IServiceProvider) Implements IVideoConverter.Run

            RaiseEvent Start(Me, EventArgs.Empty)
            ' A failure sets HasError, raises FatalError and is rethrown; Completed is not raised.
            Try

                Dim statusBar As IStatusBarService = CType(services.GetService(GetType(IStatusBarService)), IStatusBarService)
                Dim monitor As IProgressMonitor = CType(services.GetService(GetType(IProgressMonitor)), IProgressMonitor)

                Dim tok As MultiTasksProgressMonitor = Nothing

                ' One graph converts the whole source, taking the context's split points and
                ' enabled flags as they are.
                wtvtomp3Graph = GraphCreator.CreateConvertGraph(_context.ApplicationSource, VideoContainerType.MP3, _context.SplitPoints, _context.UseFrame, _context.EnabledSegments, _context.GetFirstSourceFile(), _context.TargetDirectory)

                Dim fullPathOutputFileList As New List(Of String)

                ' One target path per enabled segment, in segment order; e.g. Captions {A,B,C}
                ' with EnabledSegments {True,False,True} gives A and C in TargetDirectory with the
                ' MP3 extension. EnabledSegments must be at least as long as Captions.
                For i As Integer = 0 To _context.Captions.Length - 1 Step 1
                    If _context.EnabledSegments(i) Then
                        fullPathOutputFileList.Add(Path.Combine(_context.TargetDirectory, _context.Captions(i) + CaptureAndConvert.Constants.FILE_EXTENSION_MP3))
                    End If
                Next


                wtvtomp3Graph.FullPathToOutputFiles = fullPathOutputFileList

                ' Weights give 97 percent to conversion and 3 percent to joining; without this
                ' split the child container passes the caller's own monitor through from services.
                If Not monitor Is Nothing AndAlso Not wtvtomp3Graph.IsOneChapterSplicing Then
                    tok = New MultiTasksProgressMonitor(monitor, New Double() {0.97, 0.03})
                End If

                Dim svrContainer As New ServiceContainer(services)

                If Not tok Is Nothing Then svrContainer.AddService(GetType(IProgressMonitor), tok(0))

                If Not statusBar Is Nothing Then statusBar.SetStatus("Transcoding WTV to MP3.")
                GraphExecutor.RunGraph(wtvtomp3Graph, svrContainer)

                ' Removing the slot lets the second one be added later, since AddService throws
                ' for a type already registered.
                svrContainer.RemoveService(GetType(IProgressMonitor), False)

                If Not wtvtomp3Graph.IsOneChapterSplicing Then
                    'need to handle the case when virtual chapters are not contiguous          

                    Dim mp3FilesToConcatenate As Hashtable = GetMP3FilesToConcatenate()
                    ' Collects every piece used in a join, so those pieces are deleted afterwards
                    ' instead of kept.
                    Dim allFilesToConcatenate As New List(Of String)
                    If Not tok Is Nothing Then svrContainer.AddService(GetType(IProgressMonitor), tok(1))
                    ' Hashtable order is unspecified, so chapters are joined and listed in no
                    ' fixed order. A stop ends this loop, but the kept files below are still moved
                    ' and the pieces deleted.
                    For Each de As DictionaryEntry In mp3FilesToConcatenate
                        If stopRequested Then Exit For

                        'get all files to concaternate
                        Dim outputFiles As New List(Of String)
                        ' The indices are positions in the conversion graph's OutputFiles, counted
                        ' over enabled segments only.
                        For Each index As Integer In CType(de.Value, IList(Of Integer))
                            outputFiles.Add(wtvtomp3Graph.OutputFiles(index))
                        Next
                        allFilesToConcatenate.AddRange(outputFiles)

                        ' The joined file is named after the virtual chapter, e.g. Intro gives
                        ' Intro plus the MP3 extension in TargetDirectory.
                        Dim outputFilename As String = Path.Combine(_context.TargetDirectory, de.Key & CaptureAndConvert.Constants.FILE_EXTENSION_MP3)

                        ' Disposing the previous join graph first leaves only the last one for
                        ' InputFile, Aborted and Dispose.
                        If Not mp3concatenator Is Nothing Then mp3concatenator.Dispose()
                        ' The join graph gets the pieces as its sources, with no split points and
                        ' one enabled segment.
                        mp3concatenator = GraphCreator.CreateConcatenateGraph(_context.ApplicationSource, VideoContainerType.MP3, New Long() {}, False, New Boolean() {True}, outputFiles.ToArray(), _context.TargetDirectory)
                        mp3concatenator.FullPathToOutputFile = outputFilename

                        If Not statusBar Is Nothing Then statusBar.SetStatus(String.Format("Concatenate {0}.", de.Key))
                        GraphExecutor.RunGraph(mp3concatenator, svrContainer)

                        'add those output file names into the list 
                        For Each Str As String In CType(mp3concatenator.OutputFiles.Clone(), IEnumerable)
                            Dim newPath As String = Path.Combine(Path.GetDirectoryName(Str), Path.GetFileNameWithoutExtension(Str) + Path.GetExtension(Str))
                            File.Move(Str, newPath)
                            _outputFileNames.Add(newPath)
                        Next

                        ' Advances progress by an equal share of what remains per chapter, rounded
                        ' down; e.g. from 0 with 4 chapters the steps are 25, 18, 14 and 10,
                        ' ending at 67.
                        If Not tok Is Nothing Then tok.Value += Math.Floor((100 - tok.Value) / CDbl(mp3FilesToConcatenate.Keys.Count))

                    Next


                    'add those output files whose chapters are contiguous.

                    For Each str As String In wtvtomp3Graph.OutputFiles
                        ' Pieces used in no join are kept, which covers segments without a virtual
                        ' chapter name.
                        If Not allFilesToConcatenate.Contains(str) Then
                            Dim newPath As String = Path.Combine(Path.GetDirectoryName(str), Path.GetFileNameWithoutExtension(str) + Path.GetExtension(str))
                            File.Move(str, newPath)
                            _outputFileNames.Add(newPath)
                        End If
                    Next

                    'delete those output files whose chapters are not contiguous .
                    For Each str As String In allFilesToConcatenate
                        ' A failed delete is ignored so it does not fail an otherwise finished
                        ' run.
                        Try
                            File.Delete(str)
                        Catch ex As Exception
                        End Try
                    Next
                Else
                    'add one mp3 file in only. 
                    _outputFileNames = New List(Of String)(New String() {wtvtomp3Graph.OutputFiles(0)})
                End If
            Catch ex As Exception
                IsError = True
                RaiseEvent FatalError(Me, New EventArgWrapper(ex))
                Throw
            End Try
            ' Completed is raised even when Stop cut the joins short; Aborted then reads true.
            RaiseEvent Completed(Me, EventArgs.Empty)
        End Sub

#End Region


#Region "Events"
        ''' <summary>
        ''' Raised at the top of Run, before any graph exists.
        ''' </summary>
        Public Event Start As EventHandler Implements IVideoConverter.Start
#End Region

#Region "Implements IDisposable"

        Dim disposedValue As Boolean = False        ' To detect redundant calls

        ''' <summary>
        ''' Disposes the conversion graph and the last join graph, and later calls do nothing.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If Not wtvtomp3Graph Is Nothing Then
                    wtvtomp3Graph.Dispose()
                    wtvtomp3Graph = Nothing
                End If

                If Not mp3concatenator Is Nothing Then
                    mp3concatenator.Dispose()
                    mp3concatenator = Nothing
                End If
            End If
            Me.disposedValue = True
        End Sub

        ''' <summary>
        ''' return a <see cref="HashTable"/> contains mp3 output files to concatenate. 
        '''  the key will be the virtual chapter name, the value will be list of indices of output files to concatenate 
        ''' </summary>
        Protected Function GetMP3FilesToConcatenate() As Hashtable
            Dim ht As New Hashtable
            ' currentFileIndex counts enabled segments only, as disabled ones produce no output;
            ' e.g. VirtualChapters {X, empty, X} all enabled gives X the list {0,2}, but
            ' EnabledSegments {True,False,True} gives X the list {0,1}.
            Dim currentFileIndex As Integer = 0
            For i As Integer = 0 To _context.VirtualChapters.Length - 1
                If _context.EnabledSegments(i) Then
                    ' Unnamed segments still advance the index but join nothing, so their outputs
                    ' are kept as they are.
                    If Not String.IsNullOrEmpty(_context.VirtualChapters(i)) Then
                        ' A name met only once still gets a join graph with a single source.
                        If Not ht.ContainsKey(_context.VirtualChapters(i)) Then
                            Dim AryList As New List(Of Integer)
                            AryList.Add(currentFileIndex)
                            ht.Add(_context.VirtualChapters(i), AryList)
                        Else
                            Dim IdxList As List(Of Integer) = CType(ht(_context.VirtualChapters(i)), List(Of Integer))
                            IdxList.Add(currentFileIndex)
                            ht(_context.VirtualChapters(i)) = IdxList
                        End If
                    End If
                    currentFileIndex += 1
                End If
            Next
            Return ht
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class

End Namespace
