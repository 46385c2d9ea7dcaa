Namespace VideoConversion

    ''' <summary>
    ''' Wrap <see cref="System.Exception"/> into <see cref="EventArgs"/>
    ''' </summary>
    ''' <remarks></remarks>
    Public Class EventArgWrapper
        Inherits EventArgs
        ''' <summary>
        ''' Wrapped exception
        ''' </summary>
        ''' <remarks></remarks>
        Public ex As Exception

        ''' <summary>
        ''' Create new <see cref="EventArgs"/> instance.
        ''' </summary>
        ''' <param name="exe"></param>
        ''' <remarks></remarks>
        Public Sub New(ByVal exe As Exception)
            ' Carries the exception behind a FatalError event so handlers can read it from ex. The
            ' reference is stored exactly as passed in.
            Me.ex = exe
        End Sub
    End Class

End Namespace
