' Fills paired allowed and denied list views for a library object, a rating or a lesson, and lets
' the user drag groups from the denied list to the allowed list to grant access. Each group in the
' AccessGroup table has an AccessValue, and an object's PermissionValue is treated as the sum of
' the values of the groups it grants. ReturnAccessibleGroups is given such a sum and returns the
' matching AccessGroup rows. Dropping on the allowed list adds the selected denied groups' values
' to the selected node's PermissionValue, writes the new sum to the matching table and updates the
' node. For categories and videos the value is then passed down to their children, and for the
' root category it is also stored in the registry. The categories tree is reloaded last.
Imports System.Data.OleDb
Imports ElvaRiaPackageUtil
Imports Microsoft.Win32
Partial Public Class AccessManagerForm
    Inherits System.Windows.Forms.Form

#Region "Update Access Lists"
    ''' <summary>
    ''' Shows the groups that can and cannot reach the node selected in elvariaCategoriesView. Any
    ''' failure, including a selection that is not a LibraryObjectPermissionNode or no selection at
    ''' all, lands in the Catch and is reported rather than thrown.
    ''' </summary>
    Private Sub RefreshAccessLists()
        Try
            accessAllowedListView.Items.Clear()
            accessDeniedListView.Items.Clear()
            Dim libraryNode As LibraryObjectPermissionNode = CType(elvariaCategoriesView.SelectedNode, LibraryObjectPermissionNode)
            Dim totalPermissionValue As Integer = 0
            ' Adds up every group's AccessValue to get the value that grants all groups. For
            ' example, groups worth 1, 2 and 4 give 7. A DBNull AccessValue would throw here.
            For Each r As DataRow In Me.globalDataset.Tables("AccessGroup").Rows
                totalPermissionValue += r.Item("AccessValue")
            Next
            If TypeOf libraryNode Is CategoryNode Then
                If CType(libraryNode.Parent, CategoryNode) Is Nothing Then
                    Dim rootAdTreeNode As CategoryNode = New CategoryNode(0, "My Library", 0)
                End If

            End If
            'retrieve the permission value for the selected library object and add it to the list
            Dim allowedList As ArrayList = ReturnAccessibleGroups(CType(libraryNode.PermissionValue, Integer))

            For c As Integer = 0 To allowedList.Count - 1
                Dim li As New ListViewItem
                Dim rw As DataRow = CType(allowedList.Item(c), DataRow)
                li.Text = CType(rw.Item("AccessGroupName"), String)
                li.Tag = rw.Item("AccessValue")
                li.ImageIndex = 3
                accessAllowedListView.Items.Add(li)
            Next
            'populate the right hand side with accessible groups: i.e. the difference between the total permission value of "administrator" minus permission value for current node
            Dim deniedList As ArrayList = ReturnAccessibleGroups(CInt(totalPermissionValue - CType(libraryNode.PermissionValue, Double)))
            For c As Integer = 0 To deniedList.Count - 1
                Dim li As New ListViewItem
                Dim rw As DataRow = CType(deniedList.Item(c), DataRow)
                li.Text = CType(rw.Item("AccessGroupName"), String)
                li.Tag = rw.Item("AccessValue")
                li.ImageIndex = 3
                accessDeniedListView.Items.Add(li)
            Next
        Catch ex As Exception
            ' The GUID passed to the logger marks which catch site recorded the error.
            MsgBox("Access Manager encountered an error accessing the dataset" & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Text)

            ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{F0AF6107-0E68-434C-92E4-7C690201A58D}")
        End Try


    End Sub

    ''' <summary>
    ''' Unlike the library lists, a rating's Tag holds the sum of the groups it denies. The allowed
    ''' list is therefore built from the total minus the Tag, and the denied list from the Tag
    ''' itself.
    ''' </summary>
    Private Sub RefreshRatingAccessLists()
        Try
            videoRatingAccessAllowedListView.Items.Clear()
            videoRatingAccessDeniedListView.Items.Clear()
            ' The lists are cleared only once before this loop. If several ratings are selected,
            ' the groups of each are appended one after another.
            For Each li As ListViewItem In ratingListView.SelectedItems
                Dim ratingAdmin As Integer = 0
                For Each r As DataRow In Me.globalDataset.Tables("AccessGroup").Rows
                    ratingAdmin += r.Item("AccessValue")
                Next


                ' With groups worth 1, 2 and 4 and a rating Tag of 4, the allowed groups come from
                ' 3 and the denied groups from 4.
                Dim allowedList As ArrayList = ReturnAccessibleGroups(CType(ratingAdmin - li.Tag, Integer))
                For c As Integer = 0 To allowedList.Count - 1
                    Dim lii As New ListViewItem
                    Dim rw As DataRow = CType(allowedList.Item(c), DataRow)
                    lii.Text = CType(rw.Item("AccessGroupName"), String)
                    lii.Tag = rw.Item("AccessValue")
                    lii.ImageIndex = 3
                    videoRatingAccessAllowedListView.Items.Add(lii)
                Next

                Dim deniedList As ArrayList = ReturnAccessibleGroups(CInt(li.Tag))
                For c As Integer = 0 To deniedList.Count - 1
                    Dim lii As New ListViewItem
                    Dim rw As DataRow = CType(deniedList.Item(c), DataRow)
                    lii.Text = CType(rw.Item("AccessGroupName"), String)
                    lii.Tag = rw.Item("AccessValue")
                    lii.ImageIndex = 3
                    videoRatingAccessDeniedListView.Items.Add(lii)
                Next


            Next
        Catch ex As Exception
            MsgBox("Access Manager encountered an error accessing the dataset" & vbNewLine & vbNewLine & ex.Message & ex.StackTrace, MsgBoxStyle.Critical, Text)
            ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{845A6A36-CAD3-4F7B-AEEE-1667E35CC5F8}")
        End Try


    End Sub
    ''' <summary>
    ''' Follows the same scheme as RefreshAccessLists, but reads the node selected in LessonTreeView
    ''' and fills the lesson list views.
    ''' </summary>
    Private Sub RefreshLessonAccessLists()
        Try
            lessonAccessAllowedListView.Items.Clear()
            lessonAccessDeniedListView.Items.Clear()
            Dim libraryNode As LibraryObjectPermissionNode = CType(LessonTreeView.SelectedNode, LibraryObjectPermissionNode)
            Dim totalPermissionValue As Integer = 0
            For Each r As DataRow In Me.globalDataset.Tables("AccessGroup").Rows
                totalPermissionValue += r.Item("AccessValue")
            Next
            If TypeOf libraryNode Is LessonCategoryNode Then
                If CType(libraryNode.Parent, LessonCategoryNode) Is Nothing Then
                    Dim rootAdTreeNode As LessonCategoryNode = New LessonCategoryNode(0, 0, "ElvaRia Lessons", 0)
                End If

            End If
            'retrieve the permission value for the selected library object and add it to the list
            Dim allowedList As ArrayList = ReturnAccessibleGroups(CType(libraryNode.PermissionValue, Integer))

            For c As Integer = 0 To allowedList.Count - 1
                Dim li As New ListViewItem
                Dim rw As DataRow = CType(allowedList.Item(c), DataRow)
                li.Text = CType(rw.Item("AccessGroupName"), String)
                li.Tag = rw.Item("AccessValue")
                li.ImageIndex = 3
                lessonAccessAllowedListView.Items.Add(li)
            Next
            'populate the right hand side with accessible groups: i.e. the difference between the total permission value of "administrator" minus permission value for current node
            Dim deniedList As ArrayList = ReturnAccessibleGroups(CInt(totalPermissionValue - CType(libraryNode.PermissionValue, Double)))
            For c As Integer = 0 To deniedList.Count - 1
                Dim li As New ListViewItem
                Dim rw As DataRow = CType(deniedList.Item(c), DataRow)
                li.Text = CType(rw.Item("AccessGroupName"), String)
                li.Tag = rw.Item("AccessValue")
                li.ImageIndex = 3
                lessonAccessDeniedListView.Items.Add(li)
            Next
        Catch ex As Exception
            MsgBox("Access Manager encountered an error accessing the dataset" & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Text)
            ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{2AD15598-9241-4D67-A559-336B9D4F6B1B}")
        End Try

    End Sub
