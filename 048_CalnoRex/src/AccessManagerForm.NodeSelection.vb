' Pushes permission bit masks down from lesson categories and audience ratings into the database
' tables through OLE DB, and keeps the form's permission tree views in step with the user. Each
' propagation method runs parameterised UPDATE statements on the shared dbConn.DataConnection,
' which must already be open when they are called. Removal ANDs a mask into PermissionValue, and
' granting by rating ORs it in. The tree handlers swap node icons on expand and collapse, and a
' mouse press selects the node under the pointer. The Return functions walk a tree and collect the
' IDs of selected or expanded nodes of one type, and the matching Select and Expand subs take such
' a list and reselect or re-expand the nodes whose IDs it holds.
Imports ElvaRiaPackageUtil
Imports ElvaRiaPackageUtil.Constants
Imports System.Data.OleDb
Imports System.Security.Permissions
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Data
Imports System.DirectoryServices
Imports CalnoRex.LDAP
Imports TreeViewMS
Imports ElvaRia.Res

Partial Public Class AccessManagerForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Clears bits in each direct child category of categoryID by ANDing its PermissionValue with
    ''' permissionvalue, then does the same for the lessons of those children. Only one level is
    ''' reached: grandchild categories, their lessons and the lessons filed directly under
    ''' categoryID are not updated here. For example, a stored value of 7 with a mask of 5 becomes
    ''' 5.
    ''' </summary>
    Private Sub PropagatePermissionsToChildLessonCategoriesRemove(ByVal categoryID As Integer, ByVal permissionvalue As Integer)
        Using cmd As New OleDbCommand("UPDATE CV_LessonCategories SET PermissionValue = PermissionValue BAND @PermissionValue WHERE ParentID = @ID", dbConn.DataConnection)
            ' OleDb binds parameters by position, not by name, so the order of these Add calls
            ' must match the order in which the placeholders appear in the SQL.
            cmd.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
            cmd.Parameters.Add(New OleDbParameter("@ID", OleDbType.Integer))
            cmd.Parameters("@PermissionValue").Value = permissionvalue
            cmd.Parameters("@ID").Value = categoryID
            cmd.ExecuteNonQuery()
        End Using

        'Propagate to the lessons of all the sub categories
        Dim row As DataRow
        ' The child rows come from the in-memory globalDataset, not from the table just updated,
        ' so they reflect the categories as last loaded into the dataset.
        For Each row In globalDataset.Tables("LessonCategories").Select("ParentID = '" & categoryID & "'")
            PropagatePermissionsToChildLessonsRemove(CType(row("ID"), Integer), permissionvalue)
        Next row
    End Sub
    ''' <summary>
    ''' Clears bits in every lesson whose CategoryID equals categoryID, using the same AND-mask rule
    ''' as the category update; it does not look at sub categories.
    ''' </summary>
    Private Sub PropagatePermissionsToChildLessonsRemove(ByVal categoryID As Integer, ByVal permissionvalue As Integer)
        Using cmd As New OleDbCommand("UPDATE CV_Lessons  SET PermissionValue = PermissionValue BAND @PermissionValue WHERE CategoryID = @ID", dbConn.DataConnection)
            cmd.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
            cmd.Parameters.Add(New OleDbParameter("@ID", OleDbType.Integer))
            cmd.Parameters("@PermissionValue").Value = permissionvalue
            cmd.Parameters("@ID").Value = categoryID
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Grants permission bits to every video with the given audience rating and to those videos'
    ''' chapters by ORing permissionValue into PermissionValue. For example, a stored 2 OR 4 gives
    ''' 6, and running it again changes nothing.
    ''' </summary>
    Private Sub PropagateRatingPermission(ByVal ratingString As String, ByVal permissionValue As Integer)
        Dim ratingID As Integer
        ' The rating text maps to a fixed AudienceRatingID from 1 to 7. Any other string, Nothing
        ' included, falls to 0, so only rows stored with rating 0 are then touched.
        Select Case ratingString
            Case "E"
                ratingID = 1
            Case "G"
                ratingID = 2
            Case "PG"
                ratingID = 3
            Case "M"
                ratingID = 4
            Case "MA"
                ratingID = 5
            Case "R"
                ratingID = 6
            Case "Unrated"
                ratingID = 7
            Case Else
                ratingID = 0
        End Select

        ' Failures are traced and shown to the user. If the chapter update succeeds and the video
        ' update fails, nothing rolls the chapter change back.
        Try
            'Propagate to chapters
            Using cmd As New OleDbCommand("UPDATE CV_VideoChapters,CV_Videos SET CV_VideoChapters.PermissionValue = @PermissionValue BOR CV_VideoChapters.PermissionValue WHERE CV_Videos.ID=CV_VideoChapters.VideoID AND CV_Videos.AudienceRatingID=@Rating", dbConn.DataConnection)
                ' The chapter update joins chapters to their video, so the rating filter on
                ' CV_Videos chooses which chapters change. It does not read anything the video
                ' update below writes.
                cmd.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                cmd.Parameters.Add(New OleDbParameter("@Rating", OleDbType.Integer))
                cmd.Parameters("@PermissionValue").Value = permissionValue
                cmd.Parameters("@Rating").Value = ratingID
                cmd.ExecuteNonQuery()
            End Using

            'Propagate to objects
            Using cmd As New OleDbCommand("UPDATE CV_Videos SET PermissionValue = @PermissionValue BOR PermissionValue WHERE AudienceRatingID=@Rating", dbConn.DataConnection)
                ' This applies the same OR to the videos themselves, with the parameters again
                ' added in placeholder order.
                cmd.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                cmd.Parameters.Add(New OleDbParameter("@Rating", OleDbType.Integer))
                cmd.Parameters("@PermissionValue").Value = permissionValue
                cmd.Parameters("@Rating").Value = ratingID
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' The method returns normally after a failure, so callers cannot tell that propagation
            ' stopped partway.
            Trace.WriteLine(ex.Message + ex.StackTrace)
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors PropagateRatingPermission but clears bits: each chapter and video with the rating
    ''' keeps only the bits also set in permissionValue, so a stored 6 AND 4 gives 4. The rating
    ''' mapping must stay identical to the grant method's, or grant and removal would hit different
    ''' rows.
    ''' </summary>
    Private Sub PropagateRatingPermissionRemove(ByVal ratingString As String, ByVal permissionValue As Integer)
        Dim ratingID As Integer
        Select Case ratingString
            Case "E"
                ratingID = 1
            Case "G"
                ratingID = 2
            Case "PG"
                ratingID = 3
            Case "M"
                ratingID = 4
            Case "MA"
                ratingID = 5
            Case "R"
                ratingID = 6
            Case "Unrated"
                ratingID = 7
            Case Else
                ratingID = 0
        End Select

        ' The two statements share no transaction, so a failure in the video update leaves the
        ' chapters already masked while the videos keep their bits.
        Try
            'Propagate to chapters
            Using cmd As New OleDbCommand("UPDATE CV_VideoChapters,CV_Videos SET CV_VideoChapters.PermissionValue = @PermissionValue BAND CV_VideoChapters.PermissionValue WHERE CV_Videos.ID=CV_VideoChapters.VideoID AND CV_Videos.AudienceRatingID=@Rating", dbConn.DataConnection)
                cmd.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                cmd.Parameters.Add(New OleDbParameter("@Rating", OleDbType.Integer))
                cmd.Parameters("@PermissionValue").Value = permissionValue
                cmd.Parameters("@Rating").Value = ratingID
                cmd.ExecuteNonQuery()
            End Using

            'Propagate to objects
            Using cmd As New OleDbCommand("UPDATE CV_Videos SET PermissionValue = @PermissionValue BAND PermissionValue WHERE AudienceRatingID=@Rating", dbConn.DataConnection)
                cmd.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                cmd.Parameters.Add(New OleDbParameter("@Rating", OleDbType.Integer))
                cmd.Parameters("@PermissionValue").Value = permissionValue
                cmd.Parameters("@Rating").Value = ratingID
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Trace.WriteLine(ex.Message + ex.StackTrace)
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Reloads data for the tab just chosen, matching it by its caption text. Renaming a tab's Text
    ''' therefore stops its refresh without any error, and tabs not listed here get no refresh at
    ''' all.
    ''' </summary>
    Private Sub TabControl_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tabControl.SelectedIndexChanged
        ' DoEvents processes pending messages first, so the newly selected tab can paint before
        ' the slower reload runs. It also lets other queued events run inside this handler.
        System.Windows.Forms.Application.DoEvents()
        If tabControl.SelectedTab.Text = "Library Content Access" Then
            RefreshCategoriesTree()
        ElseIf tabControl.SelectedTab.Text = "Lesson Access" Then
            ' The dataset is reloaded before the lesson tree is rebuilt, so the tree is built from
            ' current data.
            RefreshDataset()
            refreshLessonTreeView()
        ElseIf tabControl.SelectedTab.Text = "Video Rating Access" Then
            RefreshDataset()
        ElseIf tabControl.SelectedTab.Text = "LDAP Configuration" Then
            ' The LDAP tab only loads its settings into the form and does not reload the dataset.
            SetProfileVariables()
        End If
    End Sub

    ''' <summary>
    ''' This method has no Handles clause, so it runs only where it is attached with AddHandler.
    ''' Enter then acts like pressing the refresh button, passing the key arguments through as the
    ''' EventArgs.
    ''' </summary>
    Private Sub LdapServerText_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs)
        If e.KeyCode = Keys.Enter Then
            Me.RefreshButton_Click(sender, e)
        End If
    End Sub

    Private Sub elvariaCategoriesView_BeforeCollapse(ByVal sender As Object, ByVal e As TreeViewCancelEventArgs) Handles elvariaCategoriesView.BeforeCollapse
        ' Nodes showing images 4 to 9 keep their own icon, and every other node gets image 3 when
        ' it collapses. BeforeExpand tests the same 4-to-9 set, and the two lists must be kept in
        ' step.
        If Not (e.Node.ImageIndex = 4 Or e.Node.ImageIndex = 5 Or e.Node.ImageIndex = 6 Or e.Node.ImageIndex = 7 Or e.Node.ImageIndex = 8 Or e.Node.ImageIndex = 9) Then
            ' Both image indexes are set so that the icon does not change when the node is also
            ' the selected one.
            e.Node.ImageIndex = 3
            e.Node.SelectedImageIndex = 3
        End If
    End Sub

    Private Sub elvariaCategoriesView_BeforeExpand(ByVal sender As Object, ByVal e As TreeViewCancelEventArgs) Handles elvariaCategoriesView.BeforeExpand
        ' Expanding switches the same non-excluded nodes to image 12, the counterpart of image 3
        ' on collapse.
        If Not (e.Node.ImageIndex = 4 Or e.Node.ImageIndex = 5 Or e.Node.ImageIndex = 6 Or e.Node.ImageIndex = 7 Or e.Node.ImageIndex = 8 Or e.Node.ImageIndex = 9) Then
            e.Node.ImageIndex = 12
            e.Node.SelectedImageIndex = 12
        End If
    End Sub

    Private Sub ElvariaCategoriesView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles elvariaCategoriesView.MouseDown
        ' Selects whatever node lies under the pointer for any mouse button, so a right click acts
        ' on the clicked node. Pressing on empty space gives Nothing and clears the selection.
        Dim mousePosition As TreeNode = elvariaCategoriesView.GetNodeAt(e.X, e.Y)
        elvariaCategoriesView.SelectedNode = mousePosition
    End Sub

    Private Sub ElvaRiaGroupsTreeView_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles elvaRiaGroupsTreeView.KeyDown
        ' Delete removes an access group, forwarding the tree view and the key arguments to
        ' RemoveAccessGroup.
        If e.KeyCode = Keys.Delete Then
            RemoveAccessGroup(sender, e)
        End If
    End Sub

    Private Sub AddNodeToNodes(ByVal nodeCollection As TreeNodeCollection, ByVal insertNode As TreeNode)
        nodeCollection.Add(insertNode)
    End Sub

    ''' <summary>
    ''' Searches depth first and descends only through CategoryNode nodes, so a category under any
    ''' other node type is never reached. A match becomes the selected node and its children are not
    ''' searched. Exit Sub leaves only this call, so the parent's loop goes on, and with several
    ''' matches the last one in depth-first order ends up selected.
    ''' </summary>
    Private Sub SelectCategoryNodes(ByVal currentNode As LibraryObjectPermissionNode, ByVal selectedNodeList As ArrayList)
        If TypeOf currentNode Is CategoryNode Then
            Dim vidNode As CategoryNode = CType(currentNode, CategoryNode)
            ' Contains uses Equals on boxed values, so the list must hold IDs of the same type as
            ' CategoryID.
            If selectedNodeList.Contains(vidNode.CategoryID) Then
                Me.elvariaCategoriesView.SelectedNode = currentNode
                Me.elvariaCategoriesView.SelectedNode.EnsureVisible()
                Exit Sub
            Else
                ' The loop casts every child to LibraryObjectPermissionNode, so a child of any
                ' other TreeNode type throws InvalidCastException.
                For Each node As LibraryObjectPermissionNode In currentNode.Nodes
                    Me.SelectCategoryNodes(node, selectedNodeList)
                Next node
            End If
        End If
    End Sub

    ''' <summary>
    ''' Expands each CategoryNode whose ID is in the list and keeps walking its children either way,
    ''' so nested expanded categories all reopen. Like the select search, it stops at the first node
    ''' that is not a CategoryNode.
    ''' </summary>
    Private Sub ExpandCategoryNodes(ByVal currentNode As LibraryObjectPermissionNode, ByVal expandedNodeList As ArrayList)
        If TypeOf currentNode Is CategoryNode Then
            Dim vidNode As CategoryNode = CType(currentNode, CategoryNode)
            If expandedNodeList.Contains(vidNode.CategoryID) Then
                currentNode.Expand()
            End If
            For Each node As LibraryObjectPermissionNode In currentNode.Nodes
                Me.ExpandCategoryNodes(node, expandedNodeList)
            Next node
        End If
    End Sub

    ''' <summary>
    ''' Collects the IDs of selected CategoryNode descendants of currentNode, not counting
    ''' currentNode itself. The given list is appended to and the same object is returned, so a
    ''' non-empty list keeps its old entries, duplicates included.
    ''' </summary>
    Private Function ReturnSelectedCategoryNodes(ByVal currentNode As LibraryObjectPermissionNode, ByRef selectedNodeList As ArrayList) As ArrayList
        For Each node As LibraryObjectPermissionNode In currentNode.Nodes
            If node.IsSelected And TypeOf node Is CategoryNode Then
                Dim vidNode As CategoryNode = CType(node, CategoryNode)
                selectedNodeList.Add(vidNode.CategoryID)
            End If
            ' Recursion runs for every child, not only category ones, so categories below other
            ' node types are still collected, even though the Select and Expand subs cannot reach
            ' them.
            ReturnSelectedCategoryNodes(node, selectedNodeList)
        Next node
        Return selectedNodeList
    End Function

    ''' <summary>
    ''' Same walk as the selected-category collector, but it records categories whose IsExpanded is
    ''' true. A node left expanded under a collapsed parent is still recorded.
    ''' </summary>
    Private Function ReturnExpandedCategoryNodes(ByVal currentNode As LibraryObjectPermissionNode, ByRef expandedNodeList As ArrayList) As ArrayList
        For Each node As LibraryObjectPermissionNode In currentNode.Nodes
            If node.IsExpanded And TypeOf node Is CategoryNode Then
                Dim vidNode As CategoryNode = CType(node, CategoryNode)
                expandedNodeList.Add(vidNode.CategoryID)
            End If
            ReturnExpandedCategoryNodes(node, expandedNodeList)
        Next node
        Return expandedNodeList
    End Function

    ''' <summary>
    ''' Lesson-tree counterpart of SelectCategoryNodes: it matches LessonCategoryNode by CategoryID
    ''' and selects in LessonTreeView, and descent again stops at any node of another type.
    ''' </summary>
    Private Sub SelectLessonCategoryNodes(ByVal currentNode As LibraryObjectPermissionNode, ByVal selectedNodeList As ArrayList)
        If TypeOf currentNode Is LessonCategoryNode Then
            Dim vidNode As LessonCategoryNode = CType(currentNode, LessonCategoryNode)
            If selectedNodeList.Contains(vidNode.CategoryID) Then
                Me.LessonTreeView.SelectedNode = currentNode
                Me.LessonTreeView.SelectedNode.EnsureVisible()
                Exit Sub
            Else
                For Each node As LibraryObjectPermissionNode In currentNode.Nodes
                    Me.SelectLessonCategoryNodes(node, selectedNodeList)
                Next node
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reopens the listed LessonCategoryNode nodes by CategoryID, walking only through lesson
    ''' category nodes.
    ''' </summary>
    Private Sub ExpandLessonCategoryNodes(ByVal currentNode As LibraryObjectPermissionNode, ByVal expandedNodeList As ArrayList)
        If TypeOf currentNode Is LessonCategoryNode Then
            Dim vidNode As LessonCategoryNode = CType(currentNode, LessonCategoryNode)
            If expandedNodeList.Contains(vidNode.CategoryID) Then
                currentNode.Expand()
            End If
            For Each node As LibraryObjectPermissionNode In currentNode.Nodes
                Me.ExpandLessonCategoryNodes(node, expandedNodeList)
            Next node
        End If
    End Sub

    ''' <summary>
    ''' Gathers the CategoryID of every selected LessonCategoryNode among all descendants into the
    ''' given list and returns that list.
    ''' </summary>
    Private Function ReturnSelectedLessonCategoryNodes(ByVal currentNode As LibraryObjectPermissionNode, ByRef selectedNodeList As ArrayList) As ArrayList
        For Each node As LibraryObjectPermissionNode In currentNode.Nodes
            If node.IsSelected And TypeOf node Is LessonCategoryNode Then
                Dim vidNode As LessonCategoryNode = CType(node, LessonCategoryNode)
                selectedNodeList.Add(vidNode.CategoryID)
            End If
            ReturnSelectedLessonCategoryNodes(node, selectedNodeList)
        Next node
        Return selectedNodeList
    End Function

    ''' <summary>
    ''' Records the CategoryID of every expanded LessonCategoryNode below currentNode, walking
    ''' through children of any type.
    ''' </summary>
    Private Function ReturnExpandedLessonCategoryNodes(ByVal currentNode As LibraryObjectPermissionNode, ByRef expandedNodeList As ArrayList) As ArrayList
        For Each node As LibraryObjectPermissionNode In currentNode.Nodes
            If node.IsExpanded And TypeOf node Is LessonCategoryNode Then
                Dim vidNode As LessonCategoryNode = CType(node, LessonCategoryNode)
                expandedNodeList.Add(vidNode.CategoryID)
            End If
            ReturnExpandedLessonCategoryNodes(node, expandedNodeList)
        Next node
        Return expandedNodeList
    End Function

    ''' <summary>
    ''' Unlike the category searches, this one descends through every node type, so lessons inside
    ''' categories are found starting from a tree root. The children of a matched lesson are
    ''' skipped.
    ''' </summary>
    Private Sub SelectLessonNodes(ByVal currentNode As LibraryObjectPermissionNode, ByVal selectedNodeList As ArrayList)
        If TypeOf currentNode Is LessonNode Then
            Dim vidNode As LessonNode = CType(currentNode, LessonNode)
            ' Matching is by LessonID, so the list must hold lesson IDs, not category IDs.
            If selectedNodeList.Contains(vidNode.LessonID) Then
                Me.LessonTreeView.SelectedNode = currentNode
                Me.LessonTreeView.SelectedNode.EnsureVisible()
                Exit Sub
            Else
                For Each node As LibraryObjectPermissionNode In currentNode.Nodes
                    Me.SelectLessonNodes(node, selectedNodeList)
                Next node
            End If
        Else
            For Each node As LibraryObjectPermissionNode In currentNode.Nodes
                Me.SelectLessonNodes(node, selectedNodeList)
            Next node
        End If
    End Sub

    ''' <summary>
    ''' Expands the listed lessons and walks into all children whatever their type.
    ''' </summary>
    Private Sub ExpandLessonNodes(ByVal currentNode As LibraryObjectPermissionNode, ByVal expandedNodeList As ArrayList)
        If TypeOf currentNode Is LessonNode Then
            Dim vidNode As LessonNode = CType(currentNode, LessonNode)
            If expandedNodeList.Contains(vidNode.LessonID) Then
                currentNode.Expand()
            End If
            For Each node As LibraryObjectPermissionNode In currentNode.Nodes
                Me.ExpandLessonNodes(node, expandedNodeList)
            Next node
        Else
            For Each node As LibraryObjectPermissionNode In currentNode.Nodes
                Me.ExpandLessonNodes(node, expandedNodeList)
            Next node
        End If
    End Sub

    ''' <summary>
    ''' Records the LessonID of each selected LessonNode below currentNode, in depth-first order.
    ''' </summary>
    Private Function ReturnSelectedLessonNodes(ByVal currentNode As LibraryObjectPermissionNode, ByRef selectedNodeList As ArrayList) As ArrayList
        For Each node As LibraryObjectPermissionNode In currentNode.Nodes
            If node.IsSelected And TypeOf node Is LessonNode Then
                Dim vidNode As LessonNode = CType(node, LessonNode)
                selectedNodeList.Add(vidNode.LessonID)
            End If
            ReturnSelectedLessonNodes(node, selectedNodeList)
        Next node
        Return selectedNodeList
    End Function

    Private Function ReturnExpandedLessonNodes(ByVal currentNode As LibraryObjectPermissionNode, ByRef expandedNodeList As ArrayList) As ArrayList
        For Each node As LibraryObjectPermissionNode In currentNode.Nodes
            If node.IsExpanded And TypeOf node Is LessonNode Then
                Dim vidNode As LessonNode = CType(node, LessonNode)
                expandedNodeList.Add(vidNode.LessonID)
            End If
            ReturnExpandedLessonNodes(node, expandedNodeList)
        Next node
        Return expandedNodeList
    End Function

    ''' <summary>
    ''' Keyed by VideoID and searched through every node type in elvariaCategoriesView.
    ''' </summary>
    Private Sub SelectLibraryObjectNodes(ByVal currentNode As LibraryObjectPermissionNode, ByVal selectedNodeList As ArrayList)
        If TypeOf currentNode Is LibraryObjectNode Then
            Dim vidNode As LibraryObjectNode = CType(currentNode, LibraryObjectNode)
            If selectedNodeList.Contains(vidNode.VideoID) Then
                Me.elvariaCategoriesView.SelectedNode = currentNode
                Me.elvariaCategoriesView.SelectedNode.EnsureVisible()
                ' As in the other select searches, leaving here lets the caller's loop keep
                ' searching the siblings, so a later match replaces this selection.
                Exit Sub
            Else
                For Each node As LibraryObjectPermissionNode In currentNode.Nodes
                    Me.SelectLibraryObjectNodes(node, selectedNodeList)
                Next node
            End If
        Else
            For Each node As LibraryObjectPermissionNode In currentNode.Nodes
                Me.SelectLibraryObjectNodes(node, selectedNodeList)
            Next node
        End If
    End Sub

    ''' <summary>
    ''' Expands the listed videos by VideoID and walks into every child, so nodes of any type below
    ''' are searched too.
    ''' </summary>
    Private Sub ExpandLibraryObjectNodes(ByVal currentNode As LibraryObjectPermissionNode, ByVal expandedNodeList As ArrayList)
        If TypeOf currentNode Is LibraryObjectNode Then
            Dim vidNode As LibraryObjectNode = CType(currentNode, LibraryObjectNode)
            If expandedNodeList.Contains(vidNode.VideoID) Then
                currentNode.Expand()
            End If
            For Each node As LibraryObjectPermissionNode In currentNode.Nodes
                Me.ExpandLibraryObjectNodes(node, expandedNodeList)
            Next node
        Else
            For Each node As LibraryObjectPermissionNode In currentNode.Nodes
                Me.ExpandLibraryObjectNodes(node, expandedNodeList)
            Next node
        End If
    End Sub

    ''' <summary>
    ''' Collects the VideoID of each selected LibraryObjectNode descendant, producing a list that
    ''' SelectLibraryObjectNodes can consume.
    ''' </summary>
    Private Function ReturnSelectedLibraryObjectNodes(ByVal currentNode As LibraryObjectPermissionNode, ByRef selectedNodeList As ArrayList) As ArrayList
        For Each node As LibraryObjectPermissionNode In currentNode.Nodes
            If node.IsSelected And TypeOf node Is LibraryObjectNode Then
                Dim vidNode As LibraryObjectNode = CType(node, LibraryObjectNode)
                selectedNodeList.Add(vidNode.VideoID)
            End If
            ReturnSelectedLibraryObjectNodes(node, selectedNodeList)
        Next node
        Return selectedNodeList
    End Function

    Private Function ReturnExpandedLibraryObjectNodes(ByVal currentNode As LibraryObjectPermissionNode, ByRef expandedNodeList As ArrayList) As ArrayList
        For Each node As LibraryObjectPermissionNode In currentNode.Nodes
            If node.IsExpanded And TypeOf node Is LibraryObjectNode Then
                Dim vidNode As LibraryObjectNode = CType(node, LibraryObjectNode)
                expandedNodeList.Add(vidNode.VideoID)
            End If
            ReturnExpandedLibraryObjectNodes(node, expandedNodeList)
        Next node
        Return expandedNodeList
    End Function

    ''' <summary>
    ''' Chapters are found by binary search with chapterComparer instead of Contains, so the list
    ''' must already be sorted by that same comparer; otherwise a chapter that is present can be
    ''' missed. Entries are compared against the chapter node itself by chapterComparer, not against
    ''' a single ID.
    ''' </summary>
    Private Sub SelectLibraryObjectChapterNodes(ByVal currentNode As LibraryObjectPermissionNode, ByVal selectedNodeList As ArrayList)
        If TypeOf currentNode Is LibraryObjectChapterNode Then
            Dim vidNode As LibraryObjectChapterNode = CType(currentNode, LibraryObjectChapterNode)
            ' BinarySearch returns a non-negative index only when the comparer reports equality
            ' for some entry in the list.
            If selectedNodeList.BinarySearch(vidNode, New chapterComparer) >= 0 Then
                Me.elvariaCategoriesView.SelectedNode = currentNode
                Me.elvariaCategoriesView.SelectedNode.EnsureVisible()
                Exit Sub
            Else
                For Each node As LibraryObjectPermissionNode In currentNode.Nodes
                    Me.SelectLibraryObjectChapterNodes(node, selectedNodeList)
                Next node
            End If
        Else
            For Each node As LibraryObjectPermissionNode In currentNode.Nodes
                Me.SelectLibraryObjectChapterNodes(node, selectedNodeList)
            Next node
        End If
    End Sub

End Class
