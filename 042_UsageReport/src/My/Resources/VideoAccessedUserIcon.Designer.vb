Namespace My.Resources

    ''' <summary>
    ''' The state images of the accessed-record lists (open and closed box), from
    ''' VideoAccessedUserIcon.resx.
    ''' </summary>
    Friend Class VideoAccessedUserIcon

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("UsageReport.VideoAccessedUserIcon", GetType(VideoAccessedUserIcon).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Shared ReadOnly Property OpenBox() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("OpenBox"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend Shared ReadOnly Property CloseBox() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("CloseBox"), System.Drawing.Bitmap)
            End Get
        End Property
    End Class
End Namespace
