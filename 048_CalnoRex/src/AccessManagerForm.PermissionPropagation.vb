' Pushes permission changes made in the access-manager form into the database and down the content
' hierarchy. When items are dropped on the access-denied list, the drop handler subtracts their
' Tag values from the selected tree node's PermissionValue and saves that row. For categories and
' videos it then calls the Remove propagators, which AND the new value into descendant categories,
' videos, chapter-like rows and resources. The add propagators OR a value downward instead, and
' the lesson helpers OR into lesson categories and lessons. Child lists are read from the
' in-memory globalDataset, while writes go straight to the database through dbConn.DataConnection,
' which every propagator expects its caller to have opened.
Imports ElvaRiaPackageUtil.ClkPackage
Imports TreeViewMS
Imports System.DirectoryServices
Imports ElvaRia.Res
Imports ElvaRia.DigitalLibrary.MediaSelect.Database
Partial Public Class AccessManagerForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs when items are dropped on the access-denied list and acts on the selected tree node: a
    ''' category, library object, chapter or resource; any other node type writes nothing. Each
    ''' branch sums the Tags of the items selected in accessAllowedListView and subtracts that sum
    ''' from the node's PermissionValue. For example, a value of 7 with selected Tags 1 and 4 gives
    ''' 7 - 5 = 2, which is saved to the row and then copied onto the node.
    ''' </summary>
    Private Sub AccessDeniedListView_DragDrop(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles accessDeniedListView.DragDrop
        ' Need to update the database accordingly 

        Me.Cursor = Cursors.WaitCursor

        Try
            If (TypeOf elvariaCategoriesView.SelectedNode Is CategoryNode) Then
                'category 
                Dim catNode As CategoryNode = elvariaCategoriesView.SelectedNode

                Dim LItem As New ListViewItem
                Dim permissionsum As Integer = 0
                ' An empty selection gives a sum of 0, so the row is rewritten unchanged, yet for
                ' categories and videos the Remove propagation below still runs with that value.
                For Each LItem In accessAllowedListView.SelectedItems
                    permissionsum = permissionsum + LItem.Tag
                Next
                ' The connection is opened only for this one update and closed in Finally, so a
                ' failed update does not leave it open; the node is changed only after
                ' ExecuteNonQuery returns.
                Using command As OleDb.OleDbCommand = New OleDb.OleDbCommand("UPDATE CV_Categories SET PermissionValue = @PermissionValue WHERE ID = @ID", dbConn.DataConnection)
                    Try
                        dbConn.DataConnection.Open()
                        ' OleDb binds parameters by position, not by name, so they must be added
                        ' in the same order as their placeholders appear in the SQL text.
                        command.Parameters.Add(New OleDb.OleDbParameter("@PermissionValue", OleDb.OleDbType.Integer))
                        command.Parameters.Add(New OleDb.OleDbParameter("@ID", OleDb.OleDbType.Integer))
                        command.Parameters.Item("@PermissionValue").Value = catNode.PermissionValue - permissionsum
                        command.Parameters.Item("@ID").Value = catNode.CategoryID
                        command.ExecuteNonQuery()
                    Finally
                        dbConn.DataConnection.Close()
                    End Try
                End Using
                catNode.PermissionValue = catNode.PermissionValue - permissionsum

                ' Reopened for the whole propagation because the propagators run their commands on
                ' dbConn.DataConnection without opening it themselves.
                Try
                    dbConn.DataConnection.Open()
                    ' Both receive the already reduced value, so descendants are masked with AND
                    ' against what the category now keeps, rather than having the sum subtracted
                    ' from them.
                    PropagatePermissionsToChildCategoriesRemove(catNode.CategoryID, catNode.PermissionValue)
                    PropagatePermissionsFromCategoryToVideosRemove(catNode.CategoryID, catNode.PermissionValue)
                Finally
                    dbConn.DataConnection.Close()
                End Try

            ElseIf (TypeOf elvariaCategoriesView.SelectedNode Is LibraryObjectNode) Then
                Dim vidNode As LibraryObjectNode = elvariaCategoriesView.SelectedNode

                Dim LItem As New ListViewItem
                Dim permissionsum As Integer = 0
                For Each LItem In accessAllowedListView.SelectedItems
                    permissionsum = permissionsum + LItem.Tag
                Next
                ' Same pattern as the category branch, against the object's CV_Videos row.
                Using command As OleDb.OleDbCommand = New OleDb.OleDbCommand("UPDATE CV_Videos SET PermissionValue = @PermissionValue WHERE ID = @ID", dbConn.DataConnection)
                    Try
                        dbConn.DataConnection.Open()
                        command.Parameters.Add(New OleDb.OleDbParameter("@PermissionValue", OleDb.OleDbType.Integer))
                        command.Parameters.Add(New OleDb.OleDbParameter("@ID", OleDb.OleDbType.Integer))
                        command.Parameters.Item("@PermissionValue").Value = vidNode.PermissionValue - permissionsum
                        command.Parameters.Item("@ID").Value = vidNode.VideoID
                        command.ExecuteNonQuery()
                    Finally
                        dbConn.DataConnection.Close()
                    End Try
                End Using
                vidNode.PermissionValue = vidNode.PermissionValue - permissionsum

                Try
                    dbConn.DataConnection.Open()
                    ' ObjectTypeID picks which chapter-like table is masked; resources are matched
                    ' on VideoID whatever the type.
                    PropagatePermissionsFromVideoToChaptersRemove(vidNode.VideoID, vidNode.PermissionValue, vidNode.ObjectTypeID)
                    PropagatePermissionsFromVideoToResourcesRemove(vidNode.VideoID, vidNode.PermissionValue)
                Finally
                    dbConn.DataConnection.Close()

                End Try

            ElseIf (TypeOf elvariaCategoriesView.SelectedNode Is LibraryObjectChapterNode) Then
                Dim chapNode As LibraryObjectChapterNode = elvariaCategoriesView.SelectedNode

                Dim LItem As New ListViewItem
                Dim permissionsum As Integer = 0
                For Each LItem In accessAllowedListView.SelectedItems
                    permissionsum = permissionsum + LItem.Tag
                Next

                Try

                    Dim strTable As String = "CV_VideoChapters"
                    Dim strID As String = "ID"
                    ' Chapter-like rows live in a different table per object type, each with its
                    ' own parent-key column, and podcasts reuse VideoID. An unlisted type keeps
                    ' the defaults, which produces WHERE ID = @VideoID AND ID = @ID.
                    Select Case chapNode.ObjectTypeID
                        Case ObjectType.Video
                            strTable = "CV_VideoChapters"
                            strID = "VideoID"
                        Case ObjectType.Audio
                            strTable = "CV_AudioChapters"
                            strID = "AudioID"
                        Case ObjectType.Image
                            strTable = "CV_ImageFiles"
                            strID = "ImageID"
                        Case ObjectType.LearningObject
                            strTable = "CV_LearningObjectFiles"
                            strID = "LearningObjectID"
                        Case ObjectType.PodCast
                            strTable = "CV_PodcastEpisodes"
                            strID = "VideoID"
                    End Select

                    ' Table and column names are concatenated because SQL parameters cannot stand
                    ' for identifiers; both come only from the literals above. Matching on parent
                    ' ID and chapter ID together targets a single row, and nothing below a chapter
                    ' is propagated.
                    Using command As OleDb.OleDbCommand = New OleDb.OleDbCommand("UPDATE " & strTable & " SET PermissionValue = @PermissionValue WHERE " & strID & " = @VideoID AND ID=@ID", dbConn.DataConnection)
                        Try
                            dbConn.DataConnection.Open()
                            command.Parameters.Add(New OleDb.OleDbParameter("@PermissionValue", OleDb.OleDbType.Integer))
                            command.Parameters.Add(New OleDb.OleDbParameter("@VideoID", OleDb.OleDbType.Integer))
                            command.Parameters.Add(New OleDb.OleDbParameter("@ID", OleDb.OleDbType.Integer))

                            command.Parameters.Item("@PermissionValue").Value = chapNode.PermissionValue - permissionsum
                            command.Parameters.Item("@VideoID").Value = chapNode.ParentVideoID
                            command.Parameters.Item("@ID").Value = chapNode.ChapterID

                            command.ExecuteNonQuery()
                        Finally
                            dbConn.DataConnection.Close()
                        End Try
                    End Using


                Catch ex As Exception
                    ' Traced and then rethrown, so the outer handler reports it and the node value
                    ' below is left unchanged.
                    System.Diagnostics.Trace.WriteLine(ex.Message & ex.StackTrace)
                    Throw
                End Try

                chapNode.PermissionValue = chapNode.PermissionValue - permissionsum

            ElseIf (TypeOf elvariaCategoriesView.SelectedNode Is LibraryObjectResourceNode) Then
                Dim resNode As LibraryObjectResourceNode = elvariaCategoriesView.SelectedNode

                Dim LItem As New ListViewItem
                Dim permissionsum As Integer = 0
                For Each LItem In accessAllowedListView.SelectedItems
                    permissionsum = permissionsum + LItem.Tag
                Next

                ' Resources have no descendants here, so only their own row changes.
                Using command As OleDb.OleDbCommand = New OleDb.OleDbCommand("UPDATE CV_Resources SET PermissionValue = @PermissionValue WHERE ID = @ID", dbConn.DataConnection)
                    Try
                        dbConn.DataConnection.Open()
                        command.Parameters.Add(New OleDb.OleDbParameter("@PermissionValue", OleDb.OleDbType.Integer))
                        command.Parameters.Add(New OleDb.OleDbParameter("@ID", OleDb.OleDbType.Integer))

                        ' CInt converts both node values before use; a value that cannot be
                        ' converted throws, and the outer Catch reports it.
                        command.Parameters.Item("@PermissionValue").Value = CInt(resNode.PermissionValue) - permissionsum
                        command.Parameters.Item("@ID").Value = CInt(resNode.ResourceID)

                        command.ExecuteNonQuery()
                    Finally
                        dbConn.DataConnection.Close()
                    End Try
                End Using

                resNode.PermissionValue = CInt(resNode.PermissionValue) - permissionsum

            End If
        Catch ex As Exception
            ' Any failure in the branches above ends here. Steps that already ran stay in the
            ' database, since no transaction wraps them.
            MsgBox("Access Manager was unable to update the database " & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, Me.Text)
        End Try

        ' everytime we write to the database we need to refresh the treeview in case our view is out of sync with the db
        Try
            ' Runs whether or not the update above succeeded.
            RefreshCategoriesTree()
        Catch ex As Exception
            MsgBox("Access Manager was unable to update the database " & vbCrLf & vbCrLf & ex.Message, MsgBoxStyle.Critical, Me.Text)
            ' Besides the message box, the exception is logged with a fixed identifier string for
            ' this call site.
            ElvaRiaPackageUtil.Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{435E5E2C-9C93-42F0-88D4-A7E53CC5A8DB}")
        End Try

        ' Reached on every path, because both blocks above catch their exceptions.
        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' ORs permissions downward. Each descendant category gets the value passed in Or its own
    ''' stored PermissionValue, recomputed at each level. For example, passing 4 into a child stored
    ''' as 1 writes 5 to that child and passes 5 on to its children and videos. Descendants are
    ''' written depth-first, before the category's own row, which is overwritten, not ORed, with
    ''' permissionvalue. This relies on the ParentID links forming a tree, and stored values come
    ''' from globalDataset rather than the database.
    ''' </summary>
    Private Sub PropagatePermissionsToChildCategories(parentCategoryID As Integer, permissionvalue As Integer)
        ' put the children in an arraylist along with their permissions,
        ' can't modify the dataset if you're looping through the datarows and get an exception
        ' get the db entity ID of all children cats
        Dim childCats As New ArrayList
        For Each childCat As DataRow In globalDataset.Tables("Categories").Select("ParentID ='" & parentCategoryID & "'")
            childCats.Add(New Object() {childCat.Item("ID"), childCat.Item("PermissionValue")})
        Next
        ' recursively call this function on each child 
        For Each childCat In childCats
            ' Only the children's videos are updated here, each with that child's combined value;
            ' the videos directly under parentCategoryID are not.
            PropagatePermissionsToChildCategories(childCat(0), permissionvalue Or childCat(1))
            ' Or on any videos in this cat
            PropagatePermissionsFromCategoryToVideos(childCat(0), permissionvalue Or childCat(1))
        Next
        ' now update the actual database
        Using command As OleDb.OleDbCommand = New OleDb.OleDbCommand("UPDATE CV_Categories SET PermissionValue = @PermissionValue WHERE ID = @ID", dbConn.DataConnection)
            command.Parameters.Add(New OleDb.OleDbParameter("@PermissionValue", OleDb.OleDbType.Integer))
            command.Parameters.Add(New OleDb.OleDbParameter("@ID", OleDb.OleDbType.Integer))
            command.Parameters.Item("@PermissionValue").Value = permissionvalue
            command.Parameters.Item("@ID").Value = parentCategoryID
            ' Needs an open connection supplied by the caller.
            command.ExecuteNonQuery()
        End Using
    End Sub


    ''' <summary>
    ''' Mirror of the add version using And. Each child gets the value passed in And its own stored
    ''' value; for example, 2 And 3 gives 2. Bits the parent lost are therefore cleared all the way
    ''' down, and bits a child lacked stay cleared. The final update rewrites this category's own
    ''' row; when called from the drop handler, that is the value it just saved.
    ''' </summary>
    Private Sub PropagatePermissionsToChildCategoriesRemove(parentCategoryID As Integer, permissionvalue As Integer)

        Dim childCats As New ArrayList
        Dim childCat As DataRow
        Dim childCatEntry As Object
        For Each childCat In globalDataset.Tables("Categories").Select("ParentID = '" & parentCategoryID & "'")
            childCats.Add(New Object() {childCat.Item("ID"), childCat.Item("PermissionValue")})
        Next
        ' recursively call this function on each child 
        For Each childCatEntry In childCats
            PropagatePermissionsToChildCategoriesRemove(childCatEntry(0), permissionvalue And (childCatEntry(1)))
            ' Or on any videos in this cat
            PropagatePermissionsFromCategoryToVideosRemove(childCatEntry(0), permissionvalue And (childCatEntry(1)))
        Next

        Using command As OleDb.OleDbCommand = New OleDb.OleDbCommand("UPDATE CV_Categories SET PermissionValue = @PermissionValue WHERE ID = @ID", dbConn.DataConnection)
            command.Parameters.Add(New OleDb.OleDbParameter("@PermissionValue", OleDb.OleDbType.Integer))
            command.Parameters.Add(New OleDb.OleDbParameter("@ID", OleDb.OleDbType.Integer))
            command.Parameters.Item("@PermissionValue").Value = permissionvalue
            command.Parameters.Item("@ID").Value = parentCategoryID
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' One UPDATE ORs the value into every CV_Videos row with this CategoryID. Then each video in
    ''' the snapshot has its chapters and resources ORed with the same category value, not the
    ''' video's new combined value. ObjectTypeID is carried along so the chapter step can pick its
    ''' table.
    ''' </summary>
    Private Sub PropagatePermissionsFromCategoryToVideos(categoryID As Integer, permissionvalue As Integer)

        Dim childVideoIDs As New ArrayList
        Dim childVideo As DataRow
        ' The snapshot comes from globalDataset, so a video present in the database but not in the
        ' dataset has its own row updated but not its chapters or resources.
        For Each childVideo In globalDataset.Tables("Videos").Select("CategoryID = '" & categoryID & "'")
            childVideoIDs.Add(New Object() {childVideo.Item("ID"), childVideo.Item("PermissionValue"), childVideo.Item("ObjectTypeID")})
        Next

        Using command As OleDb.OleDbCommand = New OleDb.OleDbCommand("UPDATE CV_Videos SET PermissionValue = PermissionValue BOR @PermissionValue WHERE CategoryID = @ID", dbConn.DataConnection)
            command.Parameters.Add(New OleDb.OleDbParameter("@PermissionValue", OleDb.OleDbType.Integer))
            command.Parameters.Add(New OleDb.OleDbParameter("@ID", OleDb.OleDbType.Integer))
            command.Parameters.Item("@PermissionValue").Value = permissionvalue
            command.Parameters.Item("@ID").Value = categoryID
            command.ExecuteNonQuery()
        End Using

        For Each vidID In childVideoIDs

            ' A failure on one video is only traced, so the remaining videos are still updated.
            Try
                PropagatePermissionsFromVideoToChapters(vidID(0), permissionvalue, vidID(2))
                PropagatePermissionsFromVideoToResources(vidID(0), permissionvalue)
            Catch ex As Exception
                System.Diagnostics.Trace.WriteLine(ex.Message & ex.StackTrace)
            End Try
        Next

    End Sub

    ''' <summary>
    ''' AND counterpart of the method above: one UPDATE masks every video in the category, then each
    ''' snapshotted video's chapters and resources are masked with the same value.
    ''' </summary>
    Private Sub PropagatePermissionsFromCategoryToVideosRemove(categoryID As Integer, permissionvalue As Integer)
        Dim childVideoIDs As New ArrayList
        Dim childVideo As DataRow
        For Each childVideo In globalDataset.Tables("Videos").Select("CategoryID = '" & categoryID & "'")
            childVideoIDs.Add(New Object() {childVideo.Item("ID"), childVideo.Item("PermissionValue"), childVideo.Item("ObjectTypeID")})
        Next

        ' BAND keeps only the bits present in both values; for example, a stored 6 BAND 2 leaves
        ' 2.
        Using command As OleDb.OleDbCommand = New OleDb.OleDbCommand("UPDATE CV_Videos SET PermissionValue = PermissionValue BAND @PermissionValue WHERE CategoryID = @ID", dbConn.DataConnection)
            command.Parameters.Add(New OleDb.OleDbParameter("@PermissionValue", OleDb.OleDbType.Integer))
            command.Parameters.Add(New OleDb.OleDbParameter("@ID", OleDb.OleDbType.Integer))
            command.Parameters.Item("@PermissionValue").Value = permissionvalue
            command.Parameters.Item("@ID").Value = categoryID
            command.ExecuteNonQuery()
        End Using

        For Each vidID In childVideoIDs

            Try
                PropagatePermissionsFromVideoToChaptersRemove(vidID(0), permissionvalue, vidID(2))
                PropagatePermissionsFromVideoToResourcesRemove(vidID(0), permissionvalue)
            Catch ex As Exception
                System.Diagnostics.Trace.WriteLine(ex.Message & ex.StackTrace)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' ORs the value into every chapter-like row whose parent-key column equals VideoID, choosing
    ''' the table and column from objectTypeID as the drop handler does. Any exception is traced and
    ''' swallowed, so callers never see it.
    ''' </summary>
    Private Sub PropagatePermissionsFromVideoToChapters(VideoID As Integer, permissionvalue As Integer, objectTypeID As Integer)
        Try
            Dim strTable As String = "CV_VideoChapters"
            Dim strID As String = "ID"
            Select Case objectTypeID
                Case ObjectType.Video
                    strTable = "CV_VideoChapters"
                    strID = "VideoID"
                Case ObjectType.Audio
                    strTable = "CV_AudioChapters"
                    strID = "AudioID"
                Case ObjectType.LearningObject
                    strTable = "CV_LearningObjectFiles"
                    strID = "LearningObjectID"
                Case ObjectType.Image
                    strTable = "CV_ImageFiles"
                    strID = "ImageID"
                Case ObjectType.PodCast
                    strTable = "CV_PodcastEpisodes"
                    strID = "VideoID"
            End Select

            ' An objectTypeID outside the listed cases keeps the defaults, so the update matches
            ' CV_VideoChapters rows whose ID equals VideoID.
            Using command As OleDb.OleDbCommand = New OleDb.OleDbCommand("UPDATE " & strTable & " SET PermissionValue = PermissionValue BOR @PermissionValue WHERE " & strID & " = @ID", dbConn.DataConnection)
                command.Parameters.Add(New OleDb.OleDbParameter("@PermissionValue", OleDb.OleDbType.Integer))
                command.Parameters.Add(New OleDb.OleDbParameter("@ID", OleDb.OleDbType.Integer))
                command.Parameters.Item("@PermissionValue").Value = permissionvalue
                command.Parameters.Item("@ID").Value = VideoID
                command.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message & ex.StackTrace)

        End Try
    End Sub
    ''' <summary>
    ''' AND counterpart of the method above, with the same table choice and the same swallowing of
    ''' errors.
    ''' </summary>
    Private Sub PropagatePermissionsFromVideoToChaptersRemove(VideoID As Integer, permissionvalue As Integer, objectTypeID As Integer)
        Try
            Dim strTable As String = "CV_VideoChapters"
            Dim strID As String = "ID"
            Select Case objectTypeID
                Case ObjectType.Video
                    strTable = "CV_VideoChapters"
                    strID = "VideoID"
                Case ObjectType.Audio
                    strTable = "CV_AudioChapters"
                    strID = "AudioID"
                Case ObjectType.Image
                    strTable = "CV_ImageFiles"
                    strID = "ImageID"
                Case ObjectType.LearningObject
                    strTable = "CV_LearningObjectFiles"
                    strID = "LearningObjectID"
                Case ObjectType.PodCast
                    strTable = "CV_PodcastEpisodes"
                    strID = "VideoID"
            End Select

            Using command As OleDb.OleDbCommand = New OleDb.OleDbCommand("UPDATE " & strTable & " SET PermissionValue = PermissionValue BAND @PermissionValue WHERE " & strID & " = @ID", dbConn.DataConnection)
                command.Parameters.Add(New OleDb.OleDbParameter("@PermissionValue", OleDb.OleDbType.Integer))
                command.Parameters.Add(New OleDb.OleDbParameter("@ID", OleDb.OleDbType.Integer))
                command.Parameters.Item("@PermissionValue").Value = permissionvalue
                command.Parameters.Item("@ID").Value = VideoID
                command.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine(ex.Message & ex.StackTrace)

        End Try
    End Sub
    ''' <summary>
    ''' ORs the value into every resource whose VideoID matches. Unlike the chapter helpers it does
    ''' not catch errors; PropagatePermissionsFromCategoryToVideos catches them per video.
    ''' </summary>
    Private Sub PropagatePermissionsFromVideoToResources(VideoID As Integer, permissionvalue As Integer)
        Using command As OleDb.OleDbCommand = New OleDb.OleDbCommand("UPDATE CV_Resources SET PermissionValue = PermissionValue BOR @PermissionValue WHERE VideoID = @ID", dbConn.DataConnection)
            command.Parameters.Add(New OleDb.OleDbParameter("@PermissionValue", OleDb.OleDbType.Integer))
            command.Parameters.Add(New OleDb.OleDbParameter("@ID", OleDb.OleDbType.Integer))
            command.Parameters.Item("@PermissionValue").Value = permissionvalue
            command.Parameters.Item("@ID").Value = VideoID
            command.ExecuteNonQuery()
        End Using
    End Sub
    ''' <summary>
    ''' AND counterpart of the method above. When called from the drop handler's video branch, its
    ''' errors reach that handler's message box.
    ''' </summary>
    Private Sub PropagatePermissionsFromVideoToResourcesRemove(VideoID As Integer, permissionvalue As Integer)
        Using command As OleDb.OleDbCommand = New OleDb.OleDbCommand("UPDATE CV_Resources SET PermissionValue = PermissionValue BAND @PermissionValue WHERE VideoID = @ID", dbConn.DataConnection)
            command.Parameters.Add(New OleDb.OleDbParameter("@PermissionValue", OleDb.OleDbType.Integer))
            command.Parameters.Add(New OleDb.OleDbParameter("@ID", OleDb.OleDbType.Integer))
            command.Parameters.Item("@PermissionValue").Value = permissionvalue
            command.Parameters.Item("@ID").Value = VideoID
            command.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Goes one level only: it ORs the value into lesson categories whose ParentID is categoryID,
    ''' then into the lessons of each such lesson category found in globalDataset. Lesson categories
    ''' nested deeper are not visited.
    ''' </summary>
    Private Sub PropagatePermissionsToChildLessonCategories(categoryID As Integer, permissionvalue As Integer)

        ' firstly the Lesson Categories under this category are updated

        Using command As OleDb.OleDbCommand = New OleDb.OleDbCommand("UPDATE CV_LessonCategories SET PermissionValue = PermissionValue BOR @PermissionValue WHERE ParentID = @ID", dbConn.DataConnection)
            command.Parameters.Add(New OleDb.OleDbParameter("@PermissionValue", OleDb.OleDbType.Integer))
            command.Parameters.Add(New OleDb.OleDbParameter("@ID", OleDb.OleDbType.Integer))
            command.Parameters.Item("@PermissionValue").Value = permissionvalue
            command.Parameters.Item("@ID").Value = categoryID
            command.ExecuteNonQuery()
        End Using

        ' then all lessons under this category have their permissions updated.
        For Each lessonCat As DataRow In globalDataset.Tables("LessonCategories").Select("ParentID = '" & categoryID & "'")
            PropagatePermissionsToChildLessons(lessonCat.Item("ID"), permissionvalue)
        Next

    End Sub

    ''' <summary>
    ''' categoryID is the ID of a lesson category as passed from the loop above; every lesson whose
    ''' CategoryID matches has the value ORed in, and the connection must already be open.
    ''' </summary>
    Private Sub PropagatePermissionsToChildLessons(categoryID As Integer, permissionvalue As Integer)
        Using command As OleDb.OleDbCommand = New OleDb.OleDbCommand("UPDATE CV_Lessons  SET PermissionValue = PermissionValue BOR @PermissionValue WHERE CategoryID = @ID", dbConn.DataConnection)
            command.Parameters.Add(New OleDb.OleDbParameter("@PermissionValue", OleDb.OleDbType.Integer))
            command.Parameters.Add(New OleDb.OleDbParameter("@ID", OleDb.OleDbType.Integer))
            command.Parameters.Item("@PermissionValue").Value = permissionvalue
            command.Parameters.Item("@ID").Value = categoryID
            command.ExecuteNonQuery()
        End Using
    End Sub

End Class
