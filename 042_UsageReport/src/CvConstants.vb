' Gathers the fixed values the usage report shares: log settings, report file naming, GUID-format
' marker strings, numeric summary codes, request command codes, and the names of spreadsheet
' ranges and columns. Every member is a Const. The three enums at the end restate the request
' command codes as typed groups for binary transfers, detail lookups and searches. Each enum
' member equals the matching SVC_REQUEST constant, so a code changed in one place must be changed
' in the other as well.
Imports ElvaRia.CvControls

Friend Class CvConstants
    ''' <summary>
    ''' A plain Integer with no unit attached, so any new value must suit the call that receives it.
    ''' </summary>
    Public Const THREAD_WAIT_TIME_LONG As Integer = 2700000
    Public Const FILTER_ALL_USERS As String = "ALL USERS"
    Public Const FILTER_ALL_DOMAINS As String = "ALL DOMAINS"
    ''' <summary>
    ''' Typed by CvLog.MessageDetailLevel, so it must name one of that enum's members; ErrorTrace is
    ''' the largest of them, with value 8.
    ''' </summary>
    Public Const CV_USAGE_REPORT_LOG_DEFAULT_LEVEL As CvLog.MessageDetailLevel = CvLog.MessageDetailLevel.ErrorTrace
    Public Const CV_USAGE_REPORT_LOG_FILE As String = "ElvaRiaUsageReportLog.txt"
    ''' <summary>
    ''' 1048576 is 1024 × 1024; the L suffix makes the literal a Long to match the declared type.
    ''' </summary>
    Public Const CV_USAGE_REPORT_LOG_MAX_SIZE As Long = 1048576L
    Public Const CV_USAGE_REPORT_LOG_CATE_NAME As String = "ElvaRia Usage Report"
    Public Const CV_USAGE_REPORT_NAMESPACE As String = "UsageReport"
    ''' <summary>
    ''' Resource name of the template workbook; it uses the same .xls extension as
    ''' CV_USAGE_REPORT_EXTENSION.
    ''' </summary>
    Public Const CV_USAGE_REPORT_TEMPLET_RESOURCE_NAME As String = "ElvaRiaUsageReportTemplate.xls"
    ''' <summary>
    ''' Output names are built as prefix, then a variable part, then extension, e.g.
    ''' ElvaRiaUsageReport_ … .xls.
    ''' </summary>
    Public Const CV_USAGE_REPORT_PREFIX As String = "ElvaRiaUsageReport_"
    Public Const CV_USAGE_REPORT_EXTENSION As String = ".xls"
    ''' <summary>
    ''' This and the other brace-wrapped values in this class are fixed GUID-format strings, all
    ''' different from one another, so an exact string comparison tells any two of them apart.
    ''' </summary>
    Public Const CV_USAGE_REPORT_DEFAULT_BLANK_VALUE As String = "{3623A0F6-FA29-475e-A000-EEC06B1F1450}"
    Public Const CV_USAGE_REPORT_STATISTICS_INFO_TITLE_COLUMN_NUMBER As Integer = 1
    Public Const CV_USAGE_REPORT_SEARCH_CRITERIA_USER As String = "{2983EAAF-D367-4695-9D8E-0075244B2E5B}"
    Public Const CV_USAGE_REPORT_SEARCH_CRITERIA_DOMAIN As String = "{18F0965F-0EE1-481e-89E9-BCB02E978571}"
    Public Const CV_USAGE_REPORT_SEARCH_CRITERIA_DATE_FROM As String = "{BA837EE9-A6A7-485c-ACEE-9FE19F321406}"
    Public Const CV_USAGE_REPORT_SEARCH_CRITERIA_DATE_TO As String = "{AD43900A-EAE9-492b-8F47-1DE5332E273A}"
    ''' <summary>
    ''' The summary codes run from 98765000 to 98765140 in steps of 10, fifteen in all, with no
    ''' repeats; a new code should keep them distinct.
    ''' </summary>
    Public Const CV_USAGE_REPORT_STATISTICS_SUMMARY_VIDEO_ACCESSED As Integer = 98765000
    Public Const CV_USAGE_REPORT_STATISTICS_SUMMARY_VIDEO_CHAPTER_DOWNLOADED As Integer = 98765010
    Public Const CV_USAGE_REPORT_STATISTICS_SUMMARY_DISTINCT_VIDEO_CHAPTER_DOWNLOADED As Integer = 98765020
    Public Const CV_USAGE_REPORT_STATISTICS_SUMMARY_AUDIO_ACCESSED As Integer = 98765030
    Public Const CV_USAGE_REPORT_STATISTICS_SUMMARY_AUDIO_CHAPTER_DOWNLOADED As Integer = 98765040
    Public Const CV_USAGE_REPORT_STATISTICS_SUMMARY_DISTINCT_AUDIO_CHAPTER_DOWNLOADED As Integer = 98765050
    Public Const CV_USAGE_REPORT_STATISTICS_SUMMARY_IMAGE_COLLECTION_ACCESSED As Integer = 98765060
    Public Const CV_USAGE_REPORT_STATISTICS_SUMMARY_IMAGE_COLLECTION_ITEM_DOWNLOADED As Integer = 98765070
    Public Const CV_USAGE_REPORT_STATISTICS_SUMMARY_DISTINCT_IMAGE_COLLECTION_ITEM_DOWNLOADED As Integer = 98765080
    Public Const CV_USAGE_REPORT_STATISTICS_SUMMARY_LEARNING_OBJECT_ACCESSED As Integer = 98765090
    Public Const CV_USAGE_REPORT_STATISTICS_SUMMARY_LEARNING_OBJECT_ITEM_DOWNLOADED As Integer = 98765100
    Public Const CV_USAGE_REPORT_STATISTICS_SUMMARY_DISTINCT_LEARNING_OBJECT_ITEM_DOWNLOADED As Integer = 98765110
    Public Const CV_USAGE_REPORT_STATISTICS_SUMMARY_LESSON_ACCESSED As Integer = 98765120
    Public Const CV_USAGE_REPORT_STATISTICS_SUMMARY_RESOURCE_DOWNLOADED As Integer = 98765130
    Public Const CV_USAGE_REPORT_STATISTICS_SUMMARY_LIBRARY_SEARCH As Integer = 98765140
    ''' <summary>
    ''' These last-access markers are Strings, unlike the Integer summary codes above, so the two
    ''' sets cannot be mixed in one typed variable.
    ''' </summary>
    Public Const CV_USAGE_REPORT_STATISTICS_LAST_ACCESS_DATE As String = "{B6577B59-99F8-493b-A4AB-772A7C03F07F}"
    Public Const CV_USAGE_REPORT_STATISTICS_LAST_ACCESS_TIME As String = "{07346DA4-0ADD-40fe-81C2-B987A91EBA5F}"
    Public Const CV_USAGE_REPORT_STATISTICS_LAST_ACCESS_CONTENT As String = "{7FDECB1D-FF3A-4b86-9E83-41876B2A6B9B}"

    ' REQUEST STREAM COMMAND CODES FROM CLIENT TO SERVER
    Public Const SVC_REQUEST_VIDEO_DETAILS_CMD As Integer = 2
    ''' <summary>
    ''' The codes are neither in numeric order nor contiguous: 1, 2, 3, 6, 11, 16 and 22 to 27. Each
    ''' of the twelve is used once, and each reappears as a member value in exactly one of the enums
    ''' at the end of this file.
    ''' </summary>
    Public Const SVC_REQUEST_VIDEO_CHAPTER_BINARY_CMD As Integer = 1
    Public Const SVC_REQUEST_AUDIO_DETAILS_CMD As Integer = 22
    Public Const SVC_REQUEST_AUDIO_CHAPTER_BINARY_CMD As Integer = 25
    Public Const SVC_REQUEST_IMAGE_COLLECTION_CMD As Integer = 23
    Public Const SVC_REQUEST_IMAGE_BINARY_CMD As Integer = 26
    Public Const SVC_REQUEST_LEARNING_OBJECT_CMD As Integer = 24
    Public Const SVC_REQUEST_LEARNING_OBJECT_BINARY_CMD As Integer = 27
    Public Const SVC_REQUEST_LESSON_DETAILS_CMD As Integer = 6
    Public Const SVC_REQUEST_RESOURCE_BNIARY_CMD As Integer = 3
    Public Const SVC_REQUEST_SEARCH_CMD As Integer = 11
    Public Const SVC_REQUEST_SEARCH_ADVANCED_CMD As Integer = 16

    ''' <summary>
    ''' Spreadsheet range names held as plain strings. The Request ranges below follow the request
    ''' codes above one for one, except that the two search codes share the single RequestSearch
    ''' range.
    ''' </summary>
    Public Const XLS_RANGE_SEARCH_CRITERIA As String = "SearchCriteria"
    Public Const XLS_RANGE_STATISTICS_SUMMARY As String = "StatisticsSummary"
    Public Const XLS_RANGE_STATISTICS_LAST_ACCESS As String = "StatisticsLastAccess"
    Public Const XLS_RANGE_STATISTICS_VIDEO_ACCESS As String = "StatisticsVideoAccess"
    Public Const XLS_RANGE_STATISTICS_AUDIO_ACCESS As String = "StatisticsAudioAccess"
    Public Const XLS_RANGE_STATISTICS_IMAGE_COLLECTION_ACCESS As String = "StatisticsImageCollectionAccess"
    Public Const XLS_RANGE_STATISTICS_LEARNING_OBJECT_ACCESS As String = "StatisticsLearningObjectAccess"
    Public Const XLS_RANGE_REQUEST_VIDEO_DETAILS_NAME As String = "RequestVideoDetails"
    Public Const XLS_RANGE_REQUEST_VIDEO_CHAPTER_BINARY_NAME As String = "RequestVideoChapterBinary"
    Public Const XLS_RANGE_REQUEST_AUDIO_DETAILS_NAME As String = "RequestAudioDetails"
    Public Const XLS_RANGE_REQUEST_AUDIO_CHAPTER_BINARY_NAME As String = "RequestAudioChapterBinary"
    Public Const XLS_RANGE_REQUEST_IMAGE_COLLECTION_DETAILS_NAME As String = "RequestImageCollectionDetails"
    Public Const XLS_RANGE_REQUEST_IMAGE_BINARY_NAME As String = "RequestImageBinary"
    Public Const XLS_RANGE_REQUEST_LEARNING_OBJECT_DETAILS_NAME As String = "RequestLearningObjectDetails"
    Public Const XLS_RANGE_REQUEST_LEARNING_OBJECT_BINARY_NAME As String = "RequestLearningObjectBinary"
    Public Const XLS_RANGE_REQUEST_LESSON_DETAILS_NAME As String = "RequestLessonDetails"
    Public Const XLS_RANGE_REQUEST_RESOURCE_BINARY_NAME As String = "RequestResourceBinary"
    Public Const XLS_RANGE_REQUEST_SEARCH_NAME As String = "RequestSearch"
    Public Const XLS_RANGE_COLUMN_NAME_PREFIX As String = "F"
    Public Const XLS_RANGE_CELL_PARA_2 As String = "Para2"
    Public Const XLS_RANGE_CELL_PARA_3 As String = "Para3"
    Public Const XLS_RANGE_CELL_PARA_4 As String = "Para4"

    ''' <summary>
    ''' Each group pairs a _NAME value with a _PARA value. The _NAME strings repeat across the
    ''' details, binary and search groups, while every _PARA string carries an int or lp prefix.
    ''' </summary>
    Public Const XLS_DETAILS_TYPE_ID_NAME As String = "TypeID"
    Public Const XLS_DETAILS_RECORD_ID_NAME As String = "RecordID"
    Public Const XLS_DETAILS_DOMAIN_NAME As String = "Domain"
    Public Const XLS_DETAILS_USER_NAME As String = "User"
    Public Const XLS_DETAILS_MACHINE_NAME As String = "Machine"
    Public Const XLS_DETAILS_REQUEST_DATE_NAME As String = "RequestDate"
    Public Const XLS_DETAILS_REQUEST_TIME_NAME As String = "RequestTime"
    Public Const XLS_DETAILS_TYPE_ID_PARA As String = "intTypeID"
    Public Const XLS_DETAILS_RECORD_ID_PARA As String = "intRecordID"
    Public Const XLS_DETAILS_DOMAIN_PARA As String = "lpDomain"
    Public Const XLS_DETAILS_USER_PARA As String = "lpUser"
    Public Const XLS_DETAILS_MACHINE_PARA As String = "lpMachine"
    Public Const XLS_DETAILS_REQUEST_DATE_PARA As String = "lpDate"
    Public Const XLS_DETAILS_REQUEST_TIME_PARA As String = "lpTime"

    ''' <summary>
    ''' Binary rows swap the details group's RecordID for FileName; the other six names and their
    ''' _PARA values are the same strings as in the details group.
    ''' </summary>
    Public Const XLS_BINARY_TYPE_ID_NAME As String = "TypeID"
    Public Const XLS_BINARY_FILE_NAME_NAME As String = "FileName"
    Public Const XLS_BINARY_DOMAIN_NAME As String = "Domain"
    Public Const XLS_BINARY_USER_NAME As String = "User"
    Public Const XLS_BINARY_MACHINE_NAME As String = "Machine"
    Public Const XLS_BINARY_REQUEST_DATE_NAME As String = "RequestDate"
    Public Const XLS_BINARY_REQUEST_TIME_NAME As String = "RequestTime"
    Public Const XLS_BINARY_TYPE_ID_PARA As String = "intTypeID"
    Public Const XLS_BINARY_FILE_NAME_PARA As String = "lpFileName"
    Public Const XLS_BINARY_DOMAIN_PARA As String = "lpDomain"
    Public Const XLS_BINARY_USER_PARA As String = "lpUser"
    Public Const XLS_BINARY_MACHINE_PARA As String = "lpMachine"
    Public Const XLS_BINARY_REQUEST_DATE_PARA As String = "lpDate"
    Public Const XLS_BINARY_REQUEST_TIME_PARA As String = "lpTime"

    ''' <summary>
    ''' Search rows have neither RecordID nor FileName, which leaves six name and parameter pairs.
    ''' </summary>
    Public Const XLS_SEARCH_TYPE_ID_NAME As String = "TypeID"
    Public Const XLS_SEARCH_DOMAIN_NAME As String = "Domain"
    Public Const XLS_SEARCH_USER_NAME As String = "User"
    Public Const XLS_SEARCH_MACHINE_NAME As String = "Machine"
    Public Const XLS_SEARCH_REQUEST_DATE_NAME As String = "RequestDate"
    Public Const XLS_SEARCH_REQUEST_TIME_NAME As String = "RequestTime"
    Public Const XLS_SEARCH_TYPE_ID_PARA As String = "intTypeID"
    Public Const XLS_SEARCH_DOMAIN_PARA As String = "lpDomain"
    Public Const XLS_SEARCH_USER_PARA As String = "lpUser"
    Public Const XLS_SEARCH_MACHINE_PARA As String = "lpMachine"
    Public Const XLS_SEARCH_REQUEST_DATE_PARA As String = "lpDate"
    Public Const XLS_SEARCH_REQUEST_TIME_PARA As String = "lpTime"

    Public Const FILE_NOT_FOUND As String = "Not available"
End Class

''' <summary>
''' Members equal the binary SVC_REQUEST codes 1, 25, 26, 27 and 3. Because the values are not
''' contiguous, casting any other Integer still yields a BinaryRequests value, just one with no
''' named member.
''' </summary>
Friend Enum BinaryRequests
    VideoChapter = 1
    AudioChapter = 25
    ImageFile = 26
    LearningObjectFile = 27
    ResourceFile = 3
End Enum
''' <summary>
''' Members equal the detail SVC_REQUEST codes 2, 22, 23, 24 and 6.
''' </summary>
Friend Enum DetailRequests
    Video = 2
    Audio = 22
    ImageCollection = 23
    LearningObject = 24
    Lesson = 6
End Enum
''' <summary>
''' Members equal the two search codes, 11 and 16, which share one RequestSearch range.
''' </summary>
Friend Enum SearchRequests
    Normal = 11
    AdvanceSearch = 16
End Enum
