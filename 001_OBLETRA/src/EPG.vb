' Plain data types that carry programme, channel and comparison data between recording, queueing
' and a remote lookup service. EPGWrapper pairs a channel with its EPG entries, and
' EPGReportChannel decides whether two channels match. EPGExpected is sent as the JSON body of the
' missing-programme query, and EPGMissing receives the reply. Both are built and read in
' EPGEndPointClient.
Imports ElvaRia.Cloud247.QueueClient
Imports ElvaRia.Cloud247.QueueClient.DataModels
Imports CaptureAndConvert.Graphs

Public Class ProgrammeViewModel
    Public Property Id As Integer
    Public Property ProgramId As String
    Public Property ChannelName As String
    Public Property Title As String
    Public Property StartTime As DateTime
    Public Property StopTime As DateTime
    Public Property FullPathToWTVFile As String
End Class

''' <summary>
''' Equality depends only on Channel, so two wrappers with different EPGList contents are equal when
''' their channels match.
''' </summary>
Public Class EPGWrapper
    Implements IEquatable(Of EPGWrapper)

    Public Property Channel As EPGReportChannel
    Public Property EPGList As List(Of EPG)

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing Then
            Return False
        End If

        Dim other As EPGWrapper = TryCast(obj, EPGWrapper)
        If other Is Nothing Then
            Return False
        Else
            ' other is typed EPGWrapper here, so this call goes to the typed overload below rather
            ' than recursing into this method.
            Return Equals(other)
        End If
    End Function

    Public Overloads Function Equals(ByVal other As EPGWrapper) As Boolean Implements IEquatable(Of EPGWrapper).Equals
        If other Is Nothing Then
            Return False
        End If
        ' Delegates to EPGReportChannel.Equals, so wrapper equality is exactly channel equality.
        Return Me.Channel.Equals(other.Channel)
    End Function
End Class

Public Class EPGReportChannel
    Implements IEquatable(Of EPGReportChannel)

    ''' <summary>
    ''' The strings compared in Equals start empty rather than Nothing, so Equals can call their
    ''' Equals method without a null check as long as nobody later assigns Nothing.
    ''' </summary>
    Public Sub New()
        TunerFriendlyID = 0
        ChannelName = String.Empty
        FullUNCPathToCapturedFile = String.Empty
        FullLocalPathToCapturedFile = String.Empty
        FullLocalPathToXMLFile = String.Empty
        TranscodingProfile = ConversionProfile.MP4
        DVBProgramType = ProgrammeType.Free
        DVBSubtitlePageID = 0
    End Sub

    Public Property TunerFriendlyID As Integer
    Public Property ChannelName As String

    Public Property RecordingStartTime As DateTime
    Public Property RecordingStopTime As DateTime
    Public Property RecordingDuration As Long

    Public Property FullUNCPathToCapturedFile As String
    Public Property FullLocalPathToCapturedFile As String
    Public Property FullLocalPathToXMLFile As String

    Public Property TranscodingProfile As ConversionProfile
    Public Property DVBProgramType As ProgrammeType
    Public Property DVBSubtitlePageID As Integer

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing Then
            Return False
        End If

        Dim other As EPGReportChannel = TryCast(obj, EPGReportChannel)
        If other Is Nothing Then
            Return False
        Else
            Return Equals(other)
        End If
    End Function

    Public Overloads Function Equals(ByVal other As EPGReportChannel) As Boolean Implements IEquatable(Of EPGReportChannel).Equals
        If other Is Nothing Then
            Return False
        End If
        ' Only seven fields take part: RecordingStopTime, RecordingDuration,
        ' FullLocalPathToXMLFile and DVBSubtitlePageID are ignored. For example, two channels that
        ' differ only in subtitle page 0 versus 5 are equal. String.Equals compares ordinally and
        ' case-sensitively, so "BBC" and "bbc" differ.
        Return (Me.TunerFriendlyID = other.TunerFriendlyID AndAlso Me.ChannelName.Equals(other.ChannelName) AndAlso Me.RecordingStartTime = other.RecordingStartTime _
                AndAlso Me.FullLocalPathToCapturedFile.Equals(other.FullLocalPathToCapturedFile) AndAlso Me.FullUNCPathToCapturedFile.Equals(other.FullUNCPathToCapturedFile) _
                AndAlso Me.DVBProgramType = other.DVBProgramType AndAlso Me.TranscodingProfile = other.TranscodingProfile)
    End Function

End Class

Public Class EPGExpected

    Public Sub New()
        ' RegionId starts at -1 until a region code is assigned; GetLocalEPGMissingList_Internal
        ' sets it in its initializer.
        RegionId = -1
        ChannelName = String.Empty
        FileName = String.Empty

    End Sub

    Public Property RegionId As Integer
    Public Property ChannelName As String
    Public Property FileName As String
    ''' <summary>
    ''' ProgramIds has no default and stays Nothing unless the caller sets it.
    ''' </summary>
    Public Property ProgramIds As String()

End Class

''' <summary>
''' Filled by JSON deserialization of the service reply, so ProgramIds may be Nothing and callers
''' check it before reading Length.
''' </summary>
Public Class EPGMissing

    Public Sub New()
        FileName = String.Empty

    End Sub

    Public Property FileName As String
    Public Property ProgramIds As String()

End Class
