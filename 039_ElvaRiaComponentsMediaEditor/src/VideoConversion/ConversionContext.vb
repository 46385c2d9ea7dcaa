' Holds the options for one conversion as a name-keyed property bag that the converter builders
' and converters read. Each typed property reads and writes one key through GetValue and SetValue,
' so a value set by name and the same value set by property are one entry. Keys compare
' case-insensitively. An absent key yields the property's stated default, or the type's default
' when none is given.
Option Strict On
Option Explicit On

Imports CaptureAndConvert
Imports System.Collections.Generic

Namespace VideoConversion
    Public Class ConversionContext
        ''' <summary>
        ''' OrdinalIgnoreCase makes "splitpoints" and "SplitPoints" name one entry.
        ''' </summary>
        Private _params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        <CLSCompliant(False)>
        Public Property ApplicationSource As ApplicationSource
            Get
                Return GetValue(Of ApplicationSource)("ApplicationSource", ApplicationSource.ActionCam)
            End Get
            Set(ByVal value As ApplicationSource)
                SetValue("ApplicationSource", value)
            End Set
        End Property


        Public Property SplitPoints As Long()
            Get
                ' With no stored value, the array properties return Nothing, not an empty array.
                Return GetValue(Of Long())("SplitPoints")
            End Get
            Set(ByVal value As Long())
                SetValue("SplitPoints", value)
            End Set
        End Property

        Public Property UseFrame As Boolean
            Get
                Return GetValue("UseFrame", False)
            End Get
            Set(ByVal value As Boolean)
                SetValue("UseFrame", value)
            End Set
        End Property

        Public Property EnabledSegments As Boolean()
            Get
                Return GetValue(Of Boolean())("EnabledSegments")
            End Get
            Set(ByVal value As Boolean())
                SetValue("EnabledSegments", value)
            End Set
        End Property

        Public Property Captions As String()
            Get
                Return GetValue(Of String())("Captions")
            End Get
            Set(ByVal value As String())
                SetValue("Captions", value)
            End Set
        End Property

        Public Property VirtualChapters As String()
            Get
                Return GetValue(Of String())("VirtualChapters")
            End Get
            Set(ByVal value As String())
                SetValue("VirtualChapters", value)
            End Set
        End Property
        Public Property SourceFileNames As String()
            Get
                Return GetValue(Of String())("SourceFileNames")
            End Get
            Set(ByVal value As String())
                SetValue("SourceFileNames", value)
            End Set
        End Property

        Public Function GetFirstSourceFile() As String
            ' Throws if SourceFileNames is Nothing or empty. The builders call this first, so
            ' source files must be set before building.
            Return SourceFileNames(0)
        End Function

        Public Property TargetDirectory As String
            Get
                Return GetValue(Of String)("TargetDirectory")
            End Get
            Set(ByVal value As String)
                SetValue("TargetDirectory", value)
            End Set
        End Property

        Public Property Strategy As ConversionStrategy
            Get
                ' The builders test Strategy bit by bit with And, so strategies can be combined.
                ' An unset strategy reads as Avi.
                Return GetValue(Of ConversionStrategy)("Strategy", ConversionStrategy.Avi)
            End Get
            Set(ByVal value As ConversionStrategy)
                SetValue("Strategy", value)
            End Set
        End Property

        <CLSCompliant(False)>
        Public Property H264Encoder As H264Encoder
            Get
                Return GetValue(Of H264Encoder)("H264Encoder", H264Encoder.DefaultAVC)
            End Get
            Set(ByVal value As H264Encoder)
                SetValue("H264Encoder", value)
            End Set
        End Property

        <CLSCompliant(False)>
        Public Property AVCProfile As MP4Profiles
            Get
                ' The value is stored under the key "MP4Profile", not the property name, so code
                ' using GetValue or SetValue must use that key.
                Return GetValue(Of MP4Profiles)("MP4Profile", MP4Profiles.MP4Profile_H264_IPOD_960x640_896k_2Chan)
            End Get
            Set(ByVal value As MP4Profiles)
                SetValue("MP4Profile", value)
            End Set
        End Property

        Public Property IndexPath As String
            Get
                Return GetValue(Of String)("IndexPath")
            End Get
            Set(ByVal value As String)
                SetValue("IndexPath", value)
            End Set
        End Property

        Public Property DecodeSubtitle As Boolean
            Get
                ' There is no explicit default, so an unset value reads as False.
                Return GetValue(Of Boolean)("DecodeSubtitle")
            End Get
            Set(ByVal value As Boolean)
                SetValue("DecodeSubtitle", value)
            End Set
        End Property

        Public Function GetValue(Of T)(ByVal name As String) As T
            ' CType(Nothing, T) is T's default value: Nothing for reference types, zero or False
            ' for value types.
            Return GetValue(name, CType(Nothing, T))
        End Function

        Public Function GetValue(Of T)(ByVal name As String, ByVal [default] As T) As T
            Dim result As Object = Nothing

            ' The default applies only when the key is absent. A key stored with Nothing returns
            ' Nothing converted to T, not the default.
            If Not _params.TryGetValue(name, result) Then
                result = [default]
            End If

            ' A stored value of another type must be convertible to T, or the cast throws.
            Return CType(result, T)
        End Function

        Public Sub SetValue(ByVal name As String, ByVal value As Object)
            ' The indexer adds or replaces, so setting a key twice keeps the last value.
            _params(name) = value
        End Sub
    End Class

End Namespace
