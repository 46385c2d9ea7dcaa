' Composite control that pairs a track list (TrackList) with a trace box (TraceBox), both of which
' share the MaxCount and TracksSource forwarded from this control's setters. Selecting a row in
' the list shows that track's trace in the box. Configure passes child XML elements on to each
' part.
Imports System.ComponentModel

Partial Public Class TrackView

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

#Region "Column Headers Bounding"
    <Editor(GetType(TrackColumnHeaderCollectionEditor), GetType(System.Drawing.Design.UITypeEditor)), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)> _
    Public ReadOnly Property Columns() As System.Windows.Forms.ListView.ColumnHeaderCollection
        Get
            ' Returns the list's own collection, so columns edited in the designer are serialized
            ' as content of this control.
            Return TrackList.Columns
        End Get
    End Property
#End Region

#Region "Limitation Properties"
    Private _maxCount As Integer = 100
    <DefaultValue(100)> _
    Public Property MaxCount As Integer
        Get
            Return _maxCount
        End Get
        Set(ByVal Value As Integer)
            If Not Object.Equals(_maxCount, Value) Then
                _maxCount = Value
                ' The children receive the new limit only on a real change, so they keep their own
                ' default of 100 until it is set.
                TrackList.MaxCount = Value
                TraceBox.MaxCount = Value
            End If

        End Set
    End Property

#End Region

#Region "Tracks Source"
    Private _tracksSource As TracksSource = Nothing
    <DefaultValue(CStr(Nothing)), TypeConverter(GetType(TracksSourceConverter))> _
    Public Property TracksSource() As TracksSource
        Get
            Return _tracksSource
        End Get
        Set(ByVal Value As TracksSource)
            If Not Object.Equals(_tracksSource, Value) Then
                _tracksSource = Value
                ' Each child subscribes to the source's events itself; this control only stores
                ' the reference.
                TrackList.TracksSource = Value
                TraceBox.TracksSource = Value
            End If
        End Set
    End Property
#End Region

#Region "Events Handlers"
    Private Sub TrackList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TrackList.SelectedIndexChanged
        Dim id As Guid = Guid.Empty
        If TrackList.SelectedIndices.Count > 0 Then
            ' Each row's Tag holds its ITrackListener; with no selection Guid.Empty is passed,
            ' which clears the trace box.
            id = CType(TrackList.SelectedItems(0).Tag, ITrackListener).ID
        End If
        TraceBox.SelectedId = id
    End Sub
#End Region

#Region "Configure Function"
    Public Sub Configure(ByVal element As Xml.XmlElement)
        If element IsNot Nothing Then
            If element.HasAttribute("maxCount") Then
                MaxCount = Int32.Parse(element.GetAttribute("maxCount"))
            End If
            ' A missing listView or traceBox child is skipped, leaving that part as it was;
            ' maxCount is applied before them, so a child's own maxCount attribute wins.
            Dim listViewNode As Xml.XmlElement = CType(element.SelectSingleNode("listView"), Xml.XmlElement)
            If listViewNode IsNot Nothing Then
                TrackList.Configure(listViewNode)
            End If
            Dim textBoxNode As Xml.XmlElement = CType(element.SelectSingleNode("traceBox"), Xml.XmlElement)
            If textBoxNode IsNot Nothing Then
                TraceBox.Configure(textBoxNode)
            End If
        End If
    End Sub
#End Region

End Class
