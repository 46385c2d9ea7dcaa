' Builds GDI+ brushes from designer-editable settings and picks among several of them with a
' fallback chain. A BrushBuilder turns either an image (stretched or tiled, with an optional
' transparent color) or a plain color into a brush, and raises Changed when one of its settings is
' set. ColorSchema keeps an ordered list of builders and relays their Changed events as its own.
' When asked for a brush, it walks backward from a chosen builder to the first one that yields a
' brush, and ends at its own color. StandardPalette and ThumbPalette fill a schema with named
' builders in a fixed order, so each later state falls back to the earlier ones, and
' BrushBuilderEditor paints a builder's brush as a preview swatch in the property grid.
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Namespace Controls

    ''' <summary>
    ''' How a brush image fills its rectangle: scaled to it, or repeated.
    ''' </summary>
    Public Enum ImageWrapMode
        Stretch
        Tile
    End Enum

    ''' <summary>
    ''' Edited through BrushBuilderEditor, so the property grid shows a swatch of the resulting
    ''' brush next to each builder.
    ''' </summary>
    <Editor(GetType(BrushBuilderEditor), GetType(UITypeEditor))> _
    <DesignTimeVisible(False)> _
    Public Class BrushBuilder
        Inherits Component


        ''' <summary>
        ''' The name is fixed at construction; ColorSchema looks builders up by it, and ToString
        ''' shows it wherever the builder is listed.
        ''' </summary>
        Public Sub New(ByVal name As String)
            _name = name
        End Sub

        Private _name As String
        <Browsable(False)> _
        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        ''' <summary>
        ''' Color.Empty means no color is set; CreateBrush then returns Nothing for a builder
        ''' without an image, which lets ColorSchema fall back to an earlier builder.
        ''' </summary>
        Private _color As Color = Color.Empty
        <DefaultValue(GetType(Color), "Empty")> _
        Public Property Color() As Color
            Get
                Return _color
            End Get
            Set(ByVal Value As Color)
                ' Changed is raised only on a real change, so assigning the same color again does
                ' not ripple up through ColorSchema and the palette.
                If Not Object.Equals(Value, _color) Then
                    _color = Value
                    OnChanged()
                End If
            End Set
        End Property

        Private _image As Image
        <DefaultValue(GetType(Image), Nothing)> _
        Public Property Image() As Image
            Get
                Return _image
            End Get
            Set(ByVal Value As Image)
                ' Unlike the other setters this one has no equality check, so every assignment
                ' raises Changed, even of the same image.
                _image = Value
                OnChanged()
            End Set
        End Property


        ''' <summary>
        ''' Left at the default Color value, which equals Color.Empty, so by default CreateBrush
        ''' makes no color transparent.
        ''' </summary>
        Private _transparentColor As Color
        <System.ComponentModel.DefaultValue(GetType(Color), "Empty")> _
        Public Property TransparentColor() As Color
            Get
                Return _transparentColor
            End Get
            Set(ByVal Value As Color)
                If Not Object.Equals(Value, _transparentColor) Then
                    _transparentColor = Value
                    OnChanged()
                End If
            End Set
        End Property

        Private _wrapMode As ImageWrapMode = ImageWrapMode.Stretch
        <DefaultValue(ImageWrapMode.Stretch)> _
        Public Property WrapMode() As ImageWrapMode
            Get
                Return _wrapMode
            End Get
            Set(ByVal Value As ImageWrapMode)
                If _wrapMode <> value Then
                    _wrapMode = Value
                    OnChanged()
                End If
            End Set
        End Property


        ''' <summary>
        ''' ColorSchema subscribes to this event for each builder it holds and turns it into its own
        ''' Changed.
        ''' </summary>
        Event Changed(ByVal sender As Object, ByVal e As EventArgs)
        Private Sub OnChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Returns a new brush that the caller must dispose, or Nothing when neither an image nor a
        ''' color is set. The image takes precedence: a builder with both an image and a color
        ''' always yields a texture brush.
        ''' </summary>
        Public Function CreateBrush(ByVal rectangle As Rectangle) As Brush
            If Not _image Is Nothing Then
                ' Working copy, so MakeTransparent alters this bitmap and not the image held in
                ' the Image property.
                Dim img As Bitmap = New Bitmap(_image)
                If Not Object.Equals(TransparentColor, Color.Empty) Then
                    img.MakeTransparent(TransparentColor)
                End If

                Dim brush As TextureBrush = New TextureBrush(img)
                ' Moves the texture origin to the rectangle's corner, so the pattern lines up with
                ' the shape being filled rather than with the surface origin.
                brush.TranslateTransform(rectangle.Left, rectangle.Top)

                Select Case WrapMode
                    Case ImageWrapMode.Stretch
                        ' ScaleTransform prepends to the translation, so the image is scaled first
                        ' and then moved, and the offset itself is not scaled. Example: a 10x20
                        ' image for a 100x40 rectangle at (5,5) is scaled by 10 and 2 and covers
                        ' exactly that rectangle starting at (5,5).
                        brush.ScaleTransform(rectangle.Width / img.Width, rectangle.Height / img.Height)
                    Case ImageWrapMode.Tile
                        ' The image keeps its own size and repeats across the fill, starting from
                        ' the rectangle's corner.
                        brush.WrapMode = Drawing.Drawing2D.WrapMode.Tile
                    Case Else

                End Select
                img.Dispose()
                Return brush
            ElseIf Not _color.IsEmpty Then
                Return New SolidBrush(_color)
            Else
                Return Nothing
            End If
        End Function


        Public Overloads Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    Public Class BrushBuilderEditor
        Inherits UITypeEditor

        Public Overloads Overrides Function GetPaintValueSupported(ByVal context As ITypeDescriptorContext) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Draws the builder's brush over the swatch bounds and frames it with the window frame
        ''' color; a builder with neither image nor color leaves the swatch unpainted.
        ''' </summary>
        Public Overloads Overrides Sub PaintValue(ByVal e As PaintValueEventArgs)
            Dim brush As Brush = CType(e.Value, BrushBuilder).CreateBrush(e.Bounds)
            If Not brush Is Nothing Then
                Dim rect As Rectangle = e.Bounds
                ' DrawRectangle covers one pixel more than the width and height, so the frame is
                ' shrunk by one to keep its right and bottom edges inside the swatch.
                rect.Width -= 1
                rect.Height -= 1

                e.Graphics.FillRectangle(brush, e.Bounds)
                e.Graphics.DrawRectangle(System.Drawing.SystemPens.WindowFrame, rect)
                brush.Dispose()
            End If
        End Sub
    End Class

    ''' <summary>
    ''' An ordered list of BrushBuilders where position decides fallback: a builder that yields no
    ''' brush defers to the builders before it.
    ''' </summary>
    Public Class ColorSchema
        Implements System.Collections.IList

        ''' <summary>
        ''' Last-resort color, used when no builder in the fallback range yields a brush.
        ''' </summary>
        Private _color As Color = Color.Green

        Public Property Color() As Color
            Get
                Return _color
            End Get
            Set(ByVal Value As Color)
                ' Setting this raises no Changed event, unlike changes to the builders.
                _color = Value
            End Set
        End Property


        Public Function CreateBrush(ByVal rectangle As Rectangle) As Brush
            ' Starts from the last builder, so the whole list is searched from the end toward the
            ' start.
            Return CreateBrush(Me.Count - 1, rectangle)
        End Function

        Public Function CreateBrush(ByVal name As String, ByVal rectangle As Rectangle) As Brush
            ' IndexOf by name is case-sensitive; a name not in the list gives -1, for which the
            ' loop below runs no steps and the schema color is used.
            Return CreateBrush(Me.IndexOf(name), rectangle)
        End Function

        Public Function CreateBrush(ByVal builder As BrushBuilder, ByVal rectangle As Rectangle) As Brush
            Return CreateBrush(Me.IndexOf(builder), rectangle)
        End Function

        ''' <summary>
        ''' Walks from index down to 0 and returns the first brush that is not Nothing. Example with
        ''' the StandardPalette order normal(0), focused(1), hover(2): if hover and focused have no
        ''' image and no color, a hover request yields normal's solid brush. An index of -1, from a
        ''' missing builder or an empty list, skips the loop; an index past the end makes Item
        ''' throw.
        ''' </summary>
        Private Function CreateBrush(ByVal index As Integer, ByVal rectangle As Rectangle) As Brush
            For i As Integer = index To 0 Step -1
                Dim brush As Brush = Me.Item(i).CreateBrush(rectangle)
                If Not brush Is Nothing Then
                    Return brush
                End If
            Next

            Return New SolidBrush(_color)
        End Function

