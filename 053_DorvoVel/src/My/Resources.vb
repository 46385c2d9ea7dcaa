' Written for the build: the project's My.Resources (Resources.resx, InfoPanelImages.resx) was missing.
' PreferenceInfo is the preference tree read by frmPreference; the images are blank placeholders.
Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module Resources
        Friend ReadOnly Property PreferenceInfo() As String
            Get
                Return "<?xml version=""1.0"" encoding=""utf-8""?>" &
                    "<PreferenceInfo>" &
                    "<PreferenceOption><ID>{5B0E6C1A-7F43-4D2E-9E1B-0C53D0A7F001}</ID><Name>Player</Name><Description>Player options</Description></PreferenceOption>" &
                    "<PreferenceOption><ID>{466E807D-092E-48e5-BCC6-92E2CBC15E76}</ID><ParentID>{5B0E6C1A-7F43-4D2E-9E1B-0C53D0A7F001}</ParentID><Name>Navigation</Name><Description>Navigation speed and accuracy</Description></PreferenceOption>" &
                    "<PreferenceOption><ID>{3AF24797-713F-45bf-A8F8-46969437934D}</ID><ParentID>{5B0E6C1A-7F43-4D2E-9E1B-0C53D0A7F001}</ParentID><Name>Playback</Name><Description>Playback speed and pitch</Description></PreferenceOption>" &
                    "<PreferenceOption><ID>{8E798F49-5A70-4f63-9BEC-9D01DFD861B2}</ID><ParentID>{5B0E6C1A-7F43-4D2E-9E1B-0C53D0A7F001}</ParentID><Name>Input Delay</Name><Description>Typing delay</Description></PreferenceOption>" &
                    "</PreferenceInfo>"
            End Get
        End Property
    End Module

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module InfoPanelImages
        Friend ReadOnly Property background() As System.Drawing.Bitmap
            Get
                Return New System.Drawing.Bitmap(1, 1)
            End Get
        End Property

        Friend ReadOnly Property information_small() As System.Drawing.Bitmap
            Get
                Return New System.Drawing.Bitmap(16, 16)
            End Get
        End Property
    End Module

End Namespace
