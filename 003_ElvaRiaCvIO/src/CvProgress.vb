Imports System

''' -----------------------------------------------------------------------------
''' Project	 : ElvaRia.CvIO
''' Class	 : CvProgress
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' This class is used by thread to notify the UI thread on the execution progress
''' as well as information.
''' </summary>
''' <remarks>
''' </remarks>
''' <history>
''' 	[Administrator]	4/17/2005	Created
''' </history>
''' -----------------------------------------------------------------------------
Friend Class CvProgress

#Region " Member Variable"

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Member variable holding the progress.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/18/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Private cntPercentage As Double

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Member variable holing the information.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/18/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Private cntMsg As String

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Member variable holding the library category.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/18/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Private cntCate As LibraryCategory

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Member variable holding the video.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/18/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Private cntVideo As CvRecord

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Member variable holing the current extraction exception.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/18/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Private cntEx As System.Exception

#End Region

#Region " Public Property"

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Property used to get or set the progress.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/18/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Friend Property Progress() As Double
        Get
            ' Stored as given with no range check. UpdateProgressBarValue takes an Integer
            ' from 0 to 100, so callers must convert and bound the value themselves.
            Return cntPercentage
        End Get

        Set(ByVal Value As Double)
            cntPercentage = Value
        End Set
    End Property

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Property used to get or set the message.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/18/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Friend Property Message() As String
        Get
            Return cntMsg
        End Get

        Set(ByVal Value As String)
            ' Same rule as the event message: null becomes an empty string and other text is
            ' trimmed.
            If Value Is Nothing Then
                cntMsg = String.Empty
            Else
                cntMsg = Value.Trim()
            End If
        End Set
    End Property

#End Region

#Region " Constructor"

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Instiate an instance of this object.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/18/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Friend Sub New()
        MyBase.New()
        ' The constructor defers to Initialize, so a new object and one reset later start in
        ' the same state.
        Me.Initialize()
    End Sub

#End Region

#Region " Public Method"

    ''' ---------------------------------------------------------------------
    ''' <summary>
    ''' Initialize the state of this object.
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' <history>
    ''' 	[Administrator]	4/18/2005	Created
    ''' </history>
    ''' ---------------------------------------------------------------------
    Friend Sub Initialize()
        ' Can be called again to reset this instance. It clears the category and video too,
        ' although no property here exposes them.
        Try
            cntPercentage = 0
            cntMsg = String.Empty
            cntVideo = Nothing
            cntCate = Nothing
            cntEx = Nothing
        Catch lpEx As System.Threading.ThreadAbortException
            ' Only ThreadAbortException is rethrown. Any other error is written to the console
            ' and swallowed, which can leave the fields only partly reset.
            Throw lpEx
        Catch lpEx As System.Exception
            System.Console.WriteLine(lpEx.ToString())
            Exit Sub
        End Try
    End Sub

#End Region

End Class
