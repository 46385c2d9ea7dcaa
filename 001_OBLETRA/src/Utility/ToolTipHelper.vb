' Keeps one ToolTip per control name in a shared dictionary and creates each on first lookup, so
' setting, reading and hiding a control's tip all use one instance. Because the key is the Name,
' controls with equal names, including unnamed ones, share a single ToolTip.
Imports System.Windows.Forms

Namespace Utility
    Public Class ToolTipHelper
        ''' <summary>
        ''' Entries are never removed, so each ToolTip lasts for the life of the process.
        ''' </summary>
        Private Shared ReadOnly tooltips As New Dictionary(Of String, ToolTip)
        Public Shared Sub HideToolTip(ByVal control As Control)
            Dim tt As ToolTip = GetControlToolTip(control)
            If Not IsNothing(tt) Then
                tt.Hide(control)
            End If
        End Sub
        Public Shared Sub SetToolTip(ByVal control As Control, ByVal text As String)
            GetControlToolTip(control).SetToolTip(control, text)
        End Sub
        Public Shared Function GetToolTipText(ByVal control As Control) As String
            Dim tt As ToolTip = GetControlToolTip(control)
            If Not IsNothing(tt) Then
                Return tt.GetToolTip(control)
            End If
            Return String.Empty
        End Function
        ''' <summary>
        ''' A miss adds an entry, so hiding or reading the tip of an unseen name also creates a
        ''' ToolTip.
        ''' </summary>
        Private Shared Function GetControlToolTip(ByVal controlName As String) As ToolTip
            If tooltips.ContainsKey(controlName) Then
                Return tooltips(controlName)
            End If
            Dim tooltip As New ToolTip
            tooltips.Add(controlName, tooltip)
            Return tooltip
        End Function
        Private Shared Function GetControlToolTip(ByVal control As Control) As ToolTip
            Return GetControlToolTip(control.Name)
        End Function
    End Class
End Namespace
