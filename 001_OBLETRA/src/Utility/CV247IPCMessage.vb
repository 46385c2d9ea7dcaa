Namespace Utility
''' <summary>
''' This class holds only string constants. Each value's prefix ("OBLETRA::", "CV::", "CVDVR::") is
''' part of the value itself, so constants in one region can differ in prefix. The reception request
''' and response both use "CV::".
''' </summary>
Public Class CV247IPCMessage

#Region "OBLETRA Messages From Transcoding Service to Console App"
    'This is a message that console triggered in Service, it will disconnect all CaptureGraphs. 
    Public Const OBLETRA_C2S_RESTART_STREAMING_REQUEST As String = "OBLETRA::C2S::RestartStreamingRequest"
    'This is a message that console triggered in Service, it will send the Receptionpacket
    Public Const OBLETRA_GET_RECEPTION_REQUEST As String = "CV::C2S::GetReceptionRequest"

#End Region

#Region "OBLETRA Messages From Console App To Transcoding Service"

    'This is a response to OBLETRA_C2S_RESTART_STREAMING_REQUEST (the service has already disposed all CaptureGraph and but Service did not do iis reset().
    Public Const OBLETRA_S2C_RESTART_STREAMING_RESPONSE As String = "OBLETRA::S2C::RestartStreamingResponse"
    'This is actually a Response To CVDVR_T2S_START_CAPTURE_MANUAL_DONE, but we moved it here because DVR need a DB Insert, but the DVR Service is not allowed to access internet
    Public Const OBLETRA_S2C_TUNER_RECORDING_STARTED As String = "OBLETRA::S2C::TunerRecordingStarted"

    'This is a response to OBLETRA_GET_RECEPTION_REQUEST (Return of IPCMessage to Console App).
    Public Const OBLETRA_GET_RECEPTION_RESPONSE As String = "CV::S2C::GetReceptionResponse"
#End Region

#Region "OBLETRA Messages From Transcoding Service to Transcoding Service"

    'Stop and dispose capture graph
    Public Const OBLETRA_S2T_STOP_AND_DISPOSE_CAPTURE_GRAPH As String = "OBLETRA::StopAndDisposeCaptureGraph"
    'Set frequency and start DTTv streaming.
    Public Const OBLETRA_S2T_GET_DTT_TV_RECTPTION As String = "OBLETRA::GetDTTTvReception"
    'Restart "iisstart.htm" after 30 seconds
    Public Const OBLETRA_S2T_RESTART_IIS_STREAMING_PROC As String = "OBLETRA::S2T::RestartSmoothStreaming"

#End Region

#Region "OBLETRA Messages From Console App To Transcoding Service"

    'message to tell HeartbeatCheck to resume monitoring after IPC pooling creates,
    Public Const OBLETRA_T2S_IPC_CREATED As String = "OBLETRA::IPCCreated"
    'This is a response to OBLETRA_T2S_SET_TUNER_RECEPTION_AND_START_CAPTURE. (Return of IPCMessage to Console App).
    Public Const OBLETRA_T2S_START_CAPTURE_SUCCEEDED As String = "OBLETRA::StartCaptureSucceeded"
    'This is a response to OBLETRA_T2S_SET_TUNER_RECEPTION_AND_START_CAPTURE. (Return of IPCMessage to Console App).
    Public Const OBLETRA_T2S_START_CAPTURE_FAILED As String = "OBLETRA::StartCaptureFailed"
    'This is a response to OBLETRA_T2S_STOP_CAPTURE. The Transcoding service has completed stopping and disposing the capture graph
    Public Const OBLETRA_T2S_CAPTURE_GRAPH_DISPOSED As String = "OBLETRA::CaptureGraphStoppedAndDisposed"

    'User ID and password is provided, ready for commencing capturing
    Public Const OBLETRA_T2S_SET_TUNER_RECEPTION As String = "OBLETRA::SetTunerReception"
    'Receive EIT EPG failed 
    Public Const OBLETRA_T2S_EIT_EPG_FAILED As String = "OBLETRA::EITEPGFailed"
    'Send the message after previewGraph started to iisstart.htm
    Public Const OBLETRA_T2S_RESTART_IIS_STREAMING_PROC As String = "OBLETRA::T2S::RestartSmoothStreaming"

#End Region

#Region "Smooth Streaming Messages from IIS to SML and return"
    ''' <summary>
    ''' This is the request and reply pair for tearing down the smooth-streaming graph. The reply
    ''' differs from the request only in its last word.
    ''' </summary>
    Public Const OBLETRA_SML_S2T_STOP_AND_DISPOSE_GRAPH As String = "OBLETRA::SmoothStreaming_DisposeGraph"
    Public Const OBLETRA_SML_T2S_STREAMING_GRAPH_DISPOSED As String = "OBLETRA::SmoothStreaming_GraphDisposed"
    'return the status that SML have already started to IIS
    Public Const OBLETRA_SML_T2S_STREAMING_STARTED As String = "OBLETRA::SmoothStreaming_Started"
#End Region

#Region "CVDVR Messages From Console App To Transcoding Service"
    'Answer on "CVDVR_S2T_START_CAPTURE_SCHEDULE" or "CVDVR_S2T_START_CAPTURE_MANUAL"
    Public Const CVDVR_S2T_START_CAPTURE_MANUAL As String = "CVDVR::StartManualCapture"
    ''' <summary>
    ''' Scheduled and manual capture use separate request names, and each has its own completion
    ''' message below.
    ''' </summary>
    Public Const CVDVR_S2T_START_CAPTURE_SCHEDULE As String = "CVDVR::StartScheduleCapture"
    Public Const CVDVR_S2T_STOP_AND_DISPOSE_GRAPH As String = "CVDVR::StopAndDisposeGraph"
    Public Const CVDVR_S2T_STOP_CAPTURE As String = "CVDVR::StopCapture"
#End Region

#Region "CVDVR Messages From Transcoding Service to Console App"
    ''' <summary>
    ''' These are completion notices. CVDVR_T2S_FAILED names no operation, so on its own it does not
    ''' say which request failed.
    ''' </summary>
    Public Const CVDVR_T2S_START_SCAN_DVBT_DONE As String = "CVDVR::StartScanDVBTDone"
    Public Const CVDVR_T2S_START_PREVIEW_DONE As String = "CVDVR::StartPreviewDone"
    Public Const CVDVR_T2S_START_CAPTURE_MANUAL_DONE As String = "CVDVR::StartManualCaptureDone"
    ''' <summary>
    ''' A scheduled capture reports in two stages, first INITED and then DONE.
    ''' </summary>
    Public Const CVDVR_T2S_START_CAPTURE_SCHEDULE_INITED As String = "CVDVR::StartScheduleCaptureInited"
    Public Const CVDVR_T2S_START_CAPTURE_SCHEDULE_DONE As String = "CVDVR::StartScheduleCaptureDone"
    Public Const CVDVR_T2S_STOP_CAPTURE_DONE As String = "CVDVR::StopCaptureDone"
    Public Const CVDVR_T2S_FAILED As String = "CVDVR::Failed"
    Public Const CVDVR_T2S_GRAPH_DISPOSED As String = "CVDVR::GraphDisposed"
    'STOP the Recording which is occupying the HD and resume the recording which is being paused
    Public Const CVDVR_T2S_LOW_HD_SPACE As String = "CVDVR::LowHDSpace"
