' Progress reporting is built around IProgressMonitor, whose Minimum, Maximum and Value describe
' how far a job has gone. ProgressBarMonitor writes these values onto a WinForms ProgressBar, and
' switches to the control's thread when needed. MultiTasksProgressMonitor splits one job into
' consecutive sub-jobs. Each child monitor covers a fraction of the parent's range, and every
' Value set on a child is rescaled into that range and written to the wrapped monitor.
' ProgressMonitorContainer sends each value on to any number of monitors, so one job can drive
' several displays at once.
Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Windows.Forms

''' <summary>
''' Receives the progress of a job: Value runs from Minimum to Maximum.
''' </summary>
Public Interface IProgressMonitor
    Property Minimum() As Integer
    Property Maximum() As Integer
    Property Value() As Integer
End Interface

Public Class ProgressBarMonitor
#Region "Implements IProgressMonitor"

    Implements IProgressMonitor

#End Region

#Region "Constructors"

    ''' <summary>
    ''' The control is required because every property reads or writes it directly, so Nothing fails
    ''' here rather than at the first update.
    ''' </summary>
    Public Sub New(ByVal control As ProgressBar)
        If (control Is Nothing) Then
            Throw New ArgumentNullException("control")
        End If
        _control = control
    End Sub

#End Region

#Region "Properties"

    Public Overloads Property Maximum() As Integer Implements IProgressMonitor.Maximum
        Get
            Return _control.Maximum
        End Get
        Set(ByVal value As Integer)
            ' A write from another thread is sent through Invoke, which waits until the UI thread
            ' has applied the value. Getters read the control without switching threads.
            If (_control.InvokeRequired) Then
                Dim invoker As New PropertyInvoker(AddressOf SetProperty)
                _control.Invoke(invoker, New Object() {"maximum", value})
            Else
                _control.Maximum = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' This is the single target of the Invoke calls from all three setters. The name picks the
    ''' ProgressBar property, and a name other than the three listed changes nothing.
    ''' </summary>
    Private Sub SetProperty(ByVal name As String, ByVal value As Integer)
        Select Case name
            Case "maximum"
                Me._control.Maximum = value
            Case "minimum"
                Me._control.Minimum = value
            Case "value"
                Me._control.Value = value
        End Select
    End Sub
    Private Delegate Sub PropertyInvoker(ByVal name As String, ByVal Value As Integer)
    Public Overloads Property Minimum() As Integer Implements IProgressMonitor.Minimum
        Get
            Return _control.Minimum
        End Get
        Set(ByVal Value As Integer)
            If (_control.InvokeRequired) Then
                Dim invoker As New PropertyInvoker(AddressOf SetProperty)
                _control.Invoke(invoker, New Object() {"minimum", Value})
            Else
                _control.Minimum = Value
            End If
        End Set
    End Property

    Public Overloads Property Value() As Integer Implements IProgressMonitor.Value
        Get
            Return _control.Value
        End Get
        Set(ByVal value As Integer)
            If (_control.InvokeRequired) Then
                Dim invoker As New PropertyInvoker(AddressOf SetProperty)
                _control.Invoke(invoker, New Object() {"value", value})
            Else
                _control.Value = value
            End If
        End Set
    End Property

#End Region

#Region "Data Members"

    Private _control As ProgressBar

#End Region

End Class

Public Class MultiTasksProgressMonitor
    Implements IProgressMonitor, IEnumerable

#Region "Constructors"

    ''' <summary>
    ''' subLengths are fractions of the whole job and must add up to 1.0.
    ''' </summary>
    Public Sub New(ByVal monitor As IProgressMonitor, ByVal subLengths() As Double)
        Initialize(monitor, subLengths, True)
    End Sub

    ''' <summary>
    ''' Builds one child per entry and gives each a StartPoint equal to the sum of the lengths
    ''' before it. For example, {0.5, 0.3, 0.2} gives start points 0, 0.5 and 0.8. The sum is
    ''' checked only after all children are built.
    ''' </summary>
    Private Sub Initialize(ByVal monitor As IProgressMonitor, ByVal subLengths() As Double, ByVal checking As Boolean)
        _owner = monitor

        Dim pos As Double = 0
        _children = Array.CreateInstance(GetType(SubProgressMonitor), subLengths.Length)

        For i As Integer = 0 To subLengths.Length - 1
            Dim child As New SubProgressMonitor(Me, pos, subLengths(i))
            _children(i) = child
            pos += subLengths(i)
        Next

        ' The sum may miss 1.0 by floating-point rounding alone, as 0.6 + 0.3 + 0.1 does.
        If (checking AndAlso Math.Abs(pos - 1.0) > 0.000000001) Then
            Throw New ArgumentException("Summary of subLengths must equal 1.", "subLengths")
        End If

    End Sub

    Public Sub New(ByVal monitor As IProgressMonitor, ByVal count As Integer)
        Dim lengths() As Double = Array.CreateInstance(GetType(Double), count)
        ' The share is rounded to four places and the last child takes the remainder, so the
        ' lengths add up to 1.0 within the tolerance. For a count of 3 the lengths are 0.3333,
        ' 0.3333 and 0.3334.
        Dim average As Double = Math.Round(1.0 / count, 4)

        For i As Integer = 0 To count - 1
            If (i < count - 1) Then
                lengths(i) = average
            Else
                lengths(i) = 1.0 - average * (count - 1)
            End If
        Next

        Initialize(monitor, lengths, True)
    End Sub

#End Region

#Region "Indexer"

    ''' <summary>
    ''' Children are returned as IProgressMonitor. A job reports its part by setting Minimum,
    ''' Maximum and Value on the child at that index.
    ''' </summary>
    Public ReadOnly Property Item(ByVal index As Integer) As IProgressMonitor
        Get
            Return _children(index)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return _children.Length
        End Get
    End Property

#End Region

#Region "IProgressMonitor Implementation"

    ''' <summary>
    ''' The whole job's range and value are those of the wrapped monitor, so OnSubMonitorValueChange
    ''' scales into that monitor's range.
    ''' </summary>
    Public Property Maximum() As Integer Implements IProgressMonitor.Maximum
        Get
            Return _owner.Maximum
        End Get
        Set(ByVal Value As Integer)
            _owner.Maximum = Value
        End Set
    End Property

    Public Property Minimum() As Integer Implements IProgressMonitor.Minimum
        Get
            Return _owner.Minimum
        End Get
        Set(ByVal Value As Integer)
            _owner.Minimum = Value
        End Set
    End Property

    Public Property Value() As Integer Implements IProgressMonitor.Value
        Get
            Return _owner.Value
        End Get
        Set(ByVal Value As Integer)
            _owner.Value = Value
        End Set
    End Property

#End Region

#Region "Private Routines"

    ''' <summary>
    ''' Maps a child's progress into the parent range: the child's completed fraction is placed
    ''' after its StartPoint and scaled by its Length. For example, take a parent range of 0 to 100
    ''' and a child with StartPoint 0.3333 and Length 0.3333 at Value 50 of 0 to 100. The result is
    ''' 33.33 + 16.665 = 49.995, which CInt rounds to 50.
    ''' </summary>
    Private Sub OnSubMonitorValueChange(ByVal monitor As SubProgressMonitor)
        Dim didRunPercent As Double = (monitor.Value - monitor.Minimum) / (monitor.Maximum - monitor.Minimum)
        Dim didPercent As Double = Minimum + (Maximum - Minimum) * monitor.StartPoint
        didPercent += (Maximum - Minimum) * monitor.Length * didRunPercent

        _owner.Value = CInt(didPercent)
    End Sub

#End Region

#Region "IEnumerable Implementation"

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _children.GetEnumerator()
    End Function

#End Region

#Region "Data Members"

    Private _owner As IProgressMonitor
    Private _children() As SubProgressMonitor

#End Region

    ''' <summary>
    ''' One slice of the parent job with its own range, 0 to 100 by default. Its StartPoint and
    ''' Length are fractions of the parent range.
    ''' </summary>
    Private Class SubProgressMonitor
        Implements IProgressMonitor

#Region "Constructors"

        Public Sub New(ByVal owner As MultiTasksProgressMonitor, ByVal startPoint As Double, ByVal length As Double)
            _owner = owner
            Me.StartPoint = startPoint
            Me.Length = length
        End Sub

#End Region

#Region "IProgressMonitor Implementation"

        Public Property Maximum() As Integer Implements IProgressMonitor.Maximum
            Get
                Return _maximum
            End Get
            Set(ByVal Value As Integer)
                _maximum = Value
            End Set
        End Property
        Private _maximum As Integer = 100S

        Public Property Minimum() As Integer Implements IProgressMonitor.Minimum
            Get
                Return _minimum
            End Get
            Set(ByVal Value As Integer)
                _minimum = Value
            End Set
        End Property
        Private _minimum As Integer = 0S

        Public Property Value() As Integer Implements IProgressMonitor.Value
            Get
                Return _value
            End Get
            Set(ByVal Value As Integer)
                ' A value outside the range is clamped rather than rejected. The parent is
                ' notified on every set, even when the stored value does not change.
                If (Value < _minimum) Then
                    _value = _minimum
                ElseIf (Value > Maximum) Then
                    _value = Maximum
                Else
                    _value = Value
                End If
                _owner.OnSubMonitorValueChange(Me)
            End Set
        End Property
        Private _value As Integer = 0S

#End Region

#Region "Data Members"

        ''' <summary>
        ''' Set once by the constructor from Initialize's running sum, and read by
        ''' OnSubMonitorValueChange on every update.
        ''' </summary>
        Public StartPoint As Double
        Public Length As Double

        Private _owner As MultiTasksProgressMonitor

#End Region

    End Class
End Class

''' <summary>
''' Forwards the progress to every monitor added, in the order they were added. Monitors are
''' set by name (late bound), so any object with Minimum, Maximum and Value properties can watch
''' the job, such as CaptureAndConvert's ProgressTimeEvaluator.
''' </summary>
Public Class ProgressMonitorContainer
    Implements IProgressMonitor

    ''' <summary>
    ''' Holds plain objects, so each forwarded assignment is resolved by name at run time. An object
    ''' without that property throws when the property is first set.
    ''' </summary>
    Private _monitors As New ArrayList()
    Private _minimum As Integer = 0
    Private _maximum As Integer = 100
    Private _value As Integer = 0

    ''' <summary>
    ''' A monitor added later receives only later sets, because the current Minimum, Maximum and
    ''' Value are not pushed to it.
    ''' </summary>
    Public Sub AddMoniter(ByVal monitor As Object)
        _monitors.Add(monitor)
    End Sub

    Public Property Minimum() As Integer Implements IProgressMonitor.Minimum
        Get
            Return _minimum
        End Get
        Set(ByVal Value As Integer)
            ' The stored value is updated before forwarding, so the getter returns the latest set
            ' even if a monitor throws partway through the loop.
            _minimum = Value
            For Each monitor As Object In _monitors
                monitor.Minimum = Value
            Next
        End Set
    End Property

    Public Property Maximum() As Integer Implements IProgressMonitor.Maximum
        Get
            Return _maximum
        End Get
        Set(ByVal Value As Integer)
            _maximum = Value
            For Each monitor As Object In _monitors
                monitor.Maximum = Value
            Next
        End Set
    End Property

    Public Property Value() As Integer Implements IProgressMonitor.Value
        Get
            Return _value
        End Get
        Set(ByVal Value As Integer)
            _value = Value
            For Each monitor As Object In _monitors
                monitor.Value = Value
            Next
        End Set
    End Property
End Class
