''' <summary>
''' Edits a non-negative time span through four text boxes for the hour, minute, second and
''' millisecond parts, plus a spinner holding the whole value in ticks. The intTime field holds the
''' value; the Time and TimeTicks setters store it and call UpdateTimeDisplay, which rewrites all
''' four boxes and the spinner from it. Entering a box records its unit and sets the spinner step to
''' one of that unit; leaving the box or pressing Enter runs SaveTimeChanges, which parses only that
''' box and swaps in that one component. Up and Down keys in a box shift the whole value by one
''' unit, never below zero. Listeners get TimeUpdated on accepted changes, TimeInputInvalid on
''' out-of-range input and TimeEditingComplete when Enter is pressed.
''' </summary>
Friend Class TimeSelectionBox

#Region " Inner Declaration "

    ''' <summary>
    ''' Each unit is a distinct power of two, so values can be combined with Or as flags.
    ''' </summary>
    Private Enum SelectedTimeUnit
        None = &H0
        Hour = &H1
        Minute = &H2
        Second = &H4
        MillionSecond = &H8
    End Enum

    ''' <summary>
    ''' Has no parameters so that UpdateTimeDisplay can queue itself onto the UI thread.
    ''' </summary>
    Private Delegate Sub UpdateUiDelegate()

#End Region

#Region " Variable "

    ''' <summary>
    ''' The unit of the box that last got focus; SaveTimeChanges reads only the text box of this
    ''' unit, and does nothing while it is None.
    ''' </summary>
    Private intCntSelectedTimeUnit As SelectedTimeUnit
    ''' <summary>
    ''' The current value, in 100-nanosecond ticks as in every TimeSpan; the boxes and spinner are
    ''' refreshed from it on every assignment through Time or TimeTicks.
    ''' </summary>
    Private intTime As TimeSpan

#End Region

#Region " Events "

    Friend Event TimeInputInvalid(ByVal sender As Object, ByVal e As ElvaRiaPackageUtil.CvEventArgs)
    Friend Event TimeUpdated(ByVal sender As Object, ByVal e As ElvaRiaPackageUtil.CvEventArgs)
    Friend Event TimeEditingComplete(ByVal sender As Object, ByVal e As ElvaRiaPackageUtil.CvEventArgs)

#End Region

#Region " Properties "

    Public Property TimeTicks() As Long
        Get
            Return intTime.Ticks
        End Get
        Set(ByVal value As Long)
            ' A tick is 100 nanoseconds, so a value of 10000000 gives 00:00:01.000.
            intTime = New TimeSpan(value)
            UpdateTimeDisplay()
        End Set
    End Property

    Public Property Time() As TimeSpan
        Get
            Return intTime
        End Get
        Set(ByVal value As TimeSpan)
            intTime = value
            UpdateTimeDisplay()
        End Set
    End Property

#End Region

    Public Sub New()
        InitializeComponent()

        intCntSelectedTimeUnit = SelectedTimeUnit.None
        intTime = TimeSpan.Zero
    End Sub

