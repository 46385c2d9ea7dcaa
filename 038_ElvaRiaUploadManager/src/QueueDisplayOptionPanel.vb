' Offers a combo box of queue views and exposes the chosen QueueDisplayOptions through
' IQueueFilter. It raises SelectedOptionChanged whenever the choice differs from the last value
' seen. The list holds the combined, upload and caching views when local caching is enabled, and
' only the upload view otherwise. The setter and the combo's index handler both compare against
' currentOption, the shared last-seen value.
Imports ElvaRia.Upload.Manager.Controller

Partial Class QueueDisplayOptionPanel
    Inherits ContentPanel
    Implements IQueueFilter

    Private currentOption As QueueDisplayOptions

    Public Property SelectedOption As QueueDisplayOptions Implements IQueueFilter.SelectedOption
        Get
            ' Returns 0 when nothing is selected or the selected item is not a
            ' SelectionOptionItme.
            Try
                If Not cmbSelectedOptions.SelectedItem Is Nothing Then
                    Return CType(cmbSelectedOptions.SelectedItem, SelectionOptionItme).Value
                Else
                    Return CType(0, QueueDisplayOptions)
                End If
            Catch ex As Exception
                Return CType(0, QueueDisplayOptions)
            End Try
        End Get
        Set(value As QueueDisplayOptions)
            If value <> SelectedOption Then
                ' Setting SelectedValue can fire SelectedIndexChanged, which updates currentOption
                ' and raises the event. The check below then finds the two equal, so a single
                ' change raises the event once.
                cmbSelectedOptions.SelectedValue = value
                If currentOption <> SelectedOption Then
                    currentOption = SelectedOption
                    OnSelectedOptionChanged(EventArgs.Empty)
                End If
            End If
        End Set
    End Property

    Public Event SelectedOptionChanged As EventHandler Implements IQueueFilter.SelectedOptionChanged
    Protected Overridable Sub OnSelectedOptionChanged(e As System.EventArgs)
        RaiseEvent SelectedOptionChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Field initializers run before the constructor body, so libInfo is already set when the
    ''' constructor reads it.
    ''' </summary>
    Private libInfo As ILibraryInfo = CvState.LibraryInfo
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        InitializeSelectionOptions()

        If libInfo.OnlineServiceInstalled AndAlso _
            CvAccountData.OnlineAccount.IsLocalCacheEnabled Then
            If My.Settings.ShowCachingQueue Then
                ' This combined value matches the first list item, which exists only when local
                ' caching is enabled.
                SelectedOption = QueueDisplayOptions.Upload Or QueueDisplayOptions.Caching
            Else
                SelectedOption = QueueDisplayOptions.Upload
            End If
        Else
            SelectedOption = QueueDisplayOptions.Upload
        End If

    End Sub

    Private Sub InitializeSelectionOptions()
        cmbSelectedOptions.BeginUpdate()

        Dim selectionOptionList As New List(Of SelectionOptionItme)
        If CvAccountData.OnlineAccount.IsLocalCacheEnabled Then
            selectionOptionList.Add(New SelectionOptionItme With {.Title = "Upload & Caching Queue", .Value = QueueDisplayOptions.Upload Or QueueDisplayOptions.Caching})
            selectionOptionList.Add(New SelectionOptionItme With {.Title = "Upload Queue", .Value = QueueDisplayOptions.Upload})
            selectionOptionList.Add(New SelectionOptionItme With {.Title = "Caching Queue", .Value = QueueDisplayOptions.Caching})
        Else
            selectionOptionList.Add(New SelectionOptionItme With {.Title = "Upload Queue", .Value = QueueDisplayOptions.Upload})
        End If

        cmbSelectedOptions.DisplayMember = "Title"
        cmbSelectedOptions.ValueMember = "Value"
        ' DataSource is set after DisplayMember and ValueMember so items bind with Title shown and
        ' Value used for SelectedValue.
        cmbSelectedOptions.DataSource = selectionOptionList

        cmbSelectedOptions.EndUpdate()
    End Sub

    Private Class SelectionOptionItme
        Public Property Title As String
        Public Property Value As QueueDisplayOptions
    End Class

    Private Sub cmbSelectedOptions_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbSelectedOptions.SelectedIndexChanged
        If currentOption <> SelectedOption Then
            currentOption = SelectedOption
            OnSelectedOptionChanged(EventArgs.Empty)
        End If
    End Sub
End Class
