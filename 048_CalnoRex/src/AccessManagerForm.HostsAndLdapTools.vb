' Part of the access manager form that handles LDAP host editing, the Access Manager on/off
' switch, the directory profile choice, and a few tree and lookup helpers. Host addresses and
' credentials come from the XML host list through AccessManagerConfigurationManager. The enable
' flag and the profile name are written under the library's key in HKEY_LOCAL_MACHINE. The Edit
' Host button runs a two-state edit cycle whose state is read from its own caption, and the Save
' step relies on the host info and combo index captured by the Edit step. NextAccessValue finds
' the lowest unused power-of-two access value in CV_AccessGroup, and two comparers order chapter
' and resource nodes by ID, then by parent video.
Imports System.Data.OleDb
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.DirectoryServices
Imports System.Diagnostics
Imports System.Reflection
Imports ElvaRia.CvControls
Imports Microsoft.Win32
Imports System.Text
Imports System.Collections.Generic
Imports System.ServiceProcess

Imports TreeViewMS
Imports ElvaRia.Components.MediaEditor

Partial Public Class AccessManagerForm
    Inherits System.Windows.Forms.Form

    Private WithEvents profileBox As System.Windows.Forms.ComboBox
    Private WithEvents currentProfileUsedLabel As System.Windows.Forms.Label

#Region "DelegateObjects"
    Private Delegate Sub addNodeDelegate(ByVal nodeCollection As TreeNodeCollection, ByVal insertNode As TreeNode)
    Private Delegate Sub selectNodeDelegate(ByVal sourceTreeView As TreeView)
    Private Delegate Sub IncrementProgressBarDelegate(ByVal increment As Integer)
    Private Delegate Sub RefreshTree(ByVal nodes As TreeNode)

#End Region

#Region "objects"
#End Region

#Region "permission related classes"

    ''' <summary>
    ''' Fills the host combo, selects the first entry and loads the user name and password of the
    ''' XML entry whose Address equals the selected text. If several entries share that address, the
    ''' last one wins. With no hosts, the credential boxes are left unchanged.
    ''' </summary>
    Private Sub IntialiseHostInfo()

        Me.RefreshHostList()

        If Me.HostComboBox.Items.Count > 0 Then

            Me.HostComboBox.SelectedIndex = 0
            Dim ldapHostList As List(Of LdapHostInfo) = AccessManagerConfigurationManager.ReadLDAPHostsListFromXML()
            For Each ldapHostInfo As LdapHostInfo In ldapHostList

                If Me.HostComboBox.Text = ldapHostInfo.Address Then
                    Me.userNameTextBox.Text = ldapHostInfo.UserName
                    Me.passwordTextBox.Text = ldapHostInfo.Password

                End If
            Next

        End If

    End Sub

#End Region

#Region "Priming Database Functions"

#Region "ToolTip  "

    Private Sub HostComboBox_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles HostComboBox.MouseHover

    End Sub

    ''' <summary>
    ''' The balloon appears only while the combo is in Simple style, which is the editable state
    ''' EditHostBtn_Click switches to, so the address format hint shows only during editing.
    ''' </summary>
    Private Sub HostComboBox_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles HostComboBox.MouseEnter
        If Me.HostComboBox.DropDownStyle = ComboBoxStyle.Simple Then
            Me.balloonToolTip.Style = CBalloonToolTip.ttStyleEnum.TTBalloon
            Me.balloonToolTip.Icon = CBalloonToolTip.ttIconType.TTIconInfo
            Me.balloonToolTip.Title = "LDAP Host"
            Me.balloonToolTip.TipText = "Eg. LDAP://intranet.school.edu.au:389/DC=schoolname,DC=edu."
            Me.balloonToolTip.PopupOnDemand = True
            Me.balloonToolTip.CreateToolTip(Me.HostComboBox.Handle.ToInt32)
            Me.balloonToolTip.Show(Me.HostComboBox.Width - 5, Me.HostComboBox.Height - 1, Me.HostComboBox.Handle.ToInt32)
        End If
    End Sub

    ''' <summary>
    ''' Runs on every leave, even in DropDownList style when MouseEnter created no balloon.
    ''' </summary>
    Private Sub HostComboBox_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles HostComboBox.MouseLeave
        Me.balloonToolTip.Destroy()
    End Sub

