Imports System

''' -----------------------------------------------------------------------------
''' Project	 : ElvaRia.CvIO
''' Class	 : CvExtractionEventArgs
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' This class is used by backend thread to send information and exception to 
''' UI thread.
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
''' 	[Administrator]	4/17/2005	Created
''' </history>
''' -----------------------------------------------------------------------------
Friend Class CvExtractionEventArgs
    Inherits System.EventArgs

#Region " Member Variable"

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Member variable holding information.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/17/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Private cntMsg As String

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Member variable holding exception.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/17/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Private cntEx As System.Exception

#End Region

#Region " Public Property"

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Property is used to get or set information to/from this event.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/17/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Friend Property Message() As String
        Get
            ' Never returns Nothing, because both the constructor and the setter replace null
            ' with an empty string.
            Return cntMsg
        End Get

        Set(ByVal Value As String)
            ' Null is stored as an empty string and other values are trimmed, so "  Done \r\n"
            ' is stored as "Done".
            If Value Is Nothing Then
                cntMsg = String.Empty
            Else
                cntMsg = Value.Trim()
            End If
        End Set
    End Property

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Property is used to get or set exception to/from this event.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/17/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Friend Property Exception() As System.Exception
        Get
            Return cntEx
        End Get

        Set(ByVal Value As System.Exception)
            ' Stored as given. Nothing is allowed and is also the initial value, so a reader
            ' can test for Nothing to see whether an error was sent.
            cntEx = Value
        End Set
    End Property

#End Region

#Region " Construtor"

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Instantiate an instance of this class.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/17/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Friend Sub New()
        ' Starts with an empty message and no exception, so an event that sets neither carries
        ' no information and no error.
        MyBase.New()
        cntMsg = String.Empty
        cntEx = Nothing
    End Sub

#End Region

End Class
