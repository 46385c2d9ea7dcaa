''' <summary>
''' Combines child assertors under a logical condition: a child signals failure by throwing and
''' success by returning, and Assert dispatches on Condition to run the children as AND, OR or NOT.
''' The optional Message, when set, replaces or wraps the children's failure text in the thrown
''' AssertFailedException.
''' </summary>
Public Class CompoundAssertor
    Implements IAssertor


    Private _asserotrs As IAssertor()

    Public Sub New(ByVal assertors As IAssertor())
        Me._asserotrs = assertors.Clone()
    End Sub

    Private _condition As String
    Public Property Condition() As String
        Get
            Return _condition
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_condition, value) Then
                _condition = value
            End If
        End Set
    End Property

    Private _message As String
    Public Property Message() As String
        Get
            Return _message
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_message, value) Then
                _message = value
            End If
        End Set
    End Property

    Public Sub Assert(ByVal context As System.Collections.Hashtable, ByVal services As IServiceProvider) Implements IAssertor.Assert
        ' The match is exact and case-sensitive; any other Condition, including Nothing, matches
        ' no case, so Assert returns and the check counts as passed.
        Select Case Me.Condition
            Case "and"
                Me.AssertAnd(context, services)
            Case "or"
                Me.AssertOr(context, services)
            Case "not"
                Me.AssertNot(context, services)
        End Select
    End Sub

    ''' <summary>
    ''' Runs the children in order and stops at the first one that throws; a set Message wraps that
    ''' exception as the inner one, otherwise the original exception is rethrown.
    ''' </summary>
    Public Sub AssertAnd(ByVal context As System.Collections.Hashtable, ByVal services As IServiceProvider)
        For Each asserotr As IAssertor In _asserotrs
            Try
                asserotr.Assert(context, services)
            Catch ex As Exception
                If Me.Message IsNot Nothing Then
                    Throw New AssertFailedException(Me.Message, ex)
                Else
                    Throw ex
                End If
            End Try
        Next
    End Sub

    Public Sub AssertOr(ByVal context As System.Collections.Hashtable, ByVal services As IServiceProvider)
        Dim message As String = String.Empty

        For Each asserotr As IAssertor In _asserotrs
            Try
                asserotr.Assert(context, services)
            Catch ex As Exception
                ' Failures accumulate one per line, so two failing children with messages A and B
                ' give A, vbCrLf, B, vbCrLf.
                message += ex.Message + vbCrLf
                Continue For
            End Try

            ' Reached only when the child did not throw, so the first passing child ends the OR
            ' with success.
            Return
        Next

        ' Control gets here when every child failed or there are no children, in which case the
        ' collected text is empty; a set Message replaces it.
        If Me.Message IsNot Nothing Then
            message = Me.Message
        End If

        Throw New AssertFailedException(message)
    End Sub

    ''' <summary>
    ''' Passes only when its single child throws; if that child succeeds, it fails with Message,
    ''' which may be Nothing.
    ''' </summary>
    Public Sub AssertNot(ByVal context As System.Collections.Hashtable, ByVal services As IServiceProvider)
        If _asserotrs.Length <> 1 Then
            Throw New AssertFailedException("CompoundAssertor with not condition must has only one child")
        End If

        Try
            _asserotrs(0).Assert(context, services)
        Catch ex As Exception
            Return
        End Try

        Throw New AssertFailedException(Me.Message)
    End Sub
End Class
