Option Strict On
Option Explicit On
Option Infer Off

Namespace LibrarySyncTree
''' <summary>
''' Plain TreeView subclass. WndProc and both double-click overrides only forward to the base, so
''' behaviour matches TreeView.
''' </summary>
Friend Class LibraryTreeViewBase
    Inherits System.Windows.Forms.TreeView

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)
    End Sub

    Protected Overrides Sub OnNodeMouseDoubleClick(ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs)
        MyBase.OnNodeMouseDoubleClick(e)
    End Sub

    Protected Overrides Sub OnMouseDoubleClick(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDoubleClick(e)


    End Sub

End Class
End Namespace
