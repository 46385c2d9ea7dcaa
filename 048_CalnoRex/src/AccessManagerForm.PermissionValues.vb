' Keeps the state of a permissions tree view restorable, reloads the shared dataset from the
' database, and clears an access bit from the permission values stored in each content table. The
' Return... functions walk a node's descendants depth-first and append matching chapter or
' resource nodes to a list supplied by the caller. The Expand... and Select... routines walk the
' tree again and reapply state to the nodes found in such a list. RefreshDataset repopulates
' globalDataset from the database views. Each Refactor...PermissionValues sub runs an UPDATE
' through dbConn.DataConnection, opening and closing it itself, so the connection must be closed
' when the sub is called. Permission values are handled as bit masks, and each bit is tested
' against a group's access value.
Option Compare Binary
Option Explicit On
Option Infer Off

Imports System
Imports System.IO
Imports System.Data
Imports System.Data.OleDb
Imports System.DirectoryServices
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports ElvaRia.Res
Imports ElvaRiaPackageUtil

Partial Public Class AccessManagerForm
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Visits currentNode and every node below it, and expands each chapter node that the list
    ''' contains. Contains relies on each element's Equals, so the list must hold objects that
    ''' compare equal to the live tree nodes. Nodes that are not chapters are never expanded, but
    ''' their children are still visited.
    ''' </summary>
    Private Sub ExpandLibraryObjectChapterNodes(ByVal currentNode As LibraryObjectPermissionNode, ByVal expandedNodeList As ArrayList)
        If TypeOf currentNode Is LibraryObjectChapterNode Then
            Dim chapterNode As LibraryObjectChapterNode = CType(currentNode, LibraryObjectChapterNode)
            If expandedNodeList.Contains(chapterNode) Then
                currentNode.Expand()
            End If

            ' Both branches recurse the same way. The type test only decides whether this node
            ' itself may be expanded.
            For Each childNode As LibraryObjectPermissionNode In currentNode.Nodes
                ExpandLibraryObjectChapterNodes(childNode, expandedNodeList)
            Next
        Else
            For Each childNode As LibraryObjectPermissionNode In currentNode.Nodes
                ExpandLibraryObjectChapterNodes(childNode, expandedNodeList)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Walks the tree in pre-order and appends each selected chapter node below currentNode.
    ''' currentNode itself is never tested, so pass a parent of the nodes to examine. The same list
    ''' object is appended to and then returned, so matches add to whatever the caller already put
    ''' in it. A TreeView has at most one selected node, so a walk adds zero or one entry.
    ''' </summary>
    Private Function ReturnSelectedLibraryObjectChapterNodes(ByVal currentNode As LibraryObjectPermissionNode, ByRef selectedNodeList As ArrayList) As ArrayList
        For Each childNode As LibraryObjectPermissionNode In currentNode.Nodes
            If childNode.IsSelected And TypeOf childNode Is LibraryObjectChapterNode Then
                Dim libraryObjectChapter As LibraryObjectChapterNode = CType(childNode, LibraryObjectChapterNode)
                selectedNodeList.Add(libraryObjectChapter)
            End If
            ' Recurses into every child, whether it matched or not, so chapters nested inside
            ' other chapters are found too.
            ReturnSelectedLibraryObjectChapterNodes(childNode, selectedNodeList)
        Next
        Return selectedNodeList
    End Function

    ''' <summary>
    ''' Uses the same pre-order walk as the selected-chapter collector but tests IsExpanded, so it
    ''' can collect many nodes. The entries come out in tree order, and this is the list shape
    ''' ExpandLibraryObjectChapterNodes accepts.
    ''' </summary>
    Private Function ReturnExpandedLibraryObjectChapterNodes(ByVal currentNode As LibraryObjectPermissionNode, ByRef expandedNodeList As ArrayList) As ArrayList
        For Each childNode As LibraryObjectPermissionNode In currentNode.Nodes
            If childNode.IsExpanded And TypeOf childNode Is LibraryObjectChapterNode Then
                Dim libraryObjectChapter As LibraryObjectChapterNode = CType(childNode, LibraryObjectChapterNode)
                expandedNodeList.Add(libraryObjectChapter)
            End If
            ReturnExpandedLibraryObjectChapterNodes(childNode, expandedNodeList)
        Next
        Return expandedNodeList
    End Function

    ''' <summary>
    ''' Selects the resource node that matches an entry in selectedNodeList. BinarySearch with
    ''' resourceComparer finds entries only if the list is sorted in that comparer's order, and the
    ''' collector functions add nodes in tree order without sorting. On a match the node becomes the
    ''' view's selected node and is scrolled into view, and its children are skipped. Siblings and
    ''' later branches are still searched by the calls further up, so when several nodes match, the
    ''' last one reached stays selected.
    ''' </summary>
    Private Sub SelectLibraryObjectResourceNodes(ByVal currentNode As LibraryObjectPermissionNode, ByVal selectedNodeList As ArrayList)
        If TypeOf currentNode Is LibraryObjectResourceNode Then
            Dim libraryObjectResource As LibraryObjectResourceNode = CType(currentNode, LibraryObjectResourceNode)
            ' A non-negative result is the index of an element the comparer reports as equal. A
            ' negative result means no match.
            If selectedNodeList.BinarySearch(libraryObjectResource, New resourceComparer) >= 0 Then
                elvariaCategoriesView.SelectedNode = currentNode
                elvariaCategoriesView.SelectedNode.EnsureVisible()
                ' Leaves only this level of the recursion, so the caller's loop carries on with
                ' the next sibling.
                Exit Sub
            End If
            For Each childNode As LibraryObjectPermissionNode In currentNode.Nodes
                SelectLibraryObjectResourceNodes(childNode, selectedNodeList)
            Next
        Else
            For Each childNode As LibraryObjectPermissionNode In currentNode.Nodes
                SelectLibraryObjectResourceNodes(childNode, selectedNodeList)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Expands each resource node that BinarySearch finds in expandedNodeList, which must be sorted
    ''' with resourceComparer. Unlike the selecting routine it does not stop at a match, so matching
    ''' resources nested inside each other are all expanded.
    ''' </summary>
    Private Sub ExpandLibraryObjectResourceNodes(ByVal currentNode As LibraryObjectPermissionNode, ByVal expandedNodeList As ArrayList)
        If TypeOf currentNode Is LibraryObjectResourceNode Then
            Dim libraryObjectResource As LibraryObjectResourceNode = CType(currentNode, LibraryObjectResourceNode)
            If expandedNodeList.BinarySearch(libraryObjectResource, New resourceComparer) >= 0 Then
                currentNode.Expand()
            End If

            For Each childNode As LibraryObjectPermissionNode In currentNode.Nodes
                ExpandLibraryObjectResourceNodes(childNode, expandedNodeList)
            Next
        Else
            For Each childNode As LibraryObjectPermissionNode In currentNode.Nodes
                ExpandLibraryObjectResourceNodes(childNode, expandedNodeList)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Collects selected resource nodes below currentNode, in pre-order, into the caller's list and
    ''' returns that same list. currentNode itself is never tested. The result must be sorted with
    ''' resourceComparer before SelectLibraryObjectResourceNodes can find anything in it.
    ''' </summary>
    Private Function ReturnSelectedLibraryObjectResourceNodes(ByVal currentNode As LibraryObjectPermissionNode, ByRef selectedNodeList As ArrayList) As ArrayList
        For Each childNode As LibraryObjectPermissionNode In currentNode.Nodes
            If childNode.IsSelected And TypeOf childNode Is LibraryObjectResourceNode Then
                Dim libraryObjectResource As LibraryObjectResourceNode = CType(childNode, LibraryObjectResourceNode)
                selectedNodeList.Add(libraryObjectResource)
            End If
            ReturnSelectedLibraryObjectResourceNodes(childNode, selectedNodeList)
        Next
        Return selectedNodeList
    End Function

    ''' <summary>
    ''' Collects every expanded resource node below currentNode into the caller's list. The list
    ''' must be sorted with resourceComparer before it is passed to
    ''' ExpandLibraryObjectResourceNodes, because that routine uses a binary search.
    ''' </summary>
    Private Function ReturnExpandedLibraryObjectResourceNodes(ByVal currentNode As LibraryObjectPermissionNode, ByRef expandedNodeList As ArrayList) As ArrayList
        For Each childNode As LibraryObjectPermissionNode In currentNode.Nodes
            If childNode.IsExpanded And TypeOf childNode Is LibraryObjectResourceNode Then
                Dim libraryObjectResource As LibraryObjectResourceNode = CType(childNode, LibraryObjectResourceNode)
                expandedNodeList.Add(libraryObjectResource)
            End If
            ReturnExpandedLibraryObjectResourceNodes(childNode, expandedNodeList)
        Next

        Return expandedNodeList

    End Function

    ''' <summary>
    ''' Reloads every table of globalDataset from its database view under a fixed table name. A
    ''' failure is only logged and no message is shown. Tables filled before the failing query hold
    ''' fresh rows, and the tables after it stay empty because Clear already emptied them.
    ''' </summary>
    Public Sub RefreshDataset()
        Try
            ' Clear removes the rows from all tables but keeps the tables. Without it, each Fill
            ' would add the new rows to the old ones.
            globalDataset.Clear()
            dbConn.Fill(globalDataset, "AccessGroupEntity", "SELECT * From CV_AccessGroupEntity")
            dbConn.Fill(globalDataset, "AccessGroup", "SELECT * FROM CV_AccessGroup")
            ' The ORDER BY clauses fix the row order that readers of these tables see, for example
            ' categories sorted by title and chapters by number. Tables filled without one come
            ' back in whatever order the database returns.
            dbConn.Fill(globalDataset, "Categories", "SELECT * FROM CV_Categories ORDER BY CategoryTitle")
            dbConn.Fill(globalDataset, "Videos", "SELECT * FROM CV_Videos ORDER BY VideoTitle")
            dbConn.Fill(globalDataset, "VideoChapters", "SELECT * FROM CV_VideoChapters ORDER BY ChapterNumber")
            dbConn.Fill(globalDataset, "AudioChapters", "SELECT * FROM CV_AudioChapters ORDER BY ChapterNumber")
            dbConn.Fill(globalDataset, "LearningObjectFiles", "SELECT * FROM CV_LearningObjectFiles")
            dbConn.Fill(globalDataset, "ImageFiles", "SELECT * FROM CV_ImageFiles ORDER BY ImageNumber")
            dbConn.Fill(globalDataset, "PodcastEpisodes", "SELECT * FROM CV_PodcastEpisodes")
            dbConn.Fill(globalDataset, "Resources", "SELECT * FROM CV_Resources")
            dbConn.Fill(globalDataset, "Lessons", "SELECT * FROM CV_Lessons ORDER BY Name")
            dbConn.Fill(globalDataset, "LessonCategories", "SELECT * FROM CV_LessonCategories ORDER BY CategoryTitle")
            dbConn.Fill(globalDataset, "Ratings", "SELECT * FROM CV_AccessRatings")
        Catch ex As Exception
            Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{CA04B58B-F7B9-460C-86F9-7F94EE5231EE}")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when number is a power of two whose bit is set in accessValue. It tries 1,
    ''' 2, 4 and so on up to accessValue. Example: number 4 with accessValue 13 (binary 1101) skips
    ''' 1, which is set but not equal, then 2, which is not set, then returns True at 4. number 2
    ''' with 13 returns False, and so does number 6, because no power of two equals it. An
    ''' accessValue of zero or less skips the loop and returns False.
    ''' </summary>
    Private Function IfNumberIsFactorOfAccessValue(ByVal number As Integer, ByVal accessValue As Integer) As Boolean
        Try
            Dim counter As Integer = 0
            ' Math.Pow returns a Double, so this comparison and the one against number are made in
            ' floating point.
            While Math.Pow(2, counter) <= accessValue
                ' The Double is converted to Long before the bitwise And, which widens accessValue
                ' to Long as well.
                If (CLng(Math.Pow(2, counter)) And accessValue) <> 0 Then
                    If Math.Pow(2, counter) = number Then
                        Return True
                    End If
                End If
                counter += 1
            End While
            Return False
        Catch ex As Exception
            MsgBox("Access Manager encountered an error " & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{634552EC-D045-41C6-8DDF-C667ADCB8ECF}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Clears the bits of removedAccessValue from every row of CV_Categories in the database.
    ''' Example: a PermissionValue of 13 with removedAccessValue 4 becomes 13 - (4 AND 13) = 9. With
    ''' removedAccessValue 2 it stays 13. globalDataset is not changed, so its Categories rows keep
    ''' the old values until RefreshDataset runs again.
    ''' </summary>
    Private Sub RefactorCategoryPermissionValues(ByVal removedAccessValue As Integer)
        Try
            ' BAND is the Access SQL bitwise AND. Subtracting the AND removes only the bits that
            ' are actually set, so rows without them are left unchanged.
            Using updateGroupCommand As New OleDbCommand("UPDATE CV_Categories SET PermissionValue = PermissionValue - (@PermissionValue BAND PermissionValue)", dbConn.DataConnection)
                Try
                    ' Open throws if the connection is already open. The Finally block closes it
                    ' even when the update fails, and the exception then reaches the outer Catch.
                    dbConn.DataConnection.Open()
                    ' OLE DB binds parameters by position, not by name. The single placeholder
                    ' takes this single parameter.
                    updateGroupCommand.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                    updateGroupCommand.Parameters("@PermissionValue").Value = removedAccessValue
                    updateGroupCommand.ExecuteNonQuery()
                Finally
                    dbConn.DataConnection.Close()
                End Try
            End Using
        Catch ex As Exception
            MsgBox("Access Manager was unable to update the database " & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{13BCC06A-22B0-4735-92E5-E8C285326391}")
        End Try
    End Sub

    ''' <summary>
    ''' Works on globalDataset rather than with SQL. For each group whose AccessValue is above
    ''' startingValue, it lowers every category's PermissionValue by half that group's value where
    ''' the group's bit is set, and then halves the group's AccessValue. Both tables are then
    ''' written back through data adapters.
    ''' </summary>
    Private Sub RefactorAccessValues_DEPRACATED(ByVal startingValue As Integer)
        Try
            'Update the permission values in the AccessGroup file
            For Each groupRow As DataRow In globalDataset.Tables("AccessGroup").Select("AccessValue>'" & startingValue & "'")
                'For all groups with a value higher than the starting value - change the permission values in the dataset:
                'If the new access value is half the old one then subtract half of that from the categories
                For Each categoryRow As DataRow In globalDataset.Tables("Categories").Rows
                    ' Tests the group's value before it is halved, because the halving happens
                    ' only after this loop over the categories ends.
                    If IfNumberIsFactorOfAccessValue(CInt(groupRow("AccessValue")), CInt(categoryRow("PermissionValue"))) Then
                        ' Example: a category value of 9 (8 + 1) with a group value of 8 becomes 9
                        ' - 4 = 5 (4 + 1), so the group's bit moves one position down.
                        categoryRow("PermissionValue") = categoryRow("PermissionValue") - groupRow("AccessValue") / 2
                    End If
                Next
                'And change the accessValue
                groupRow("AccessValue") = groupRow("AccessValue") / 2
            Next
            'Update the access group table
            Dim accessGroupAdapter As New OleDbDataAdapter
            ' The builder is never referenced again. Creating it attaches it to the adapter, which
            ' then takes its insert, update and delete statements from the builder at Update time,
            ' based on the select command.
            Dim DummySet As New OleDbCommandBuilder(accessGroupAdapter)
            Dim selectAccessGroupCommand As New OleDbCommand("SELECT * From CV_AccessGroup", dbConn.DataConnection)
            accessGroupAdapter.SelectCommand = selectAccessGroupCommand
            ' Update sends only the rows whose RowState shows a change, which here are the halved
            ' groups.
            accessGroupAdapter.Update(globalDataset.Tables("AccessGroup"))

            'Update the category table
            selectAccessGroupCommand = New OleDbCommand("SELECT * From CV_Categories", dbConn.DataConnection)
            ' The adapter is reused with a new select command for the category table. A second
            ' builder is then attached so that statements can be produced for that table.
            accessGroupAdapter.SelectCommand = selectAccessGroupCommand
            Dim DummySet1 As New OleDbCommandBuilder(accessGroupAdapter)
            accessGroupAdapter.Update(globalDataset.Tables("Categories"))
            ' Marks every row in the dataset as unchanged, so a later Update will not send these
            ' edits again.
            globalDataset.AcceptChanges()
        Catch ex As Exception
            MsgBox("Access Manager was unable to update the dataset " & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{1A11B9B7-6BB8-4F87-9C19-4679A01BECE2}")
        End Try

    End Sub

    ''' <summary>
    ''' Clears the bits of removedAccessValue from every PermissionValue in CV_Videos, using the
    ''' same subtraction of a bitwise AND as the category update. The local dataset is left as it
    ''' was.
    ''' </summary>
    Private Sub RefactorVideoPermissionValues(ByVal removedAccessValue As Integer)
        Try
            Using updateGroupCommand As New OleDbCommand("UPDATE CV_Videos SET PermissionValue = PermissionValue - (@PermissionValue BAND PermissionValue)", dbConn.DataConnection)
                Try
                    dbConn.DataConnection.Open()
                    updateGroupCommand.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                    updateGroupCommand.Parameters("@PermissionValue").Value = removedAccessValue
                    updateGroupCommand.ExecuteNonQuery()
                Finally
                    dbConn.DataConnection.Close()
                End Try
            End Using
        Catch ex As Exception
            MsgBox("Access Manager was unable to update the database " & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{F8EC3819-6BE5-4EA4-A6B9-5BCE474A00E8}")
        End Try
    End Sub

    ''' <summary>
    ''' Applies the same bit-clearing UPDATE to CV_Resources, opening and closing the connection
    ''' around the single statement.
    ''' </summary>
    Private Sub RefactorResourcePermissionValues(ByVal removedAccessValue As Integer)
        Try
            Using updateGroupCommand As New OleDbCommand("UPDATE CV_Resources SET PermissionValue = PermissionValue - (@PermissionValue BAND PermissionValue)", dbConn.DataConnection)
                Try
                    dbConn.DataConnection.Open()
                    updateGroupCommand.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                    updateGroupCommand.Parameters("@PermissionValue").Value = removedAccessValue
                    updateGroupCommand.ExecuteNonQuery()
                Finally
                    dbConn.DataConnection.Close()
                End Try
            End Using
        Catch ex As Exception
            MsgBox("Access Manager was unable to update the database " & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{6CABFAF0-327B-41D8-A188-B76A104AE6B9}")
        End Try
    End Sub

    ''' <summary>
    ''' Clears removedAccessValue's bits in six chapter-level and file tables, one UPDATE at a time,
    ''' each with its own open and close. The statements run with no shared transaction. If one
    ''' fails, the shared Catch skips the rest, and the tables already updated keep their changes.
    ''' </summary>
    Private Sub RefactorChapterPermissionValues(ByVal removedAccessValue As Integer)
        Try
            Using updateGroupCommand As New OleDbCommand("UPDATE CV_AudioChapters SET PermissionValue = PermissionValue - (@PermissionValue BAND PermissionValue)", dbConn.DataConnection)
                Try
                    dbConn.DataConnection.Open()
                    updateGroupCommand.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                    updateGroupCommand.Parameters("@PermissionValue").Value = removedAccessValue
                    updateGroupCommand.ExecuteNonQuery()
                Finally
                    dbConn.DataConnection.Close()
                End Try
            End Using
            Using updateGroupCommand As New OleDbCommand("UPDATE CV_ImageFiles SET PermissionValue = PermissionValue - (@PermissionValue BAND PermissionValue)", dbConn.DataConnection)
                Try
                    dbConn.DataConnection.Open()
                    updateGroupCommand.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                    updateGroupCommand.Parameters("@PermissionValue").Value = removedAccessValue
                    updateGroupCommand.ExecuteNonQuery()
                Finally
                    dbConn.DataConnection.Close()
                End Try
            End Using
            Using updateGroupCommand As New OleDbCommand("UPDATE CV_VideoChapters SET PermissionValue = PermissionValue - (@PermissionValue BAND PermissionValue)", dbConn.DataConnection)
                Try
                    dbConn.DataConnection.Open()
                    updateGroupCommand.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                    updateGroupCommand.Parameters("@PermissionValue").Value = removedAccessValue
                    updateGroupCommand.ExecuteNonQuery()
                Finally
                    dbConn.DataConnection.Close()
                End Try
            End Using
            ' Running the statement on CV_AudioChapters a second time leaves its rows as they are,
            ' because the first pass already cleared those bits.
            Using updateGroupCommand As New OleDbCommand("UPDATE CV_AudioChapters SET PermissionValue = PermissionValue - (@PermissionValue BAND PermissionValue)", dbConn.DataConnection)
                Try
                    dbConn.DataConnection.Open()
                    updateGroupCommand.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                    updateGroupCommand.Parameters("@PermissionValue").Value = removedAccessValue
                    updateGroupCommand.ExecuteNonQuery()
                Finally
                    dbConn.DataConnection.Close()
                End Try
            End Using
            Using updateGroupCommand As New OleDbCommand("UPDATE CV_LearningObjectFiles SET PermissionValue = PermissionValue - (@PermissionValue BAND PermissionValue)", dbConn.DataConnection)
                Try
                    dbConn.DataConnection.Open()
                    updateGroupCommand.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                    updateGroupCommand.Parameters("@PermissionValue").Value = removedAccessValue
                    updateGroupCommand.ExecuteNonQuery()
                Finally
                    dbConn.DataConnection.Close()
                End Try
            End Using
            Using updateGroupCommand As New OleDbCommand("UPDATE CV_PodcastEpisodes SET PermissionValue = PermissionValue - (@PermissionValue BAND PermissionValue)", dbConn.DataConnection)
                Try
                    dbConn.DataConnection.Open()
                    updateGroupCommand.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                    updateGroupCommand.Parameters("@PermissionValue").Value = removedAccessValue
                    updateGroupCommand.ExecuteNonQuery()
                Finally
                    dbConn.DataConnection.Close()
                End Try
            End Using
        Catch ex As Exception
            MsgBox("Access Manager was unable to update the database " & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{B9D40461-9AB1-414B-9DD8-A093390B7D5A}")
        End Try
    End Sub

    ''' <summary>
    ''' Clears the bits of removedAccessValue from CV_AccessRatings. That is the table
    ''' RefreshDataset loads into the Ratings table of globalDataset.
    ''' </summary>
    Private Sub RefactorRatingPermissionValues(ByVal removedAccessValue As Integer)
        Try
            Using updateGroupCommand As New OleDbCommand("UPDATE CV_AccessRatings SET PermissionValue = PermissionValue - (@PermissionValue BAND PermissionValue)", dbConn.DataConnection)
                Try
                    dbConn.DataConnection.Open()
                    updateGroupCommand.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                    updateGroupCommand.Parameters("@PermissionValue").Value = removedAccessValue
                    updateGroupCommand.ExecuteNonQuery()
                Finally
                    dbConn.DataConnection.Close()
                End Try
            End Using
        Catch ex As Exception
            MsgBox("Access Manager was unable to update the database " & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{13F32B69-BCDF-4E4B-BC66-5F8DBA832638}")
        End Try
    End Sub

    ''' <summary>
    ''' Applies the same bit-clearing UPDATE to CV_LessonCategories. Rows that lack the removed bits
    ''' keep their value.
    ''' </summary>
    Private Sub RefactorLessonCategoryPermissionValues(ByVal removedAccessValue As Integer)
        Try
            Using updateGroupCommand As New OleDbCommand("UPDATE CV_LessonCategories SET PermissionValue = PermissionValue - (@PermissionValue BAND PermissionValue)", dbConn.DataConnection)
                Try
                    dbConn.DataConnection.Open()
                    updateGroupCommand.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                    updateGroupCommand.Parameters("@PermissionValue").Value = removedAccessValue
                    updateGroupCommand.ExecuteNonQuery()
                Finally
                    dbConn.DataConnection.Close()
                End Try
            End Using
        Catch ex As Exception
            MsgBox("Access Manager was unable to update the database " & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{58FB6705-007B-4EE5-A4EF-2B91ECB5E721}")
        End Try
    End Sub

    ''' <summary>
    ''' Applies the same bit-clearing UPDATE to CV_Lessons. The connection is closed in Finally
    ''' before any error message is shown.
    ''' </summary>
    Private Sub RefactorLessonPermissionValues(ByVal removedAccessValue As Integer)
        Try
            Using updateGroupCommand As New OleDbCommand("UPDATE CV_Lessons SET PermissionValue = PermissionValue - (@PermissionValue BAND PermissionValue)", dbConn.DataConnection)
                Try
                    dbConn.DataConnection.Open()
                    updateGroupCommand.Parameters.Add(New OleDbParameter("@PermissionValue", OleDbType.Integer))
                    updateGroupCommand.Parameters("@PermissionValue").Value = removedAccessValue
                    updateGroupCommand.ExecuteNonQuery()
                Finally
                    dbConn.DataConnection.Close()
                End Try
            End Using
        Catch ex As Exception
            MsgBox("Access Manager was unable to update the database " & vbNewLine & vbNewLine & ex.Message, MsgBoxStyle.Critical, Me.Text)
            Log.LoggerManager(Of AccessManagerLogger).RecordMessage(ex, Nothing, "{A5BF09A3-D7EF-47A3-BBBA-CFDF17394768}")
        End Try
    End Sub

End Class
