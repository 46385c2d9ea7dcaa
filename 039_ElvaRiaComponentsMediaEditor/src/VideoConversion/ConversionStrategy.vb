Namespace VideoConversion

    ''' <summary>
    ''' Target of a conversion. The builders test the container bits (Avi to SafeMode) as flags;
    ''' every named purpose above them carries the container bit it converts to, so
    ''' <see cref="VideoConverterFactory"/> finds a builder for it. The numbers travel on 068's
    ''' command line ("-conversionstrategy"), so members keep their values.
    ''' </summary>
    <Flags()> _
    Public Enum ConversionStrategy
        Undefined = 0
        Avi = &H1
        Wmv = &H2
        Mp4 = &H4
        MP3 = &H8
        M4A = &H10
        SRT = &H20
        [SUB] = &H40
        ''' <summary>
        ''' With Avi: dvr-ms goes through mpeg first.
        ''' </summary>
        SafeMode = &H80

        ''' <summary>
        ''' A recording's video (055 DVRUtility.GetConversionStrategy): MP4.
        ''' </summary>
        [Default] = &H100 Or Mp4
        ''' <summary>
        ''' A chapter re-encoded for merging (037): MP4.
        ''' </summary>
        Transcoding = &H200 Or Mp4
        ''' <summary>
        ''' An audio-only recording: M4A.
        ''' </summary>
        Audio = &H400 Or M4A
        ''' <summary>
        ''' A live (m2ts) recording: MP4.
        ''' </summary>
        VideoLiveConversion = &H800 Or Mp4
        ''' <summary>
        ''' The enabled chapters of a recording, optimised for the library (055): MP4.
        ''' </summary>
        CompressChapters = &H1000 Or Mp4
        ''' <summary>
        ''' The upload converter's defaults (068): WMV.
        ''' </summary>
        SpeedUp = &H2000 Or Wmv
        LowestEncodingTime = &H4000 Or Wmv
    End Enum

End Namespace