#End Region

    Private Sub diagnosticsBox_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles diagnosticsBox.Enter
    End Sub

    ''' <summary>
    ''' Two-state handler whose step is chosen by the caption, so the captions "Edit Host" and
    ''' "Save" set below must stay identical to the test here or the cycle breaks. The Edit step
    ''' keeps the original host as the key for the later update, because the user may change the
    ''' address itself.
    ''' </summary>
    Private Sub EditHostBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EditHostButton.Click

        If Me.EditHostButton.Text = "Edit Host" Then
            ' Kept so the same row can be reselected after RefreshHostList rebuilds the items on
            ' Save.
            Me.m_CurrentSelectedHostComboxIndex = Me.HostComboBox.SelectedIndex
            If Me.m_CurrentLdapHostInfo Is Nothing Then
                Me.m_CurrentLdapHostInfo = New LdapHostInfo()
            End If

            ' SelectedItem must not be Nothing here; with no selected host, ToString throws.
            Me.m_CurrentLdapHostInfo.Address = Me.HostComboBox.SelectedItem.ToString().Trim()
            Me.m_CurrentLdapHostInfo.UserName = Me.userNameTextBox.Text.Trim()
            Me.m_CurrentLdapHostInfo.Password = Me.passwordTextBox.Text.Trim()

            ' Simple style lets the address be typed over, which DropDownList does not allow.
            Me.HostComboBox.DropDownStyle = ComboBoxStyle.Simple

            Me.AddHostButton.Enabled = False
            Me.RemoveHostButton.Text = "Cancel"
            Me.EditHostButton.Text = "Save"
            Me.refreshButton.Enabled = False

            Me.userNameTextBox.Enabled = True
            Me.passwordTextBox.Enabled = True

            ' Edit and Remove move up one slot to fill the place of the refresh button hidden
            ' below; Save moves them back to 40 and 64.
            Me.EditHostButton.Location = New Point(608, 16)
            Me.RemoveHostButton.Location = New Point(608, 40)
            Me.refreshButton.Visible = False
        Else


            ' Save logic here:
            Dim newLdapHostInfo As LdapHostInfo = New LdapHostInfo()
            ' In Simple style, Text holds the address as edited, unlike the SelectedItem read in
            ' the Edit step.
            newLdapHostInfo.Address = Me.HostComboBox.Text.Trim()
            newLdapHostInfo.UserName = Me.userNameTextBox.Text.Trim()
            newLdapHostInfo.Password = Me.passwordTextBox.Text.Trim()


            ' The old info from the Edit step identifies which XML entry is replaced by the new
            ' values.
            AccessManagerConfigurationManager.UpdateLdapHostFromXml(Me.m_CurrentLdapHostInfo, newLdapHostInfo)

            Me.HostComboBox.DropDownStyle = ComboBoxStyle.DropDownList

            Me.AddHostButton.Enabled = True
            Me.RemoveHostButton.Text = "Remove Host"
            Me.EditHostButton.Text = "Edit Host"
            Me.refreshButton.Enabled = True

            Me.userNameTextBox.Enabled = False
            Me.passwordTextBox.Enabled = False

            Me.EditHostButton.Location = New Point(608, 40)
            Me.RemoveHostButton.Location = New Point(608, 64)
            Me.refreshButton.Visible = True


            Me.RefreshHostList()

            ' Assumes the rebuilt list keeps its order and has at least as many items; an index
            ' past the end makes this assignment throw.
            Me.HostComboBox.SelectedIndex = Me.m_CurrentSelectedHostComboxIndex

        End If

    End Sub

    Private Sub elvaRiaGroupsTreeView_AfterSelect(ByVal sender As Object, _
ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles elvaRiaGroupsTreeView.AfterSelect

    End Sub

    Private Sub elvaRiaGroupsTreeView_MouseHover(ByVal sender As Object, ByVal e As System.EventArgs) Handles elvaRiaGroupsTreeView.MouseHover
    End Sub

    Private Sub elvaRiaGroupsTreeView_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles elvaRiaGroupsTreeView.MouseLeave
        Me.balloonToolTip.Destroy()
    End Sub

    ''' <summary>
    ''' Node last used for the tooltip, so the tip is reset only when the pointer moves onto a
    ''' different node or onto empty space.
    ''' </summary>
    Private HoveredItem As TreeNode

    Private Sub elvaRiaGroupsTreeView_MouseMove(ByVal sender As Object, _
  ByVal e As System.Windows.Forms.MouseEventArgs) _
  Handles elvaRiaGroupsTreeView.MouseMove
        ' The tooltip shows the hovered node's Tag, and empty space clears it. Any failure, such
        ' as a Tag that cannot become a String, is traced and that move is ignored.
        Dim node As TreeNode = elvaRiaGroupsTreeView.GetNodeAt(e.X, e.Y)
        Try
            Dim item As TreeNode = elvaRiaGroupsTreeView.GetNodeAt(e.X, e.Y)
            If item IsNot HoveredItem Then
                HoveredItem = item
                If item Is Nothing Then
                    Me.groupsTreeToolTip.SetToolTip(elvaRiaGroupsTreeView, "")
                Else
                    Me.groupsTreeToolTip.SetToolTip(elvaRiaGroupsTreeView, node.Tag)
                End If
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.Message & ex.StackTrace)
        End Try
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As System.EventArgs)
    End Sub
    ''' <summary>
    ''' Returns the text before the first comma with its prefix kept, e.g.
    ''' "CN=Staff,OU=Groups,DC=school" gives "CN=Staff". A string with no comma comes back whole.
    ''' </summary>
    Private Function convertDNtoCN(ByVal DN As String) As String
        Dim CNArray As String()
        CNArray = DN.Split(","c)
        Return CNArray(0)
    End Function

    Private Sub LDAPTools_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LDAPTools.Click

    End Sub


    ''' <summary>
    ''' Toggles LDAPEnabled: 1 becomes 0, 0 becomes 1, and a missing or empty value becomes 0. Any
    ''' other value is left alone and the caption is not touched. The caption names what the next
    ''' click will do. Failures, including a key that cannot be opened for writing, are logged.
    ''' </summary>
    Private Sub LDAPEnableBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LDAPEnableBtn.Click
        Try
            ' CONTROLS WHETHER THE LDAP MODULE IS ACTIVE (YES NO)
            Using regPermissionsCheck As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Elvaria\ElvaRia Library", True)
                If regPermissionsCheck.GetValue("LDAPEnabled") = "" Then
                    regPermissionsCheck.SetValue("LDAPEnabled", "0")
                    Me.LDAPEnableBtn.Text = "Enable Access Manager"
                ElseIf regPermissionsCheck.GetValue("LDAPEnabled") = "1" Then
                    regPermissionsCheck.SetValue("LDAPEnabled", "0")
                    Me.LDAPEnableBtn.Text = "Enable Access Manager"

                ElseIf regPermissionsCheck.GetValue("LDAPEnabled") = "0" Then
                    regPermissionsCheck.SetValue("LDAPEnabled", "1")
                    Me.LDAPEnableBtn.Text = "Disable Access Manager"

                End If
            End Using

        Catch ex As Exception
            AmLog.RecordMessage(ex, Nothing, "{824953EC-CB96-4597-AC7C-9DC58610AC06}")
        End Try
    End Sub

    ''' <summary>
    ''' Checked is not tested, so "Active Directory" is written whenever this button's state
    ''' changes, including when it is unchecked. A registry failure is only logged, so the label and
    ''' profile variables are still updated; errors from those are shown and logged. The label takes
    ''' the profile combo's selection, not the radio choice.
    ''' </summary>
    Private Sub ActiveDirectoryRadioBtn_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ActiveDirectoryRadioBtn.CheckedChanged
        Try
            Try
                Using regPermissionsCheck As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Elvaria\ElvaRia Library", True)
                    regPermissionsCheck.SetValue("LDAP_Profile", "Active Directory")
                End Using
            Catch ex As Exception
                AmLog.RecordMessage(ex, Nothing, "{D6D14109-3724-4C64-87EA-398C2946ED26}")
            End Try


            Me.currentProfileUsedLabel.Text = profileBox.SelectedItem
            Me.SetProfileVariables()
        Catch ex As Exception
            MsgBox("Access Manager encountered an error " & vbCrLf & vbCrLf & ex.Message, vbOKOnly Or vbCritical, Me.Text)
            AmLog.RecordMessage(ex, Nothing, "{82D96000-7035-4163-A32F-120163BD0F55}")

        End Try

    End Sub

    ''' <summary>
    ''' Same sequence as the Active Directory handler, but writes "eDirectory".
    ''' </summary>
    Private Sub eDirectoryRadioBtn_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles eDirectoryRadioBtn.CheckedChanged
        Try
            Try
                Using regPermissionsCheck As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Elvaria\ElvaRia Library", True)
                    regPermissionsCheck.SetValue("LDAP_Profile", "eDirectory")
                End Using
            Catch ex As Exception
                AmLog.RecordMessage(ex, Nothing, "{CD506E8F-9352-42E7-B702-50F244DCE33E}")
            End Try

            Me.currentProfileUsedLabel.Text = profileBox.SelectedItem
            Me.SetProfileVariables()
        Catch ex As Exception
            MsgBox("Access Manager encountered an error " & vbCrLf & vbCrLf & ex.Message, vbOKOnly Or vbCritical, Me.Text)
            AmLog.RecordMessage(ex, Nothing, "{3D811996-090B-4819-9A64-7D9CEEA45E9B}")
        End Try
    End Sub
    ''' <summary>
    ''' Overwrites the last four bytes of userSid with the bytes of primaryGroupID in BitConverter's
    ''' order, e.g. 5 on a little-endian machine writes 05 00 00 00. The caller's array is changed
    ''' in place and returned, and it must hold at least four bytes.
    ''' </summary>
    Private Function CreatePrimaryGroupSID(ByVal userSid As Byte(), ByVal primaryGroupID As Integer) As Byte()

        Dim primaryGroupIDBytes = System.BitConverter.GetBytes(primaryGroupID)

        ' Byte i goes to index Length - 4 + i, so the integer fills the tail in order.
        For i = 0 To primaryGroupIDBytes.Length - 1
            userSid.SetValue(primaryGroupIDBytes(i), userSid.Length - (primaryGroupIDBytes.Length - i))
        Next

        Return userSid

    End Function
#End Region
    ''' <summary>
    ''' Maps each listed rating code to its counterpart, e.g. R16 gives MA and PG gives G. Any
    ''' unlisted code is returned unchanged.
    ''' </summary>
    Private Function ConvertNZRatingToAURating(ByVal rating As String) As String

        Select Case rating
            Case "G"
                Return "E"
            Case "PG"
                Return "G"
            Case "M"
                Return "PG"
            Case "R13"
                Return "M"
            Case "R16"
                Return "MA"
            Case "R18"
                Return "R"
            Case Else
                Return rating
        End Select


    End Function
    ''' <summary>
    ''' Runs the ordered AccessValue query through NextAccessValue against the library database
    ''' file. It returns -1 both when every power up to 2^29 is taken and when opening or reading
    ''' fails, so a caller cannot tell these cases apart.
    ''' </summary>
    Public Function GetNextAvailableAccessValue() As Integer
        Dim query As String = "SELECT AccessValue FROM CV_AccessGroup ORDER BY AccessValue"
        Dim connection As OleDbConnection = New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;" & "Data Source=" & CvLibraryServerInfo.DatabaseFilePath & ";" & "Persist Security Info=False")
        Dim command As OleDbCommand = New OleDbCommand(query, connection)
        Dim reader As OleDbDataReader = Nothing
        Dim tempAccessValue As Long
        Try
            connection.Open()
            ' CloseConnection ties the connection to the reader, so closing the reader also closes
            ' the connection.
            reader = command.ExecuteReader(CommandBehavior.CloseConnection)
            tempAccessValue = NextAccessValue(reader)
            reader.Close()
            connection.Close()
        Catch ex As Exception
            tempAccessValue = -1
            If reader IsNot Nothing Then reader.Close()
            connection.Close()
        End Try
        Return tempAccessValue
    End Function

    ''' <summary>
    ''' The first power of two missing from the ascending AccessValue column of the reader; -1 once
    ''' 1 through 2^29 are all taken.
    ''' </summary>
    Friend Shared Function NextAccessValue(ByVal reader As IDataReader) As Long
        Dim maxValue As Integer = 2 ^ 29
        Dim startValue As Integer = 1
        Dim tempAccessValue As Long = startValue
        ' Walks the sorted rows expecting 1, 2, 4 and so on; at the first mismatch, the expected
        ' power is the answer. Rows 1, 2, 4, 16 give 8, rows 1, 2 give 4, and no rows give 1. A
        ' duplicate or a non-power also stops the walk: rows 1, 1 or 1, 3 both give 2. Once 2^29
        ' matches, the doubled 2^30 exceeds maxValue and -1 is returned.
        While reader.Read() = True
            If reader.GetInt32(0) <> tempAccessValue Then
                Exit While
            End If
            tempAccessValue = tempAccessValue * 2

            If tempAccessValue > maxValue Then
                tempAccessValue = -1
                Exit While
            End If
        End While
        Return tempAccessValue
    End Function


    ''' <summary>
    ''' Nodes with image 2 keep their image; other nodes show image 0 when collapsed and image 3
    ''' when expanded, as BeforeExpand sets.
    ''' </summary>
    Private Sub LessonTreeView_BeforeCollapse(ByVal sender As Object, ByVal e As TreeViewCancelEventArgs) Handles LessonTreeView.BeforeCollapse

        ' Parsed as (ImageIndex = 2) = True.
        If e.Node.ImageIndex = 2 = True Then
            'do nothing 
        Else
            e.Node.ImageIndex = 0
            e.Node.SelectedImageIndex = 0
        End If
    End Sub

    Private Sub LessonTreeView_BeforeExpand(ByVal sender As Object, ByVal e As TreeViewCancelEventArgs) Handles LessonTreeView.BeforeExpand

        If e.Node.ImageIndex = 2 = True Then
            'do nothing 
        Else
            e.Node.ImageIndex = 3
            e.Node.SelectedImageIndex = 3

        End If

    End Sub


