' Holds a Decimal input delay that accepts only values within the inclusive CvConstants
' MIN_INPUT_DELAY and MAX_INPUT_DELAY bounds. It raises InputDelayChanged each time a value is
' accepted.
Option Explicit On
Option Strict On
Option Infer Off


Namespace TextControl
    Friend Class CvTextControl

        Friend Event InputDelayChanged(ByVal sender As Object, ByVal e As EventArgs)
        Private dcmInputDelay As Decimal

        Friend Property InputDelay() As Decimal
            Get
                Return (dcmInputDelay)
            End Get
            Set(ByVal value As Decimal)
                SetInputDelay(value)
            End Set
        End Property

        ''' <summary>
        ''' Sets the field directly, so construction raises no InputDelayChanged. Reset, by
        ''' contrast, goes through SetInputDelay and does raise the event.
        ''' </summary>
        Friend Sub New()
            dcmInputDelay = (CvConstants.NORMAL_INPUT_DELAY)
        End Sub

        Friend Sub Reset()
            SetInputDelay(CvConstants.NORMAL_INPUT_DELAY)
        End Sub

        ''' <summary>
        ''' Out-of-range values are dropped silently, leaving the old delay and raising no event. An
        ''' in-range value raises the event even if it equals the current delay.
        ''' </summary>
        Private Sub SetInputDelay(ByVal dcmNewDelay As Decimal)
            Try
                If (((dcmNewDelay >= CvConstants.MIN_INPUT_DELAY) And (dcmNewDelay <= CvConstants.MAX_INPUT_DELAY)) = True) Then
                    dcmInputDelay = (dcmNewDelay)
                    RaiseEvent InputDelayChanged(Me, EventArgs.Empty)
                End If
            Catch exThread As Threading.ThreadAbortException
                Throw (exThread)
            Catch exAny As Exception
                CvLog.RecordMessage(exAny, _
                    (("Error occurred while setting the input delay.") & (vbCrLf & ("Value: ") & dcmNewDelay)), _
                    "{C7BACB2E-6653-4ef6-9D90-CA18434E2D7C}")
            End Try
        End Sub

    End Class 'CvTextControl
End Namespace
