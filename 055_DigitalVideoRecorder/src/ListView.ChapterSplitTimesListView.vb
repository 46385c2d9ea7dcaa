''' <summary>
''' List view whose next item check is cancelled when the preceding mouse press was more than 20
''' pixels from the left edge. Otherwise a check goes through when at most one item is selected, or
''' when boxticked is set.
''' </summary>
Public Class ChapterSplitTimesListView
    Inherits ListView
    Private m_bIsFromDoubleClick As Boolean = False
    Private boxticked As Boolean = False

    Protected Overrides Sub OnItemCheck(ByVal ice As ItemCheckEventArgs)
        If m_bIsFromDoubleClick Then
            ice.NewValue = ice.CurrentValue
            m_bIsFromDoubleClick = False
            boxticked = False
        ElseIf SelectedItems.Count <= 1 Then
            MyBase.OnItemCheck(ice)
        Else
            If boxticked = False Then
                ice.NewValue = ice.CurrentValue
            Else
                MyBase.OnItemCheck(ice)
            End If
        End If
    End Sub


    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        If e.X > 20 Then
            boxticked = True
            m_bIsFromDoubleClick = True
        Else
            m_bIsFromDoubleClick = False
            boxticked = False
            MyBase.OnMouseDown(e)
        End If
    End Sub
End Class