End Class

''' <summary>
''' Orders by ChapterID, then by ParentVideoID, and returns 0 only when both match. If a cast
''' fails, the exception is traced and the function returns the Integer default, 0.
''' </summary>
Friend Class chapterComparer
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Try
            If CType(x, LibraryObjectChapterNode).ChapterID > CType(y, LibraryObjectChapterNode).ChapterID Then
                Return 1
            ElseIf CType(x, LibraryObjectChapterNode).ChapterID = CType(y, LibraryObjectChapterNode).ChapterID And CType(x, LibraryObjectChapterNode).ParentVideoID > CType(y, LibraryObjectChapterNode).ParentVideoID Then
                Return 1
            ElseIf CType(x, LibraryObjectChapterNode).ChapterID = CType(y, LibraryObjectChapterNode).ChapterID And CType(x, LibraryObjectChapterNode).ParentVideoID = CType(y, LibraryObjectChapterNode).ParentVideoID Then
                Return 0
            Else
                Return -1
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.Message & ex.StackTrace)
        End Try
    End Function
End Class

''' <summary>
''' Same ordering as chapterComparer with ResourceID in place of ChapterID: ResourceID first, then
''' ParentVideoID, and 0 only when both match. If a cast fails, the failure is traced and 0 is
''' returned.
''' </summary>
Friend Class resourceComparer
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Try
            If CType(x, LibraryObjectResourceNode).ResourceID > CType(y, LibraryObjectResourceNode).ResourceID Then
                Return 1
            ElseIf CType(x, LibraryObjectResourceNode).ResourceID = CType(y, LibraryObjectResourceNode).ResourceID And CType(x, LibraryObjectResourceNode).ParentVideoID > CType(y, LibraryObjectResourceNode).ParentVideoID Then
                Return 1
            ElseIf CType(x, LibraryObjectResourceNode).ResourceID = CType(y, LibraryObjectResourceNode).ResourceID And CType(x, LibraryObjectResourceNode).ParentVideoID = CType(y, LibraryObjectResourceNode).ParentVideoID Then
                Return 0
            Else
                Return -1
            End If
        Catch ex As Exception
            Trace.WriteLine(ex.Message & ex.StackTrace)
        End Try
    End Function
End Class