#End Region
#Region "Drag - Drop"
    ''' <summary>
    ''' Wraps the dragged item under the ListViewItem type name. The DragOver handlers look up that
    ''' same format string to recognise it.
    ''' </summary>
    Private Sub AccessAllowedListView_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles accessAllowedListView.ItemDrag
        Try
            Dim draggedItem As System.Windows.Forms.ListViewItem = CType(e.Item, ListViewItem)
            Dim DragDropData As New DataObject("System.Windows.Forms.ListViewItem", draggedItem)
            DoDragDrop(DragDropData, DragDropEffects.Move)
        Catch ex As Exception
            ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{729918D2-1A6E-4080-9DA3-C46BE22ADB9A}")
        End Try
    End Sub

    Private Sub AccessDeniedListView_ItemDrag(ByVal sender As Object, ByVal e As System.Windows.Forms.ItemDragEventArgs) Handles accessDeniedListView.ItemDrag
        Try
            Dim DraggedItem As System.Windows.Forms.ListViewItem = CType(e.Item, ListViewItem)
            Dim DragDropData As New DataObject("System.Windows.Forms.ListViewItem", DraggedItem)
            DoDragDrop(DragDropData, DragDropEffects.Move)
        Catch ex As Exception
            ' Errors from this drag are written only to the trace output, not to the package
            ' logger.
            Trace.WriteLine(ex.Message & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' A drop is accepted only for items that come from the denied list. Otherwise e.Effect keeps
    ''' its default and the drop is refused.
    ''' </summary>
    Private Sub AccessAllowedListView_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles accessAllowedListView.DragOver
        Dim draggedItem As ListViewItem = TryCast(e.Data.GetData("System.Windows.Forms.ListViewItem"), ListViewItem)
        If draggedItem IsNot Nothing AndAlso draggedItem.ListView IsNot Nothing AndAlso draggedItem.ListView.Name = "accessDeniedListView" Then
            e.Effect = DragDropEffects.All
        End If
    End Sub

    ''' <summary>
    ''' This is the mirror check: only items dragged from the allowed list may be dropped on the
    ''' denied list.
    ''' </summary>
    Private Sub AccessDeniedListView_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles accessDeniedListView.DragOver
        Dim draggedItem As ListViewItem = TryCast(e.Data.GetData("System.Windows.Forms.ListViewItem"), ListViewItem)
        If draggedItem IsNot Nothing AndAlso draggedItem.ListView IsNot Nothing AndAlso draggedItem.ListView.Name = "accessAllowedListView" Then
            e.Effect = DragDropEffects.All
        End If
    End Sub

    ''' <summary>
    ''' Grants the selected denied groups to whichever node type is selected, then reloads the tree.
    ''' The wait cursor is reset at the end because both Try blocks catch their errors.
    ''' </summary>
    Private Sub AccessAllowedListView_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles accessAllowedListView.DragDrop
        Me.Cursor = Cursors.WaitCursor
        Try
            If TypeOf (elvariaCategoriesView.SelectedNode) Is CategoryNode Then
                Dim catNode As CategoryNode = CType(elvariaCategoriesView.SelectedNode, CategoryNode)
                Dim li As New ListViewItem
                Dim permissionVal As Integer = 0
                ' The sum comes from every item selected in the denied list, not only the item
                ' carried in the drag data.
                For Each li In Me.accessDeniedListView.SelectedItems
                    permissionVal += li.Tag
                Next
                ' The shared connection is opened for this one command and closed in Finally, so
                ' the later Open calls on the same connection do not find it already open.
                Using connection As New OleDbCommand("UPDATE CV_Categories SET PermissionValue = @PermissionValue WHERE ID = @ID", dbConn.DataConnection)
                    Try
                        dbConn.DataConnection.Open()
                        ' OleDb binds parameters by position rather than by name, so they must be
                        ' added in the order the placeholders appear in the SQL.
                        connection.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                        connection.Parameters.Add(New OleDbParameter("@ID", OleDbType.Integer))
                        ' If the node holds "5" and a selected group worth 2 is dropped, the row
                        ' is written as 7.
                        connection.Parameters("@PermissionValue").Value = permissionVal + CDbl(catNode.PermissionValue)
                        connection.Parameters("@ID").Value = catNode.CategoryID
                        connection.ExecuteNonQuery()
                    Finally
                        dbConn.DataConnection.Close()
                    End Try
                End Using
                ' The node is updated only after the database write succeeds. If ExecuteNonQuery
                ' throws, control jumps to the outer Catch and the node keeps its old value.
                catNode.PermissionValue = CType(permissionVal + CDbl(catNode.PermissionValue), String)

                Try
                    ' Both propagation calls run while the shared connection is open, and it is
                    ' closed afterwards even if either call throws.
                    dbConn.DataConnection.Open()
                    'propagate the permission value from root to child categories
                    PropagatePermissionsToChildCategories(catNode.CategoryID, CType(catNode.PermissionValue, Integer))
                    PropagatePermissionsFromCategoryToVideos(catNode.CategoryID, CType(catNode.PermissionValue, Integer))
                Finally
                    dbConn.DataConnection.Close()
                End Try

                'update registy with the new root permission value
                If catNode.CategoryID = 0 Then
                    ' Category ID 0 is the root, whose value is also written under HKLM. Writing
                    ' there needs write access. If the key is missing, OpenSubKey returns Nothing
                    ' and SetValue throws, which is logged here instead of being shown to the
                    ' user.
                    Dim elvaria_registry As Microsoft.Win32.RegistryKey = Nothing
                    Try
                        elvaria_registry = Registry.LocalMachine.OpenSubKey("Software\Elvaria\ElvaRia Library", True)

                        Dim rootPermissionValue As String = catNode.PermissionValue

                        elvaria_registry.SetValue("LDAP_RootPermissionValue", rootPermissionValue)

                    Catch ex As Exception

                        ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{9DECE372-2240-44E3-AE05-9C10737B7709}")

                    Finally
                        If elvaria_registry IsNot Nothing Then elvaria_registry.Close()
                    End Try

                End If
            ElseIf TypeOf (elvariaCategoriesView.SelectedNode) Is LibraryObjectNode Then
                ' Updates a single video row. The new value is then passed to the video's
                ' chapters, typed by its ObjectTypeID, and to its resources.
                Dim videoNode As LibraryObjectNode = CType(elvariaCategoriesView.SelectedNode, LibraryObjectNode)
                Dim li As New ListViewItem
                Dim permissionVal As Integer = 0
                For Each li In Me.accessDeniedListView.SelectedItems
                    permissionVal += li.Tag
                Next
                Using connection As New OleDbCommand("UPDATE CV_Videos SET PermissionValue = @PermissionValue WHERE ID = @ID", dbConn.DataConnection)
                    Try
                        dbConn.DataConnection.Open()
                        connection.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                        connection.Parameters.Add(New OleDbParameter("@ID", OleDbType.Integer))
                        connection.Parameters("@PermissionValue").Value = permissionVal + CType(videoNode.PermissionValue, Double)
                        connection.Parameters("@ID").Value = videoNode.VideoID

                        connection.ExecuteNonQuery()
                    Finally
                        dbConn.DataConnection.Close()
                    End Try
                End Using

                videoNode.PermissionValue = CType(permissionVal + CDbl(videoNode.PermissionValue), String)
                Dim db As Database = dbConn

                Try
                    db.DataConnection.Open()
                    PropagatePermissionsFromVideoToChapters(CType(videoNode.VideoID, Integer), CInt(videoNode.PermissionValue), CInt(videoNode.ObjectTypeID))
                    PropagatePermissionsFromVideoToResources(CType(videoNode.VideoID, Integer), CInt(videoNode.PermissionValue))
                Finally
                    db.DataConnection.Close()
                End Try

            ElseIf TypeOf (elvariaCategoriesView.SelectedNode) Is LibraryObjectChapterNode Then
                ' Chapter-level nodes cover several media types, and each type keeps its rows in
                ' its own table with its own parent key column.
                Dim chapterNode As LibraryObjectChapterNode = CType(elvariaCategoriesView.SelectedNode, LibraryObjectChapterNode)
                Dim li As New ListViewItem
                Dim permissionVal As Integer = 0
                For Each li In Me.accessDeniedListView.SelectedItems
                    permissionVal += li.Tag
                Next

                Try
                    Dim tableName As String = "CV_VideoChapters"
                    Dim keyName As String = "ID"
                    ' ObjectTypeID is compared with the enum values converted to strings. If no
                    ' case matches, the defaults CV_VideoChapters and ID are used.
                    Select Case chapterNode.ObjectTypeID
                        Case CType(ElvaRiaPackageUtil.ClkPackage.ObjectType.Video, String)
                            tableName = "CV_VideoChapters"
                            keyName = "VideoID"
                        Case CType(ElvaRiaPackageUtil.ClkPackage.ObjectType.Audio, String)
                            tableName = "CV_AudioChapters"
                            keyName = "AudioID"
                        Case CType(ElvaRiaPackageUtil.ClkPackage.ObjectType.Image, String)
                            tableName = "CV_ImageFiles"
                            keyName = "ImageID"
                        Case CType(ElvaRiaPackageUtil.ClkPackage.ObjectType.LearningObject, String)
                            tableName = "CV_LearningObjectFiles"
                            keyName = "LearningObjectID"
                        Case CType(ElvaRiaPackageUtil.ClkPackage.ObjectType.Podcast, String)
                            tableName = "CV_PodcastEpisodes"
                            keyName = "VideoID"

                    End Select

                    ' The table and column names come only from the literals chosen above. For an
                    ' Audio chapter the statement reads UPDATE CV_AudioChapters ... WHERE AudioID
                    ' = @VideoID AND ID=@ID.
                    Using connection As New OleDbCommand("UPDATE " & tableName & " SET PermissionValue = @PermissionValue WHERE " & keyName & " = @VideoID AND ID=@ID", dbConn.DataConnection)
                        Try
                            dbConn.DataConnection.Open()
                            ' The parameters are added in the order the placeholders appear in the
                            ' SQL, since OleDb binds them by position.
                            connection.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                            connection.Parameters.Add(New OleDbParameter("@VideoID", OleDbType.Integer))
                            connection.Parameters.Add(New OleDbParameter("@ID", OleDbType.Integer))
                            connection.Parameters("@PermissionValue").Value = permissionVal + CType(chapterNode.PermissionValue, Double)
                            connection.Parameters("@VideoID").Value = chapterNode.ParentVideoID
                            connection.Parameters("@ID").Value = chapterNode.ChapterID
                            connection.ExecuteNonQuery()
                        Finally
                            dbConn.DataConnection.Close()
                        End Try
                    End Using

                Catch ex As Exception
                    ' The error is rethrown so that the outer Catch reports it to the user. The
                    ' chapter node's value then stays unchanged.
                    Trace.WriteLine(ex.Message & ex.StackTrace)
                    Throw
                End Try


                chapterNode.PermissionValue = CType(permissionVal + CDbl(chapterNode.PermissionValue), String)
            ElseIf TypeOf (elvariaCategoriesView.SelectedNode) Is LibraryObjectResourceNode Then
                Dim resourceNode As LibraryObjectResourceNode = CType(elvariaCategoriesView.SelectedNode, LibraryObjectResourceNode)
                Dim li As New ListViewItem
                Dim permissionVal As Integer = 0
                For Each li In Me.accessDeniedListView.SelectedItems
                    permissionVal += li.Tag
                Next
                ' A resource row is updated by its own ID, and nothing is propagated from it.
                Using connection As New OleDbCommand("UPDATE CV_Resources SET PermissionValue = @PermissionValue WHERE ID = @ID", dbConn.DataConnection)
                    Try
                        dbConn.DataConnection.Open()
                        connection.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                        connection.Parameters.Add(New OleDbParameter("@ID", OleDbType.Integer))
                        ' The resource value is converted with Integer conversions rather than
                        ' Double ones.
                        connection.Parameters("@PermissionValue").Value = permissionVal + CType(resourceNode.PermissionValue, Integer)
                        connection.Parameters("@ID").Value = CType(resourceNode.ResourceID, Integer)
                        connection.ExecuteNonQuery()
                    Finally
                        dbConn.DataConnection.Close()
                    End Try
                End Using
                resourceNode.PermissionValue = CType(permissionVal + CInt(resourceNode.PermissionValue), String)
            End If
        Catch ex As Exception
            ' Any failure in the branches above ends here. Nodes updated before the failure keep
            ' their new values.
            MsgBox("Access Manager was unable to update the database " & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Text)
            Trace.WriteLine(ex.Message & ex.StackTrace)
        End Try
        Try
            ' The tree is reloaded even after a failed update, and in its own Try, so a reload
            ' error is reported separately from an update error.
            RefreshCategoriesTree()
        Catch ex As Exception
            MsgBox("Access Manager was unable to update the database " & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Text)
            ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{C9291DA0-AC0E-4AD2-83A0-3426DA0D8E35}")
        End Try

        Me.Cursor = Cursors.Default


    End Sub

#End Region
End Class