#End Region

#Region "Constants for CV247IPCResponse"
    ''' <summary>
    ''' The SmoothStreaming message values themselves contain "_", so splitting on this delimiter
    ''' also splits those names.
    ''' </summary>
    Public Const OBLETRA_IPC_Delimiter As String = "_"
    ''' <summary>
    ''' None of the message values contain "#".
    ''' </summary>
    Public Const OBLETRA_IPC_Delimiter_DVR As String = "#"

    ''' <summary>
    ''' These are fixed result tokens. Both processes must use the same spelling and case.
    ''' </summary>
    Public Const OBLETRA_IPC_RESPONSE_SUCCESS As String = "SUCCESS"
    Public Const OBLETRA_IPC_RESPONSE_FAILURE As String = "FAILURE"
#End Region

#Region "Public Consts for pipe names"
    ''' <summary>
    ''' There is one pipe per direction. A named pipe only connects when both processes use exactly
    ''' the same name.
    ''' </summary>
    Public Const PIPENAME_CONSOLE_TO_RECORDING_SERVICE As String = "CVPIPE_CONSOLE_TO_RECORDING"
    Public Const PIPENAME_RECORDING_SERVICE_TO_CONSOLE As String = "CVPIPE_RECORDING_TO_CONSOLE"
#End Region

End Class
End Namespace