#Region "Core implementation"
        ''' <summary>
        ''' Every builder stored here has ItemChanged attached to its Changed event, and each
        ''' mutator below keeps that pairing.
        ''' </summary>
        Private _palettes As ArrayList = New ArrayList()

#Region "Collection Basic Operations"
        Public Event Changed(ByVal sender As Object, ByVal e As EventArgs)

        Private Sub onChanged()
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Used before a builder is stored, so no Nothing entry ever gets a handler attached.
        ''' </summary>
        Private Sub AssertNotNull(ByVal obj As Object, ByVal name As String)
            If obj Is Nothing Then
                Throw New ArgumentNullException(name)
            End If
        End Sub
#End Region

#Region "Implementation of ICollection"
        Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
            _palettes.CopyTo(array, index)
        End Sub

        Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
            Get
                Return _palettes.Count()
            End Get
        End Property

        Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
            Get
                Return _palettes.IsSynchronized
            End Get
        End Property

        Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
            Get
                Return _palettes.SyncRoot
            End Get
        End Property
#End Region

#Region "Implementation of IEnumerable"
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return _palettes.GetEnumerator()
        End Function
#End Region

        ''' <summary>
        ''' Relays any builder's change as a change of the whole schema.
        ''' </summary>
        Private Sub ItemChanged(ByVal sender As Object, ByVal e As EventArgs)
            onChanged()
        End Sub

