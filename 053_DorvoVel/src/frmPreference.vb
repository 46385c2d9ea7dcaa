''' <summary>
''' Hosts a preferences dialog. On load it parses an embedded XML resource into a typed
''' PreferenceInfo dataset and builds a tree of option nodes, each tagged with its row ID. Selecting
''' a node first looks for an option panel with that ID already in the right-hand container. If
''' there is none, it creates one for the three recognised IDs, gives it the form's current player
''' and text controller, and stacks it in the container. The owner assigns both references through
''' the controller interfaces this form implements. Panels get them only when they are created, so
''' the references must be set before any panel is first opened.
''' </summary>
Friend Class frmPreference
    Implements ICvPlayerController
    Implements ICvTextController

#Region "Constant"
    Friend Const PREFERENCE_OPTION_ID As String = "{8DA4E4B0-6A54-42b3-BEFF-F1B7CFD6B2EB}"
#End Region

#Region "Member or Data Variable"
    '*** Player Control Variable ***
    Private cntPlayer As PlayerControl.CvPlayer

    '*** Text Control Variable ***
    Private ctrlText As TextControl.CvTextControl
#End Region

#Region "Property Implementation"
    '*** Player Controler Property ***
    Friend Property MainPlayer As PlayerControl.CvPlayer Implements ICvPlayerController.MainPlayer
        Get
            'Return the value of the variable.
            Return Me.cntPlayer
        End Get
        Set(value As PlayerControl.CvPlayer)
            'Assign value to the variable.
            Me.ConnectToPlayer(value)
        End Set
    End Property

    '*** Text Controller Property ***
    Public Property TextController As TextControl.CvTextControl Implements ICvTextController.TextController
        Get
            'Return the value holded by the variable.
            Return Me.ctrlText
        End Get
        Set(value As TextControl.CvTextControl)
            'Assign value to the variable.
            Me.ctrlText = value
        End Set
    End Property
#End Region

#Region "Event Handler"
    ''' <summary>
    ''' The tree is filled only here; option panels are not built at load but lazily, the first time
    ''' their node is selected.
    ''' </summary>
    Private Sub frmPreference_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        '*** Initialize Tree View ***
        Me.InitializeTreeView()
    End Sub

    ''' <summary>
    ''' Only this form's player field is cleared. The text controller reference is kept, and panels
    ''' created earlier are not told to disconnect.
    ''' </summary>
    Private Sub frmPreference_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        '*** Disconnect from Player ***
        Me.DisconnectFromPlayer()
    End Sub

    Private Sub tvPreferenceOptions_AfterSelect(sender As System.Object, e As System.Windows.Forms.TreeViewEventArgs) Handles tvPreferenceOptions.AfterSelect
        Try
            ' The node Tag holds the row ID set in AddTreeNodes. For a node with no Tag, CStr
            ' yields Nothing, which ActivateOptionPanel ignores.
            Me.ActivateOptionPanel(CStr(e.Node.Tag))
        Catch ex As Exception
            '*** Log Message ***
            CvLog.RecordMessage(ex, "Error occurred while selected tree node.", "{A0564BD9-90BC-4235-9400-278E0C18F2B5}")
        End Try
    End Sub

    Private Sub btnResetAll_Click(sender As System.Object, e As System.EventArgs) Handles btnResetAll.Click
        ' The dialog defaults to No, so pressing Enter keeps the settings. Both resets go through
        ' this form's references, so a missing player or text controller throws inside this Try
        ' and is logged. If the playback reset throws, the text reset is skipped.
        Try
            '*** Confirm Resetting to default profiles ***
            If (MessageBox.Show("Do you want to reset all of the settings to default?", My.Application.Info.Title, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = System.Windows.Forms.DialogResult.Yes) Then
                '*** Reset Playback Speed ***
                Me.cntPlayer.PlaybackControl.Reset()

                '*** Reset Input Delay ***
                Me.ctrlText.Reset()
            End If
        Catch ex As Exception
            '*** Log Message ***
            CvLog.RecordMessage(ex, "Error occurred while trying to reset all of the user settings.", "{E66A82E4-E3E9-4ac9-A17D-C86308C10235}")
        End Try
    End Sub

    Private Sub btnClose_Click(sender As System.Object, e As System.EventArgs) Handles btnClose.Click
        '*** Close the form ***
        Me.Close()
    End Sub
#End Region

#Region "Functional Sub"

#Region "Form"
    ''' <summary>
    ''' The resource string is encoded to UTF-8 bytes and wrapped in a memory stream so ReadXml can
    ''' parse it. The tree nodes copy the Name, ID and Description they need, so the dataset and
    ''' stream can be disposed in Finally as soon as the tree is built.
    ''' </summary>
    Private Sub InitializeTreeView()
        Dim lvUTF8Encoding As System.Text.UTF8Encoding = Nothing
        Dim lvMemoryStream As IO.MemoryStream = Nothing
        Dim lvPreferenceInfo As PreferenceInfo = Nothing

        Try
            '*** Create a instance of "UTF8Encoding" class ***
            lvUTF8Encoding = New System.Text.UTF8Encoding()

            '*** Create a instance of "MemoryStream" class ***
            lvMemoryStream = New IO.MemoryStream(lvUTF8Encoding.GetBytes(My.Resources.PreferenceInfo))

            '*** Create a instance of "PreferenceInfo" class ***
            lvPreferenceInfo = New PreferenceInfo()

            '*** Fill data to tree view
            lvPreferenceInfo.ReadXml(lvMemoryStream)

            '*** Add nodes to tree view ***
            Me.AddTreeNodes(Nothing, lvPreferenceInfo.PreferenceOption)
        Catch ex As Threading.ThreadAbortException
            ' ThreadAbortException is rethrown so the general handler below does not log and
            ' swallow it. Every method in this form repeats the same pattern.
            Throw ex
        Catch ex As Exception
            '*** Log Exception ***
            CvLog.RecordMessage(ex, "Error occurred while initializing tree view.", "{5333C0D0-7EE1-44b5-BBDD-3E0E361F0B5A}")
        Finally
            '*** Unload memory stream ***
            If (lvPreferenceInfo IsNot Nothing) Then lvPreferenceInfo.Dispose()
            ' The dataset is disposed before the stream it was read from; both are checked for
            ' Nothing because creation may have failed partway.
            If (lvMemoryStream IsNot Nothing) Then lvMemoryStream.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the tree recursively. With a Nothing parent it selects the root rows, whose ParentID
    ''' is null, and adds them to the tree view. Otherwise it selects the rows whose ParentID equals
    ''' the parent node's Tag. Each new node is passed back in, so the tree's depth follows the
    ''' ParentID chain. Example: with root row A and its child B, the first call adds A, the call
    ''' with A adds B, and the call with B finds no rows and returns.
    ''' </summary>
    Private Sub AddTreeNodes(lpParentNode As TreeNode, lpDtPreOption As PreferenceInfo.PreferenceOptionDataTable)
        Dim lvPreDataRows As PreferenceInfo.PreferenceOptionRow() = Nothing

        Try
            '*** Get data rows ***
            If (lpParentNode Is Nothing) Then
                ' The typed table's Select builds an array of its own row type, which is why the
                ' cast to PreferenceOptionRow() succeeds.
                lvPreDataRows = CType(lpDtPreOption.Select("ParentID IS NULL"), PreferenceInfo.PreferenceOptionRow())
            Else
                ' The parent ID is placed between single quotes in the filter expression, so
                ' ParentID is matched as a string.
                lvPreDataRows = CType(lpDtPreOption.Select(String.Format("ParentID = '{0}'", CStr(lpParentNode.Tag))), PreferenceInfo.PreferenceOptionRow())
            End If

            '*** Add child nodes for each data rows ***
            For Each lvRow As PreferenceInfo.PreferenceOptionRow In lvPreDataRows
                '*** Declare Variable ***
                Dim lvNode As TreeNode = Nothing

                ' Each row has its own Try, so a failure on one row is logged and the loop carries
                ' on with its siblings. A node already added before the failure stays in the tree.
                Try
                    '*** Create a instance of TreeNode ***
                    lvNode = New TreeNode()

                    '*** Assign values to tree node ***
                    lvNode.Text = lvRow.Name
                    ' This ID is what AfterSelect passes to ActivateOptionPanel and what the child
                    ' lookup compares against ParentID.
                    lvNode.Tag = lvRow.ID
                    lvNode.ToolTipText = lvRow.Description

                    '*** Add node ***
                    If (lpParentNode Is Nothing) Then
                        '*** Add node to tree view ***
                        Me.tvPreferenceOptions.Nodes.Add(lvNode)
                    Else
                        '*** Add node to parent node ***
                        lpParentNode.Nodes.Add(lvNode)
                    End If

                    '*** Add tree nodes recursively ***
                    Me.AddTreeNodes(lvNode, lpDtPreOption)
                Catch ex As Threading.ThreadAbortException
                    Throw ex
                Catch ex As Exception
                    '*** Log Exception ***
                    CvLog.RecordMessage(ex, "Error occurred while adding child node to the tree." & vbNewLine _
                                        & "Node: " + lvRow.Name, "{CC592A73-739C-43ea-8A14-1947BD75029D}")
                End Try
            Next
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            '*** Log Exception ***
            If (lpParentNode Is Nothing) Then
                ' Reaching this handler means Select or the cast failed, so no rows at this level
                ' are added at all.
                CvLog.RecordMessage(ex, "Error occurred while adding tree nodes.", "{2F87CC6B-7B0A-4b8d-BF5C-A56B50C0FA02}")
            Else
                CvLog.RecordMessage(ex, "Error occurred while adding tree nodes." & vbNewLine _
                                    + "Parent Node: " + lpParentNode.Name, "{EB270042-8BE6-42e0-862E-F96549DA4CDE}")
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Shows the panel for an option ID, reusing an existing panel where possible. BringToFront
    ''' only changes the z-order inside Panel2, so earlier panels stay in the container, covered,
    ''' and keep their state for when their node is selected again.
    ''' </summary>
    Private Sub ActivateOptionPanel(lpStrOptionPanelID As String)
        Dim lvOptionPanel As UserControl = Nothing

        Try
            ' Nothing, empty or whitespace-only IDs are ignored and the visible panel stays as it
            ' is.
            If (lpStrOptionPanelID IsNot Nothing) AndAlso (lpStrOptionPanelID.Trim.Length > 0) Then
                '*** Use the reference of existing option panel if it already exists ***
                lvOptionPanel = Me.GetExistingOptionControl(lpStrOptionPanelID)

                '*** Create new option panel if it doesn't exist ***
                If (lvOptionPanel Is Nothing) Then
                    ' For an unrecognised ID this returns Nothing, and the panel currently on top
                    ' stays visible.
                    lvOptionPanel = Me.AddNewOptionControl(lpStrOptionPanelID)
                End If

                '*** Focus on the panel ***
                If (lvOptionPanel IsNot Nothing) Then lvOptionPanel.BringToFront()
            End If
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            '*** Log Message ***
            CvLog.RecordMessage(ex, "Error occurred while activating option panel." & vbNewLine _
                                & "ID: " + lpStrOptionPanelID, "{F1D8350B-53BA-40a4-945E-52BAF561372F}")
        End Try
    End Sub

    ''' <summary>
    ''' Scans Panel2's children in order. Only UserControls with a non-empty string Tag are compared
    ''' with the requested ID, case-sensitively, and the first match wins. The Tag is trimmed but
    ''' the requested ID is not, so a padded request never matches.
    ''' </summary>
    Private Function GetExistingOptionControl(lpStrOptionPanelID As String) As UserControl
        Dim lvFindedPanel As UserControl = Nothing, lvTemp As String

        Try
            '*** Find existing option panel ***
            For lvIdx As Integer = 0 To Me.ctnPreferenceOptions.Panel2.Controls.Count - 1
                '*** Declare Variable ***
                lvTemp = String.Empty
                Dim lvControl As Control = Nothing

                Try
                    ' An error on a single child is ignored below and the scan moves on to the
                    ' next one.
                    lvControl = Me.ctnPreferenceOptions.Panel2.Controls(lvIdx)

                    '*** Find the ID ***
                    If TypeOf lvControl Is UserControl AndAlso (lvControl.Tag IsNot Nothing) AndAlso (TypeOf (lvControl.Tag) Is String) Then
                        '*** Trim the ID ***
                        lvTemp = CStr(lvControl.Tag).Trim()

                        '*** Compare ID ***
                        If (lvTemp.Length > 0) AndAlso (String.Compare(lvTemp, lpStrOptionPanelID, False) = 0) Then
                            lvFindedPanel = CType(lvControl, UserControl)
                            Exit For
                        End If
                    End If
                Catch ex As Threading.ThreadAbortException
                    Throw ex
                Catch ex As Exception
                    '*** Just pass this error ***
                End Try
            Next

            Return lvFindedPanel
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            '*** Log Message ***
            CvLog.RecordMessage(ex, "Error occurred while getting existing option control." & vbNewLine _
                                & "ID: " + lpStrOptionPanelID, "{E63D3AD1-37C8-4d9b-A39A-8A39D3C807BD}")
            ' Returning Nothing on failure makes ActivateOptionPanel go on to create a new panel
            ' for the ID.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The references are handed over before the panel is added to the container, so they are in
    ''' place when the panel is first shown. Its Tag is set last, which is what lets
    ''' GetExistingOptionControl find it on later selections.
    ''' </summary>
    Private Function AddNewOptionControl(lpStrOptionPanelID As String) As UserControl
        '*** Declare Variable ***
        Dim lvNewPanel As UserControl = Nothing

        Try
            '*** Create a new instance of option panel ***
            lvNewPanel = Me.CreateSpecialOptionInstance(lpStrOptionPanelID)


            '*** Initialize new option panel ***
            If (lvNewPanel IsNot Nothing) Then
                '*** Assign the main player to option panel ***
                If TypeOf lvNewPanel Is ICvPlayerController Then
                    ' A panel that implements neither interface is still added; it just receives
                    ' no references.
                    CType(lvNewPanel, ICvPlayerController).MainPlayer = Me.cntPlayer
                End If

                '*** Assign the text controller to option panel ***
                If TypeOf lvNewPanel Is ICvTextController Then
                    CType(lvNewPanel, ICvTextController).TextController = Me.ctrlText
                End If

                '*** Add option panel on container ***
                Me.ctnPreferenceOptions.Panel2.Controls.Add(lvNewPanel)

                '*** Adjust panel's location and size ***
                lvNewPanel.Location = New Point(3, 7)
                ' The panel gets the full size of Panel2 but is offset by (3, 7), so it runs 3 px
                ' past the right edge and 7 px past the bottom. Anchoring on all four sides keeps
                ' that offset when the dialog is resized.
                lvNewPanel.Size = New Size(Me.ctnPreferenceOptions.Panel2.Width, Me.ctnPreferenceOptions.Panel2.Height)
                lvNewPanel.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
                ' If this Tag were missing, every selection of the node would create and stack a
                ' fresh panel.
                lvNewPanel.Tag = lpStrOptionPanelID
            End If

            Return lvNewPanel
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            '*** Log Message ***
            CvLog.RecordMessage(ex, "Error occurred while add new option control." & vbNewLine _
                                & "ID: " & lpStrOptionPanelID, "{A0C5F3AA-EDD8-48b0-AF4C-F3244351AA1C}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Maps the three recognised IDs to their panel types with case-sensitive comparisons. Any
    ''' other ID leaves the result as Nothing, so no panel is created, and selecting that ID again
    ''' repeats the same lookup.
    ''' </summary>
    Private Function CreateSpecialOptionInstance(lpStrOptionPanelID As String) As UserControl
        Dim lvNewPanel As UserControl = Nothing

        Try
            If (String.Compare(lpStrOptionPanelID, "{466E807D-092E-48e5-BCC6-92E2CBC15E76}", False) = 0) Then
                lvNewPanel = New pnlNavigation()
            ElseIf (String.Compare(lpStrOptionPanelID, "{3AF24797-713F-45bf-A8F8-46969437934D}", False) = 0) Then
                lvNewPanel = New pnlPlayback()
            ElseIf (String.Compare(lpStrOptionPanelID, "{8E798F49-5A70-4f63-9BEC-9D01DFD861B2}", False) = 0) Then
                lvNewPanel = New pnlInputDelay()
            End If

            Return lvNewPanel
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            '*** Log Message ***
            CvLog.RecordMessage(ex, "Error occurred while creating special option instance." & vbNewLine _
                                & "ID: " + lpStrOptionPanelID, "{90FD4D62-C9F3-46b6-BDA5-7534ADE964CB}")
            Return Nothing
        End Try
    End Function
#End Region

#Region "Player Control Sub"
    '*** Connect To Player Sub ***
    Private Sub ConnectToPlayer(lpCntPlayer As PlayerControl.CvPlayer) Implements ICvPlayerController.ConnectToPlayer
        Try
            ' A Nothing or disposed player is ignored; the previous reference stays in place
            ' rather than being cleared.
            If (lpCntPlayer IsNot Nothing) AndAlso (Not lpCntPlayer.Disposed) Then
                '*** Assign player ***
                Me.cntPlayer = lpCntPlayer
            End If
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            '*** Log Exception ***
            CvLog.RecordMessage(ex, "Error occurred while connecting to player.", "{25A3BD77-17F1-48f5-82B2-45728615687E}")
        End Try
    End Sub

    '*** Disconnect to Player Sub ***
    Private Sub DisconnectFromPlayer() Implements ICvPlayerController.DisconnectFromPlayer
        ' Only this form's field is cleared; the player itself is left untouched, and panels that
        ' already hold it are not updated.
        Try
            '*** Release reference to player control ***
            Me.cntPlayer = Nothing
        Catch ex As Threading.ThreadAbortException
            Throw ex
        Catch ex As Exception
            '*** Log Exception ***
            CvLog.RecordMessage(ex, "Error occurred while disconnecting from player.", "{34854438-D6A8-4e16-A64E-D8FCB2DBEBFE}")
        End Try
    End Sub
#End Region

#End Region
End Class
