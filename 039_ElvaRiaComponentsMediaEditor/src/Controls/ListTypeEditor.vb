' Serves as a base for property-grid editors that open a borderless drop-down list of choices
' supplied by a subclass. The editor preselects the current value and returns the chosen item once
' a click closes the list.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

Namespace Controls

    Public MustInherit Class ListTypeEditor
        Inherits UITypeEditor

        ''' <summary>
        ''' Supplies the choices; it is enumerated again each time the editor opens.
        ''' </summary>
        Protected MustOverride ReadOnly Property Items() As IEnumerable

        Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
            Return UITypeEditorEditStyle.DropDown
        End Function

        Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
            ' Without the Windows Forms editor service, as outside a property grid, no list is
            ' shown and the value comes back unchanged.
            Dim editorService As IWindowsFormsEditorService = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)

            If editorService IsNot Nothing Then
                Dim itemList As New ListBox()
                itemList.BorderStyle = Windows.Forms.BorderStyle.None
                itemList.Dock = DockStyle.Fill

                For Each item As Object In Items
                    Dim index As Integer = itemList.Items.Add(item)
                    ' Matching uses Object.Equals, so an equal boxed value counts; if several
                    ' items match, the last one stays selected.
                    If Object.Equals(item, value) Then
                        itemList.SelectedIndex = index
                    End If
                Next

                AddHandler itemList.Click, AddressOf ListBoxClick
                ' The service is kept in Tag so the shared click handler can close the right
                ' drop-down without needing any field on the editor.
                itemList.Tag = editorService
                editorService.DropDownControl(itemList)
                ' DropDownControl returns only after the drop-down closes; if nothing matched and
                ' nothing was clicked, the result is Nothing, not the original value.
                Return itemList.SelectedItem
            Else
                Return value
            End If
        End Function

        Private Sub ListBoxClick(ByVal sender As Object, ByVal e As EventArgs)
            CType(CType(sender, ListBox).Tag, IWindowsFormsEditorService).CloseDropDown()
        End Sub

    End Class
End Namespace
