' Routes one-line job status text to one or more displays. StatusBarServiceContainer passes each
' SetStatus call to every service added, in the order they were added. LabelStatusBarService
' writes the text into a WinForms Label, optionally through a format string, and switches to the
' label's thread when called from another thread.
Imports System
Imports System.Collections
Imports System.ComponentModel.Design
Imports System.Windows.Forms

''' <summary>
''' Shows a one-line status of a running job.
''' </summary>
Public Interface IStatusBarService
	Sub SetStatus(ByVal status As String)
End Interface

''' <summary>
''' A status bar service that passes each status on to the services added to it.
''' </summary>
Public Interface IStatusBarServiceContainer
	Inherits IStatusBarService

	Sub Add(ByVal service As IStatusBarService)
	Sub Remove(ByVal service As IStatusBarService)
End Interface

Public Class StatusBarServiceContainer
	Implements IStatusBarServiceContainer

#Region "Constructors"

	Public Sub New()
		_services = New ArrayList()
	End Sub

#End Region

#Region "Implements IStatusBarServiceContainer"

	Public Sub SetStatus(ByVal status As String) Implements IStatusBarService.SetStatus
		For Each service As IStatusBarService In _services
			service.SetStatus(status)
		Next
	End Sub

	Public Sub Add(ByVal service As IStatusBarService) Implements IStatusBarServiceContainer.Add
		' Duplicates are kept, so a service added twice gets each status twice. ArrayList.Remove
		' takes out only the first occurrence.
		_services.Add(service)
	End Sub

	Public Sub Remove(ByVal service As IStatusBarService) Implements IStatusBarServiceContainer.Remove
		_services.Remove(service)
	End Sub

#End Region

#Region "Data Members"

	Private _services As ArrayList

#End Region

End Class

Public Class LabelStatusBarService
	Implements IStatusBarService

#Region "Constructors"

	Public Sub New(ByVal label As Label)
		If (label Is Nothing) Then
			Throw New ArgumentNullException("label")
		End If
		_label = label
	End Sub

#End Region

#Region "Implements IStatusBarService"

	''' <summary>
	''' When called from another thread, the method runs itself again on the label's thread through
	''' Invoke, so the formatting and the Text write happen there, once.
	''' </summary>
	Public Overridable Sub SetStatus(ByVal status As String) Implements IStatusBarService.SetStatus
		If (_label.InvokeRequired) Then
			Dim invoker As New SetStatusInvoker(AddressOf SetStatus)
			_label.Invoke(invoker, New Object() {status})
		Else
			If (Not String.IsNullOrEmpty(MessageFormat)) Then
				status = String.Format(MessageFormat, status)
			End If
			_label.Text = status
		End If
	End Sub
	Private Delegate Sub SetStatusInvoker(ByVal value As String)

	''' <summary>
	''' A composite format with {0} for the status: "Step: {0}" turns "Copying" into "Step:
	''' Copying". Nothing or an empty string shows the status unchanged.
	''' </summary>
	Public Property MessageFormat() As String
		Get
			Return _messageFormat
		End Get
		Set(ByVal Value As String)
			_messageFormat = Value
		End Set
	End Property
	Private _messageFormat As String

#End Region

#Region "Data Members"

	Private _label As Label

#End Region

End Class