#Region "Implementation of IList"

        ''' <summary>
        ''' Stores the builder first, then attaches the handler and raises Changed; returns the new
        ''' position. Adding the same builder twice stores it twice and attaches the handler twice,
        ''' so each of its changes is relayed twice.
        ''' </summary>
        Public Function Add(ByVal value As BrushBuilder) As Integer
            AssertNotNull(value, "value")
            Dim index As Integer = _palettes.Add(value)
            AddHandler value.Changed, AddressOf Me.ItemChanged
            onChanged()
            Return index
        End Function

        Private Function System_Collections_IList_Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
            Return Me.Add(CType(value, BrushBuilder))
        End Function

        Public Sub Clear() Implements System.Collections.IList.Clear
            ' Handlers are detached while the builders can still be enumerated, so a cleared
            ' builder's later changes no longer reach this schema.
            For Each builder As BrushBuilder In _palettes
                RemoveHandler builder.Changed, AddressOf ItemChanged
            Next
            _palettes.Clear()
            onChanged()
        End Sub

        Public Function Contains(ByVal value As BrushBuilder) As Boolean
            Return _palettes.Contains(value)
        End Function

        Private Function System_Collections_IList_Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
            Return Me.Contains(CType(value, BrushBuilder))
        End Function

        Public Function IndexOf(ByVal value As BrushBuilder) As Integer
            Return _palettes.IndexOf(value)
        End Function

        Private Function System_Collections_IList_IndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
            Return Me.IndexOf(CType(value, BrushBuilder))
        End Function

        ''' <summary>
        ''' Uses a case-sensitive comparison, unlike the string indexer below, which ignores case;
        ''' returns the first match or -1.
        ''' </summary>
        Public Function IndexOf(ByVal name As String) As Integer
            For i As Integer = 0 To Me.Count - 1
                If String.Compare((Me.Item(i)).Name, name) = 0 Then
                    Return i
                End If
            Next
            Return -1
        End Function

        Public Sub Insert(ByVal index As Integer, ByVal value As BrushBuilder)
            AssertNotNull(value, "value")
            _palettes.Insert(index, value)
            AddHandler value.Changed, AddressOf ItemChanged
            onChanged()
        End Sub

        Private Sub System_Collections_IList_Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
            Me.Insert(index, CType(value, BrushBuilder))
        End Sub

        Public ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
            Get
                Return _palettes.IsFixedSize
            End Get
        End Property

        Private _isReadOnly As Boolean
        Public Property IsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
            Get
                Return Me._isReadOnly
            End Get
            Set(ByVal Value As Boolean)
                Me._isReadOnly = Value
            End Set
        End Property

        Public Default Property Item(ByVal index As Integer) As BrushBuilder
            Get
                Return CType(_palettes.Item(index), BrushBuilder)
            End Get
            Set(ByVal Value As BrushBuilder)
                AssertNotNull(Value, "Value")
                Dim old As BrushBuilder = Me.Item(index)
                ' Storing the same instance again changes nothing, so no handler is attached twice
                ' and no Changed is raised.
                If Not old Is value Then
                    RemoveHandler old.Changed, AddressOf Me.ItemChanged
                    _palettes.Item(index) = value
                    AddHandler value.Changed, AddressOf Me.ItemChanged
                    onChanged()
                End If
            End Set
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As BrushBuilder
            Get
                Dim builder As BrushBuilder
                For Each builder In _palettes
                    ' Case-insensitive, so "Hover" finds the builder named "hover"; returns the
                    ' first match, or Nothing if none matches.
                    If String.Compare(name, builder.Name, True) = 0 Then
                        Return builder
                    End If
                Next
                Return Nothing
            End Get
        End Property

        Private Property System_Collections_IList_Item(ByVal index As Integer) As Object Implements System.Collections.IList.Item
            Get
                Return Me.Item(index)
            End Get
            Set(ByVal Value As Object)
                Me.Item(index) = CType(Value, BrushBuilder)
            End Set
        End Property

        ''' <summary>
        ''' Detaches the handler and raises Changed even when the builder was not in the list.
        ''' </summary>
        Public Sub Remove(ByVal value As BrushBuilder)
            _palettes.Remove(value)
            RemoveHandler value.Changed, AddressOf ItemChanged
            onChanged()
        End Sub

        Private Sub System_Collections_IList_Remove(ByVal value As Object) Implements System.Collections.IList.Remove
            Me.Remove(CType(value, BrushBuilder))
        End Sub

        Public Sub RemoveAt(ByVal index As Integer) Implements System.Collections.IList.RemoveAt
            ' The handler is detached while Item can still reach the entry; an out-of-range index
            ' throws here, before anything is removed.
            RemoveHandler Me.Item(index).Changed, AddressOf ItemChanged
            _palettes.RemoveAt(index)
            onChanged()
        End Sub