#Region " Control "

    Private Sub TimeSelectionBox_Load(sender As Object, e As EventArgs) Handles Me.Load
        Try
            ' Starts in second mode, matching the one-second spinner step set below.
            intCntSelectedTimeUnit = SelectedTimeUnit.Second

            txtHour.BeepOnError = True
            txtMinutes.BeepOnError = True
            txtSecond.BeepOnError = True
            txtMillionSecond.BeepOnError = True

            ' The spinner range runs from zero to the largest TimeSpan, so the value it passes
            ' back to Time can never be negative.
            numTime.Maximum = TimeSpan.MaxValue.Ticks
            numTime.Minimum = TimeSpan.Zero.Ticks

            ' 10,000,000 ticks is one second.
            numTime.Increment = 10000000

            UpdateTimeDisplay()
        Catch ex As System.Threading.ThreadAbortException
            ' Thread aborts are passed on instead of being logged and swallowed like the other
            ' errors.
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while loading time selection box.", "{6B016971-9EEF-4a9d-A4DD-ADE2BD583CC8}")
        End Try
    End Sub

    Private Sub txtHour_Enter(sender As Object, e As EventArgs) Handles txtHour.Enter
        intCntSelectedTimeUnit = SelectedTimeUnit.Hour
        ' 36,000,000,000 ticks is one hour (3,600 seconds times 10,000,000).
        numTime.Increment = 36000000000
    End Sub

    Private Sub txtHour_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtHour.KeyDown
        Try
            If e.KeyCode = Keys.Enter Then
                SaveTimeChanges()
                RaiseEvent TimeEditingComplete(Me, New ElvaRiaPackageUtil.CvEventArgs)
            ElseIf e.KeyCode = Keys.Down Then
                ' Down adds time and Up removes it. The Time setter rewrites every box, so digits
                ' typed here but not yet saved are replaced by the shifted value.
                Me.Time = New TimeSpan(intTime.Ticks + 36000000000)
            ElseIf e.KeyCode = Keys.Up Then
                ' Clamped at zero: from 00:30:00, Up would give minus 30 minutes but stays at
                ' zero.
                Me.Time = New TimeSpan(Math.Max(0L, intTime.Ticks - 36000000000))
            End If
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling hour text box key down event.", "{0175DA11-9E00-4342-8721-046DE937C797}")
        End Try
    End Sub

    Private Sub txtHour_Leave(sender As Object, e As EventArgs) Handles txtHour.Leave
        Try
            SaveTimeChanges()
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling leave hour text box event.", "{B5BD4823-1619-4cf3-B513-289DF69DC9A6}")
        End Try
    End Sub

    Private Sub txtHour_LostFocus(sender As Object, e As EventArgs) Handles txtHour.LostFocus

    End Sub

    Private Sub txtMinutes_Enter(sender As Object, e As EventArgs) Handles txtMinutes.Enter
        intCntSelectedTimeUnit = SelectedTimeUnit.Minute
        ' 600,000,000 ticks is one minute (60 times 10,000,000).
        numTime.Increment = 600000000
    End Sub

    Private Sub txtMinutes_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtMinutes.KeyDown
        Try
            If e.KeyCode = Keys.Enter Then
                SaveTimeChanges()
                RaiseEvent TimeEditingComplete(Me, New ElvaRiaPackageUtil.CvEventArgs)
            ElseIf e.KeyCode = Keys.Down Then
                Me.Time = New TimeSpan(intTime.Ticks + 600000000)
            ElseIf e.KeyCode = Keys.Up Then
                Me.Time = New TimeSpan(Math.Max(0L, intTime.Ticks - 600000000))
            End If
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling minute text box key down event.", "{49FFA34A-DAB1-40ba-9EEF-F2B3F189A562}")
        End Try
    End Sub

    Private Sub txtMinutes_Leave(sender As Object, e As EventArgs) Handles txtMinutes.Leave
        Try
            SaveTimeChanges()
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling leave minute text box event.", "{6F719FB0-3610-4f13-A082-F9B8AE5F35A7}")
        End Try
    End Sub

    Private Sub txtMinutes_LostFocus(sender As Object, e As EventArgs) Handles txtMinutes.LostFocus

    End Sub

    Private Sub txtSecond_Enter(sender As Object, e As EventArgs) Handles txtSecond.Enter
        intCntSelectedTimeUnit = SelectedTimeUnit.Second
        numTime.Increment = 10000000
    End Sub

    Private Sub txtSecond_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtSecond.KeyDown
        Try
            If e.KeyCode = Keys.Enter Then
                SaveTimeChanges()
                RaiseEvent TimeEditingComplete(Me, New ElvaRiaPackageUtil.CvEventArgs)
            ElseIf e.KeyCode = Keys.Down Then
                Me.Time = New TimeSpan(intTime.Ticks + 10000000)
            ElseIf e.KeyCode = Keys.Up Then
                Me.Time = New TimeSpan(Math.Max(0L, intTime.Ticks - 10000000))
            End If
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while second text box key down event.", "{743ADD65-62CA-4bc1-A418-1732B75C01BB}")
        End Try
    End Sub

    Private Sub txtSecond_Leave(sender As Object, e As EventArgs) Handles txtSecond.Leave
        Try
            SaveTimeChanges()
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling leave second text box event.", "{04D63F68-248B-4fa8-A4ED-B2EC1ACEB702}")
        End Try
    End Sub

    Private Sub txtSecond_LostFocus(sender As Object, e As EventArgs) Handles txtSecond.LostFocus

    End Sub

    Private Sub txtMillionSecond_Enter(sender As Object, e As EventArgs) Handles txtMillionSecond.Enter
        intCntSelectedTimeUnit = SelectedTimeUnit.MillionSecond
        ' 10,000 ticks is one millisecond.
        numTime.Increment = 10000
    End Sub

    Private Sub txtMillionSecond_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtMillionSecond.KeyDown
        Try
            If e.KeyCode = Keys.Enter Then
                SaveTimeChanges()
                RaiseEvent TimeEditingComplete(Me, New ElvaRiaPackageUtil.CvEventArgs)
            ElseIf e.Control And e.KeyCode = Keys.Down Then
                Me.Time = New TimeSpan(intTime.Ticks + 610000)
            ElseIf e.Control And e.KeyCode = Keys.Up Then
                Me.Time = New TimeSpan(Math.Max(0L, intTime.Ticks - 610000))
            ElseIf e.KeyCode = Keys.Down Then
                Me.Time = New TimeSpan(intTime.Ticks + 10000)
            ElseIf e.KeyCode = Keys.Up Then
                Me.Time = New TimeSpan(Math.Max(0L, intTime.Ticks - 10000))
            End If
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling millionsecond text box key down event.", "{C39AFE77-82E3-4885-B995-D4FB0678B6CA}")
        End Try
    End Sub

    Private Sub txtMillionSecond_Leave(sender As Object, e As EventArgs) Handles txtMillionSecond.Leave
        Try
            SaveTimeChanges()
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling leave millionsecond text box event.", "{ACEB8548-92E7-44c3-AC43-72C120450D3B}")
        End Try
    End Sub

    Private Sub txtMillionSecond_LostFocus(sender As Object, e As EventArgs) Handles txtMillionSecond.LostFocus

    End Sub

    ''' <summary>
    ''' Runs when the spinner changes, whether the user clicked it or UpdateTimeDisplay assigned it.
    ''' It writes the spinner ticks back to Time, which assigns the same value to the spinner again,
    ''' so the chain stops there.
    ''' </summary>
    Private Sub numTime_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numTime.ValueChanged
        Try
            Select Case intCntSelectedTimeUnit
                Case SelectedTimeUnit.None
                Case SelectedTimeUnit.Hour
                Case SelectedTimeUnit.Minute
                Case SelectedTimeUnit.Hour Or SelectedTimeUnit.Minute
                Case SelectedTimeUnit.Second
                Case SelectedTimeUnit.Hour Or SelectedTimeUnit.Second
                Case SelectedTimeUnit.Minute Or SelectedTimeUnit.Second
                Case SelectedTimeUnit.Hour Or SelectedTimeUnit.Minute Or SelectedTimeUnit.Second
                Case SelectedTimeUnit.MillionSecond
            End Select

            ' Value is a Decimal; it is a whole number of ticks within the set range, so CLng
            ' converts it without loss.
            Me.Time = New TimeSpan(CLng(numTime.Value))

            ' Also raised when an edit is saved, since SaveTimeChanges sets Time, and Time assigns
            ' the spinner value.
            RaiseEvent TimeUpdated(Me, New ElvaRiaPackageUtil.CvEventArgs)
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            CvLog.RecordMessage(ex, "Error occurred while handling value change event.", "{81919ACF-E1B9-4028-8016-7DC7770865F8}")
        End Try
    End Sub

#End Region

#Region " Private Method "

    ''' <summary>
    ''' Replaces one component of intTime with the number typed in the active box and leaves the
    ''' other components alone. Other parts (days, higher units) stay in the ticks because only the
    ''' difference is added.
    ''' </summary>
    Private Sub SaveTimeChanges()
        Dim tmpVal As Integer = 0
        Dim evArgs As ElvaRiaPackageUtil.CvEventArgs = Nothing

        Try
            evArgs = New ElvaRiaPackageUtil.CvEventArgs

            Select Case intCntSelectedTimeUnit
                Case SelectedTimeUnit.Hour
                    ' CInt throws on empty or non-numeric text; that goes to the logging catch
                    ' below, and no TimeInputInvalid is raised. Fractional text is rounded by CInt
                    ' rather than rejected.
                    tmpVal = CInt(txtHour.Text)

                    ' Or evaluates both comparisons; either one out of range reports invalid input
                    ' and leaves intTime unchanged.
                    If tmpVal < 0 Or tmpVal >= 24 Then
                        evArgs.Exception = New FormatException("Hour should be an integer in between 0 and 23.")
                        RaiseEvent TimeInputInvalid(Me, evArgs)
                    Else
                        ' Adds the difference between the new and old hour component. From
                        ' 01:30:00 with 5 typed: (5 - 1) * 36,000,000,000 ticks added gives
                        ' 05:30:00, minutes kept.
                        Me.Time = New TimeSpan(intTime.Ticks + (tmpVal - intTime.Hours) * 36000000000)
                        RaiseEvent TimeUpdated(Me, evArgs)
                    End If
                Case SelectedTimeUnit.Minute
                    tmpVal = CInt(txtMinutes.Text)

                    If tmpVal < 0 Or tmpVal >= 60 Then
                        evArgs.Exception = New FormatException("Minute should be an integer in between 0 and 59.")
                        RaiseEvent TimeInputInvalid(Me, evArgs)
                    Else
                        ' Example: from 00:10:20 with 45 typed, (45 - 10) * 600,000,000 ticks
                        ' added gives 00:45:20.
                        Me.Time = New TimeSpan(intTime.Ticks + (tmpVal - intTime.Minutes) * 600000000L)
                        RaiseEvent TimeUpdated(Me, evArgs)
                    End If
                Case SelectedTimeUnit.Second
                    tmpVal = CInt(txtSecond.Text)

                    If tmpVal < 0 Or tmpVal >= 60 Then
                        evArgs.Exception = New FormatException("Second should be an integer in between 0 and 59.")
                        RaiseEvent TimeInputInvalid(Me, evArgs)
                    Else
                        ' The largest difference is 59 * 10,000,000 = 590,000,000, which fits in
                        ' an Integer before being added to the Long ticks.
                        Me.Time = New TimeSpan(intTime.Ticks + (tmpVal - intTime.Seconds) * 10000000)
                        RaiseEvent TimeUpdated(Me, evArgs)
                    End If
                Case SelectedTimeUnit.MillionSecond
                    tmpVal = CInt(txtMillionSecond.Text)

                    If tmpVal < 0 Or tmpVal >= 1000 Then
                        evArgs.Exception = New FormatException(" MillionSecond should be an integer in between 0 and 999.")
                        RaiseEvent TimeInputInvalid(Me, evArgs)
                    Else
                        ' Example: from 00:00:01.250 with 900 typed, (900 - 250) * 10,000 ticks
                        ' added gives 00:00:01.900.
                        Me.Time = New TimeSpan(intTime.Ticks + (tmpVal - intTime.Milliseconds) * 10000)
                        RaiseEvent TimeUpdated(Me, evArgs)
                    End If
                Case SelectedTimeUnit.None
            End Select
        Catch ex As System.Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            ' The log message names the active unit so the failing box can be identified.
            CvLog.RecordMessage(ex, "Error occurred while updating time." & vbCrLf & _
                  "Time Unit: " & System.Enum.GetName(GetType(SelectedTimeUnit), intCntSelectedTimeUnit), "{F92B70AC-F022-4f32-BAD2-7CD30C154256}")
        End Try
    End Sub

    ''' <summary>
    ''' Can be called from any thread: off the UI thread it posts itself with BeginInvoke and
    ''' returns at once, and the posted call reads intTime when it runs, not when it was posted.
    ''' </summary>
    Private Sub UpdateTimeDisplay()
        If Me.InvokeRequired = True Then
            Me.BeginInvoke(New UpdateUiDelegate(AddressOf UpdateTimeDisplay))
        Else
            ' Hours is the 0-23 part of the span, so whole days are held in the ticks but never
            ' shown; a span of 1 day 2 hours shows 02.
            Me.txtHour.Text = intTime.Hours.ToString("00")
            Me.txtMinutes.Text = intTime.Minutes.ToString("00")
            Me.txtSecond.Text = intTime.Seconds.ToString("00")
            Me.txtMillionSecond.Text = intTime.Milliseconds.ToString("000")
            ' Assigning the spinner can raise numTime_ValueChanged and so TimeUpdated; the four
            ' boxes are filled first, so the handler sees text that matches the new value.
            Me.numTime.Value = intTime.Ticks
        End If
    End Sub

#End Region

End Class
