' Holds the player's speed settings in two nested objects: a navigation speed with its scale and
' accuracy, and a playback rate with its sound pitch. Every change goes through a private setter
' that checks or clamps the value, stores it and raises the matching changed event, so listeners
' hear of each accepted change. The outer class owns one instance of each and resets both
' together. Fast-forward on the playback side saves the current rate and pitch before raising
' them, so StopFastForwardRate must follow StartFastForwardRate to restore them.
Namespace PlayerControl
Friend Class CvPlaybackControl
    Private cntPlaybackSpeed As New PlaybackSpeed
    Private cntNaviSpeed As New NavigationSpeed
    ''' <summary>
    ''' Assigning a new instance replaces the object whose events listeners may have subscribed to,
    ''' so handlers on the old object hear nothing from the new one.
    ''' </summary>
    Friend Property NaviSpeed() As NavigationSpeed
        Get
            Return cntNaviSpeed
        End Get
        Set(value As NavigationSpeed)
            cntNaviSpeed = value
        End Set
    End Property
    Friend Property PlaySpeed() As PlaybackSpeed
        Get
            Return cntPlaybackSpeed
        End Get
        Set(value As PlaybackSpeed)
            cntPlaybackSpeed = value
        End Set
    End Property
    ''' <summary>
    ''' Resets whichever instances the two properties hold at this moment, and each raises its own
    ''' changed events.
    ''' </summary>
    Friend Sub Reset()
        cntPlaybackSpeed.Reset()
        cntNaviSpeed.Reset()
    End Sub
    Friend Class NavigationSpeed
        Friend Event PlaybackNavigationAccuracyChanged(sender As Object, e As EventArgs)
        Friend Event PlaybackNavigationSpeedChanged(sender As Object, e As EventArgs)
        Friend Event PlaybackNavigationSpeedScaleChanged(sender As Object, e As EventArgs)
        Private intNaviAccuracy As Integer
        Private lngNavigationSpeed As Long = CvConstants.NORMAL_NAVIGATION_SPEED
        Private intNavigationSpeedScale As Integer = CvConstants.NORMAL_NAVIGATION_SPEED_SCALE
        Friend Sub New()
            ' Assigned directly rather than through SetNavigationAccuracy, so construction raises
            ' no event.
            intNaviAccuracy = CvConstants.NORMAL_NAVIGATION_SPEED_ACCURACY
        End Sub
        Friend Overloads Property NavigationSpeed() As Long
            Get
                Return lngNavigationSpeed
            End Get
            Set(value As Long)
                SetNavigationSpeed(value)
            End Set
        End Property
        Friend Overloads Property NavigationSpeedScale() As Integer
            Get
                Return intNavigationSpeedScale
            End Get
            Set(value As Integer)
                SetNavigationSpeedScale(value)
            End Set
        End Property
        Friend Overloads Property NavigationAccuracy() As Integer
            Get
                Return intNaviAccuracy
            End Get
            Set(value As Integer)
                SetNavigationAccuracy(value)
            End Set
        End Property
        ''' <summary>
        ''' Speed is reset before scale because the scale check multiplies by the current speed,
        ''' which is then already back at its normal value.
        ''' </summary>
        Friend Sub Reset()
            ResetNavigationAccurary()
            ResetNavigationSpeed()
            ResetNavigationSpeedScale()
        End Sub
        Friend Sub ResetNavigationAccurary()
            SetNavigationAccuracy(CvConstants.NORMAL_NAVIGATION_SPEED_ACCURACY)
        End Sub
        Friend Sub ResetNavigationSpeed()
            SetNavigationSpeed(CvConstants.NORMAL_NAVIGATION_SPEED)
        End Sub
        Friend Sub ResetNavigationSpeedScale()
            SetNavigationSpeedScale(CvConstants.NORMAL_NAVIGATION_SPEED_SCALE)
        End Sub
        ''' <summary>
        ''' Values outside the range are dropped rather than clamped, and nothing is raised. An
        ''' in-range value raises the event even when it equals the current speed.
        ''' </summary>
        Private Sub SetNavigationSpeed(lngNewSpeed As Long)
            If lngNewSpeed >= CvConstants.MIN_NAVIGATION_SPEED And lngNewSpeed <= CvConstants.MAX_NAVIGATION_SPEED Then
                lngNavigationSpeed = lngNewSpeed
                RaiseEvent PlaybackNavigationSpeedChanged(Me, EventArgs.Empty)
            End If
        End Sub
        Private Sub SetNavigationSpeedScale(intNewScale As Integer)
            Try
                ' VB's And evaluates both sides, so the product is computed even for a zero or
                ' negative scale. If the product exceeds Long's range, the multiplication throws
                ' and the handler below logs it, so the old scale stays.
                If intNewScale > 0 And lngNavigationSpeed * intNewScale <= Long.MaxValue Then
                    intNavigationSpeedScale = intNewScale
                    RaiseEvent PlaybackNavigationSpeedScaleChanged(Me, EventArgs.Empty)
                End If
            Catch ex As System.Threading.ThreadAbortException
                Throw ex
            Catch ex As Exception
                CvLog.RecordMessage(ex, "Error occurred while setting navigation speed scale.", "{EB558B2D-D926-4ca5-8461-B94903B97A78}")
            End Try
        End Sub
        Private Sub SetNavigationAccuracy(intNewAccuracy As Integer)
            ' Same pattern as the speed setter: an out-of-range accuracy is ignored without an
            ' event.
            If intNewAccuracy >= CvConstants.MIN_NAVIGATION_SPEED_ACCURACY And intNewAccuracy <= CvConstants.MAX_NAVIGATION_SPEED_ACCURACY Then
                intNaviAccuracy = intNewAccuracy
                RaiseEvent PlaybackNavigationAccuracyChanged(Me, EventArgs.Empty)
            End If
        End Sub
    End Class
    Friend Class PlaybackSpeed
        Friend Event PlaybackRateChanged(sender As Object, e As EventArgs)
        Friend Event PlaybackPitchChanged(sender As Object, e As EventArgs)
        ''' <summary>
        ''' Rate and pitch are multipliers where 1 is normal. The Old fields hold what
        ''' StopFastForwardRate restores and start at 1.
        ''' </summary>
        Private dblPlaybackRate As Double = 1
        Private dblPlaybackPitchRate As Double = 1
        Private dblOldPlaybackRate As Double = 1
        Private dblOldPlaybackPitch As Double = 1
        Friend Overloads Property PlaybackRate As Double
            Get
                Return dblPlaybackRate
            End Get
            Set(value As Double)
                ' Setting the rate also sets the pitch to the same clamped value. For example, 2.0
                ' gives 1.618 for both and 0.2 gives 0.382.
                SetPlaybackRate(value)
                SetPlaybackPitchRate(value)
            End Set
        End Property
        Friend Overloads Property PlaybackPitchRate As Double
            Get
                Return Me.dblPlaybackPitchRate
            End Get
            Set(value As Double)
                SetPlaybackPitchRate(value)
            End Set
        End Property
        Friend Sub Reset()
            ' ResetPlaybackRate resets the pitch again, so this raises the pitch event twice and
            ' the rate event once.
            ResetPlaybackPitch()
            ResetPlaybackRate()
        End Sub
        Friend Sub ResetPlaybackRate()
            SetPlaybackRate(1)
            ResetPlaybackPitch()
        End Sub
        Friend Sub ResetPlaybackPitch()
            SetPlaybackPitchRate(1)
        End Sub
        Friend Sub StartFastForwardRate()
            Try
                ' The current values are saved before the unclamped 2 overwrites them. A second
                ' Start before Stop saves 2 as the old rate and pitch.
                dblOldPlaybackRate = dblPlaybackRate
                SetPlaybackRate(2, False)
                dblOldPlaybackPitch = dblPlaybackPitchRate
                SetPlaybackPitchRate(2, False)
            Catch ex As System.Threading.ThreadAbortException
                Throw ex
            Catch ex As Exception
                CvLog.RecordMessage(ex, "Error occurred while setting fast forward speed.", "{XX:CHANGE}")
            End Try
        End Sub
        Friend Sub StopFastForwardRate()
            Try
                ' Restoring goes through the clamped setters, so a saved value outside 0.382 to
                ' 1.618 comes back pinned to the nearer bound.
                Me.SetPlaybackRate(dblOldPlaybackRate)
                Me.SetPlaybackPitchRate(dblOldPlaybackPitch)
            Catch ex As System.Threading.ThreadAbortException
                Throw ex
            Catch ex As Exception
                CvLog.RecordMessage(ex, "Error occurred while stopping fast forward speed.", "{XX:CHANGE}")
            End Try
        End Sub
        Friend Sub FastForwardStep()
            Try
                ' Doubling skips the clamp, so repeated steps go from 2 to 4 to 8. The saved
                ' values are untouched, and StopFastForwardRate still returns to those from the
                ' last Start.
                SetPlaybackRate(PlaybackRate * 2.0, False)
                SetPlaybackPitchRate(PlaybackPitchRate * 2.0, False)
            Catch ex As System.Threading.ThreadAbortException
                Throw ex
            Catch ex As Exception
                CvLog.RecordMessage(ex, "Error occurred while fast forwarding a step.", "{XX:CHANGE}")
            End Try
        End Sub
        Private Sub FastForward(dblRate As Double)
            ' Sets rate and pitch to the same value with no clamp, like the fast-forward methods
            ' above.
            SetPlaybackRate(dblRate, False)
            SetPlaybackPitchRate(dblRate, False)
        End Sub
        Private Sub SetPlaybackRate(dblNewSpeed As Double, Optional blLimit As Boolean = True)
            Try
                ' With blLimit False, fast-forward bypasses the 0.382 to 1.618 window. By default
                ' a value outside it is pinned to the nearer bound, never rejected, so the event
                ' fires on every call.
                If blLimit Then
                    If dblNewSpeed < 1 * 0.382 Then
                        dblNewSpeed = 1 * 0.382
                    ElseIf dblNewSpeed > 1 * 1.618 Then
                        dblNewSpeed = 1 * 1.618
                    End If
                End If
                dblPlaybackRate = dblNewSpeed
                RaiseEvent PlaybackRateChanged(Me, New System.EventArgs)
            Catch ex As System.Threading.ThreadAbortException
                Throw ex
            Catch ex As Exception
                CvLog.RecordMessage(ex, "Error occurred while setting playback speed.", "{692E15B6-A2C7-425b-AF4C-E3D240B3C88F}")
            End Try
        End Sub
        Private Sub SetPlaybackPitchRate(dblNewPitchRate As Double, Optional blLimit As Boolean = True)
            Try
                If blLimit Then
                    If dblNewPitchRate < 1 * 0.382 Then
                        dblNewPitchRate = 1 * 0.382
                    ElseIf dblNewPitchRate > 1 * 1.618 Then
                        dblNewPitchRate = 1 * 1.618
                    End If
                End If
                dblPlaybackPitchRate = dblNewPitchRate
                RaiseEvent PlaybackPitchChanged(Me, New System.EventArgs)
            Catch ex As System.Threading.ThreadAbortException
                Throw ex
            Catch ex As Exception
                ' The logged value is the pitch after any clamping, not necessarily what the
                ' caller passed.
                CvLog.RecordMessage(ex, "Error occurred while setting playback sound pitch rate." + vbCrLf & "Rate: " & dblNewPitchRate, "{60359494-CB98-4e15-8A5A-317F2DF35A35}")
            End Try
        End Sub
    End Class
End Class
End Namespace
