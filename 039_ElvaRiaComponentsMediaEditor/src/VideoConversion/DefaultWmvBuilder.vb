' Builds a WMV converter from a conversion context: it builds a convert graph, wraps it in a
' SimpleGraphVideoConverter and sets the graph's WMV profile from context values. Graph_Completed
' cleans up after a graph finishes by deleting the profile file and its ".temp" sibling.
Option Strict On
Option Explicit On


Imports System.ComponentModel.Design

Imports CaptureAndConvert

Namespace VideoConversion
    Public Class DefaultWmvBuilder
        Implements IVideoConverterBuilder

        Private _events As Hashtable = New Hashtable
        Public Function CreateConverter(ByVal context As ConversionContext) As IVideoConverter Implements IVideoConverterBuilder.CreateConverter
            ' Strategy is masked as a flag set, so a combined strategy that includes the WMV bit
            ' passes; any other strategy yields Nothing.
            If (context.Strategy And ConversionStrategy.WMV) <> ConversionStrategy.WMV Then
                Return Nothing
            End If

            ' The graph is built with a WMV container from the context's split points, segments,
            ' first source file and target directory.
            Dim elem As CaptureAndConvert.Graphs.ConvertGraph = GraphCreator.CreateConvertGraph(context.ApplicationSource, VideoContainerType.WMV, context.SplitPoints, context.UseFrame, context.EnabledSegments, context.GetFirstSourceFile, context.TargetDirectory)
            Dim convert As New SimpleGraphVideoConverter(elem)
            ' Profile precedence: a "Profile" file path first, then a positive "WMProfile" number,
            ' then the fixed HD profile for RemoteStudio, then the chosen or server profile.
            Dim profile As String = context.GetValue(Of String)("Profile")

            If String.IsNullOrEmpty(profile) = True Then
                Dim wmprofile As Integer = context.GetValue(Of Integer)("WMProfile")

                ' Zero or a negative value counts as unset.
                If wmprofile > 0 Then
                    ' CType does not check that the number matches a defined WMVProfiles member.
                    elem.WMProfile = CType(wmprofile, WMVProfiles)
                ElseIf context.ApplicationSource = ApplicationSource.RemoteStudio Then
                    elem.WMProfile = WMVProfiles.WMVProfile_HD_VC1_5_Mbps
                Else
                    Dim currentprofile As ProfileManager.Profiles

                    ' A missing "ProfileValue" reads as an empty Nullable, which selects the
                    ' server configuration.
                    If context.GetValue(Of Nullable(Of ProfileManager.Profiles))("ProfileValue").HasValue = False Then
                        currentprofile = ProfileManager.Configuration.ServerProfile
                    Else
                        ' The same key is read a second time, now as a plain enum value.
                        currentprofile = context.GetValue(Of ProfileManager.Profiles)("ProfileValue")
                    End If

                    ' Profiles other than these three leave elem.WMProfile as the graph created
                    ' it.
                    Select Case currentprofile
                        Case ProfileManager.Profiles.Profile100
                            elem.WMProfile = WMVProfiles.WMVProfile_MBR_VC1_1_Mbps
                        Case ProfileManager.Profiles.Profile200
                            elem.WMProfile = WMVProfiles.WMVProfile_MBR_VC1_750_Kbps
                        Case ProfileManager.Profiles.Profile300
                            elem.WMProfile = WMVProfiles.WMVProfile_MBR_VC1_300_Kbps
                    End Select
                End If
            Else
                ' A profile file wins outright, and no numeric or server profile is applied.
                elem.WmvProfileFile = profile
            End If

            Return convert
        End Function

        Private Sub Graph_Completed(ByVal sender As Object, ByVal e As EventArgs)
            ' DirectCast throws InvalidCastException if the sender is any other type.
            Dim converter As SimpleGraphVideoConverter = DirectCast(sender, SimpleGraphVideoConverter)

            ' Deletes the sibling with a "temp" extension, so "hd.prx" gives "hd.temp".
            ' File.Delete does not fail when that file is absent.
            IO.File.Delete(IO.Path.ChangeExtension(converter.Graph.WmvProfileFile, "temp"))
            IO.File.Delete(converter.Graph.WmvProfileFile)
        End Sub
    End Class
End Namespace
