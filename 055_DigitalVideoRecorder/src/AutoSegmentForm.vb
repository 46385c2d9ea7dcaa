' A dialog that collects a minutes-and-seconds interval for automatically inserting split marks
' and exposes the total in seconds. The constructor fills both text boxes from the given defaults.
' Each box's Validating handler normalises its text as focus leaves, restoring the default on
' empty or unparsable input. OK computes SplitEverySeconds from both boxes before closing, while
' Cancel closes without computing it.
Imports System.ComponentModel

Public Class AutoSegmentForm
    Dim defaultMin As Short
    Dim defualtSec As Short
    ''' <summary>
    ''' Total interval in seconds; it stays 0 until AutoInsertSplits runs, and only the OK handler
    ''' calls that.
    ''' </summary>
    Dim _splitEverySeconds As Integer
    ''' <summary>
    ''' The value the user has input for the automatic insertion of splits in the video, in seconds
    ''' </summary>
    Public ReadOnly Property SplitEverySeconds() As Integer
        Get
            Return _splitEverySeconds
        End Get
    End Property

    ''' <summary>
    ''' Initializes a new AutoSegmentForm dialog
    ''' </summary>
    Sub New(ByVal defaultMin As Short, ByVal defaultSec As Short)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call
        Me.defaultMin = defaultMin
        Me.defualtSec = defaultSec
        Me.autoInsertMinutesTextBox.Text = Me.defaultMin.ToString.PadLeft(1, "0"c)
        ' A zero default shows as "00" while other values appear unpadded, so 5 shows "5" and 0
        ' shows "00".
        If Me.defualtSec = 0 Then
            Me.autoInsertSecondsTextBox.Text = Me.defualtSec.ToString.PadLeft(2, "0"c)
        Else
            Me.autoInsertSecondsTextBox.Text = Me.defualtSec.ToString.PadLeft(1, "0"c)
        End If
    End Sub

    Private Sub OKBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OKBtn.Click
        ' The interval is computed before Close so SplitEverySeconds already holds it once the
        ' dialog has closed.
        AutoInsertSplits()
        Me.Close()
    End Sub

    Private Sub AutoInsertSplits()
        ' Retrieve the interval for inserting split marks
        Dim splitSec As Integer = 0
        Dim splitMin As Integer = 0


        Try
            ' CInt parses the string as a number and rounds, so "12.6" becomes 13; text that
            ' cannot convert resets the box to "00" and counts as 0.
            splitSec = CInt(Me.autoInsertSecondsTextBox.Text)
        Catch ex As Exception
            Me.autoInsertSecondsTextBox.Text = "00"
            splitSec = 0
        End Try

        Try
            splitMin = CInt(Me.autoInsertMinutesTextBox.Text)
        Catch ex As Exception
            Me.autoInsertMinutesTextBox.Text = "00"
            splitMin = 0
        End Try

        Try
            ' A total of zero or less would mean no interval, so the interval defaults to five
            ' minutes (300 seconds).
            If splitSec + (60 * splitMin) <= 0 Then
                Me.autoInsertMinutesTextBox.Text = "05"
                splitMin = 5
                Me.autoInsertSecondsTextBox.Text = "00"
                splitSec = 0
            End If
        Catch ex As Exception
            Me.autoInsertMinutesTextBox.Text = "00"
            splitMin = 0
        End Try

        ' For 2 minutes and 30 seconds this gives 30 + 120 = 150; negative parts pass when the
        ' total is positive, so -10 seconds and 1 minute gives 50.
        Me._splitEverySeconds = splitSec + (60 * splitMin)
    End Sub

    Private Sub autoInsertMinutesTextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles autoInsertMinutesTextBox.TextChanged

    End Sub

    Private Sub autoInsertSecondsTextBox_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles autoInsertSecondsTextBox.TextChanged

    End Sub

    Private Sub cancelBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cancelBtn.Click
        ' Closing here skips AutoInsertSplits, leaving SplitEverySeconds at its previous value,
        ' which is 0 for a new form.
        Me.Close()
    End Sub

    Private Sub autoInsertMinutesTextBox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles autoInsertMinutesTextBox.Validating

        ' Empty text becomes the default minutes, and a parsed value is rewritten as its integer
        ' string, so "007" becomes "7"; e.Cancel is never set, so focus always moves on.
        Dim validatingBox As TextBox = CType(sender, TextBox)
        If validatingBox.Text.Equals(String.Empty) Then
            validatingBox.Text = Me.defaultMin.ToString
        End If
        Try
            validatingBox.Text = Convert.ToInt32(validatingBox.Text).ToString.PadLeft(1, "0"c)
        Catch formatEX As System.FormatException
            MsgBox("Invalid numerical value detected.", MsgBoxStyle.Exclamation, "ElvaRia Video Editor")
            validatingBox.Text = Me.defaultMin.ToString
        Catch ex As Exception
            validatingBox.Text = Me.defaultMin.ToString
        End Try


    End Sub

    Private Sub autoInsertSecondsTextBox_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles autoInsertSecondsTextBox.Validating

        ' Follows the minutes handler but keeps the two-digit form for zero; only the literal text
        ' "0" or "00" gets padded, so "000" becomes "0" and "0" becomes "00".
        Dim validatingBox As TextBox = CType(sender, TextBox)
        If validatingBox.Text.Equals(String.Empty) Then
            If Me.defualtSec = 0 Then
                validatingBox.Text = Me.defualtSec.ToString.PadLeft(2, "0"c)
            Else
                validatingBox.Text = Me.defualtSec.ToString.PadLeft(1, "0"c)
            End If
        Else
            Try
                If validatingBox.Text.Equals("00") Or validatingBox.Text.Equals("0") Then
                    validatingBox.Text = Convert.ToInt32(validatingBox.Text).ToString.PadLeft(2, "0"c)
                Else
                    validatingBox.Text = Convert.ToInt32(validatingBox.Text).ToString.PadLeft(1, "0"c)
                End If
            Catch formatEX As System.FormatException
                MsgBox("Invalid numerical value detected.", MsgBoxStyle.Exclamation, "ElvaRia Video Editor")
                If Me.defualtSec = 0 Then
                    validatingBox.Text = Me.defualtSec.ToString.PadLeft(2, "0"c)
                Else
                    validatingBox.Text = Me.defualtSec.ToString.PadLeft(1, "0"c)
                End If
            Catch ex As Exception
                If Me.defualtSec = 0 Then
                    validatingBox.Text = Me.defualtSec.ToString.PadLeft(2, "0"c)
                Else
                    validatingBox.Text = Me.defualtSec.ToString.PadLeft(1, "0"c)
                End If
            End Try
        End If

    End Sub

End Class
