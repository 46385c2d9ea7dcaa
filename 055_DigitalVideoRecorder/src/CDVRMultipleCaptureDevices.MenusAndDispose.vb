' Builds the form's three context menus (one for an empty edit list, one for items awaiting
' optimisation, and one that cancels an import) and wires each item to a handler on the form. On
' disposal, it releases the designer's component container before the base form's cleanup runs.
Imports System.Threading
Imports ElvaRia.DV.Base
Imports ElvaRia.Components.Configuration
Imports Microsoft.Win32

Imports ElvaRia.Components.CommonFolder

Partial Public Class CDVRMultipleCaptureDevices
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

    Private Sub IniMenuItem()

        emptyEditContextMenu = New ContextMenu
        emptyEditContextMenu.MenuItems.Add("Add an Existing Digital Recording", AddressOf addExistingRecording)
        emptyEditContextMenu.MenuItems.Add("Refresh", AddressOf refreshEditList)
        Me.InitDvdRipperMenu(emptyEditContextMenu)

        optimiseContextMenu = New ContextMenu
    optimiseContextMenu.MenuItems.Add("Add to the Library", AddressOf startOptimiseItem)
    optimiseContextMenu.MenuItems.Add("Remove", AddressOf removeOptimiseItem)

        optimiseContextMenuAbortConversion = New ContextMenu
        optimiseContextMenuAbortConversion.MenuItems.Add("Cancel", AddressOf CancelVideoImportation)
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Designer components are released only on an explicit Dispose call; when disposing is
        ' False, only the base cleanup below runs.
        If disposing Then
            LnLog("CDVRMultipleCaptureDevices.Disposing...")
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If

        ' The base call runs whether or not disposing is true.
        MyBase.Dispose(disposing)

    End Sub

End Class