#End Region

#End Region


    End Class

    ''' <summary>
    ''' Holds normal, focused and hover in one schema, in that order, so hover falls back to
    ''' focused, then normal, then the schema color; schema changes are relayed as this palette's
    ''' Changed.
    ''' </summary>
    <DesignTimeVisible(False)> _
    Public Class StandardPalette
        Inherits Component


        ''' <summary>
        ''' Shared with subclasses so they can add builders after the base three, as ThumbPalette
        ''' does.
        ''' </summary>
        <CLSCompliant(False)> _
        Protected _colorSchema As ColorSchema = New ColorSchema()

        Public Event Changed(ByVal sender As Object, ByVal e As EventArgs)
        Private Sub SchemaChanged(ByVal sender As Object, ByVal e As EventArgs)
            RaiseEvent Changed(Me, EventArgs.Empty)
        End Sub


        Public Sub New()
            ' Set before the builder joins the schema, so no schema change is raised; normal
            ' starts green and ends every fallback chain that reaches it.
            _normal.Color = Color.Green
            ' Runs before the schema handler is attached, so the initial Add calls raise no
            ' palette Changed. The builder fields below already exist here because this class's
            ' field initializers run before the constructor body.
            InitializeBuilders()
            AddHandler _colorSchema.Changed, AddressOf SchemaChanged
        End Sub

        Protected Overridable Sub InitializeBuilders()
            _colorSchema.Add(_normal)
            _colorSchema.Add(_focused)
            _colorSchema.Add(_hover)
        End Sub


        Public Overridable Function CreateNormalBrush(ByVal rect As Rectangle) As Brush
            Return _colorSchema.CreateBrush(_normal, rect)
        End Function

        Public Overridable Function CreateFocusedBrush(ByVal rect As Rectangle) As Brush
            Return _colorSchema.CreateBrush(_focused, rect)
        End Function

        Public Overridable Function CreateHoverBrush(ByVal rect As Rectangle) As Brush
            Return _colorSchema.CreateBrush(_hover, rect)
        End Function

        Private _normal As BrushBuilder = New BrushBuilder("normal")
        ''' <summary>
        ''' Content serialization makes the designer save the builder's own properties instead of
        ''' replacing the read-only instance.
        ''' </summary>
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
         Public Overridable ReadOnly Property Normal() As BrushBuilder
            Get
                Return _normal
            End Get
        End Property

        Private _focused As BrushBuilder = New BrushBuilder("focused")
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
         Public Overridable ReadOnly Property Focused() As BrushBuilder
            Get
                Return _focused
            End Get
        End Property

        Private _hover As BrushBuilder = New BrushBuilder("hover")
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
         Public Overridable ReadOnly Property Hover() As BrushBuilder
            Get
                Return _hover
            End Get
        End Property
    End Class


    ''' <summary>
    ''' Adds a fourth builder, drag, after hover, so drag falls back to hover, focused and normal in
    ''' turn.
    ''' </summary>
    <DesignTimeVisible(False)> _
    Public Class ThumbPalette
        Inherits StandardPalette


        Public Sub New()
        End Sub

        ''' <summary>
        ''' Runs from the StandardPalette constructor before this class's own initialization, so the
        ''' drag builder is created here; _drag has no field initializer, so this assignment is
        ''' kept.
        ''' </summary>
        Protected Overrides Sub InitializeBuilders()
            MyBase.InitializeBuilders()
            _drag = New BrushBuilder("drag")
            _colorSchema.Add(_drag)
        End Sub

        Public Overridable Function CreateDragBrush(ByVal rect As Rectangle) As Brush
            Return _colorSchema.CreateBrush(_drag, rect)
        End Function

        Private _drag As BrushBuilder
        <DesignerSerializationVisibility(DesignerSerializationVisibility.Content)> _
        Public Overridable ReadOnly Property Drag() As BrushBuilder
            Get
                Return _drag
            End Get
        End Property
    End Class
End Namespace
