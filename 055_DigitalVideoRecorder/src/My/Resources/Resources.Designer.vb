Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("DigitalVideoRecorder.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_1__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_1__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_1__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_1__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_10__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_10__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_10__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_10__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_11__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_11__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_11__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_11__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_13__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_13__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_13__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_13__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_14__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_14__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_14__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_14__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_15__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_15__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_15__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_15__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_2__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_2__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_2__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_2__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_20__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_20__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_20__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_20__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_200__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_200__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_200__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_200__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_201__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_201__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_201__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_201__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_22__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_22__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_22__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_22__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_23__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_23__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_23__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_23__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_24__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_24__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_24__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_24__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_3__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_3__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_3__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_3__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_30__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_30__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_30__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_30__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_32__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_32__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_32__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_32__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_33__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_33__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_33__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_33__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_34__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_34__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_34__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_34__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_37__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_37__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_37__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_37__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_38__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_38__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_38__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_38__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_39__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_39__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_39__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_39__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_7__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_7__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_7__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_7__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_70__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_70__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_70__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_70__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_72__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_72__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_72__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_72__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_73__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_73__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_73__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_73__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_76__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_76__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_76__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_76__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_78__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_78__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_78__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_78__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_9__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_9__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_9__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_9__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_90__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_90__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_90__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_90__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_92__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_92__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_92__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_92__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_94__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_94__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_94__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_94__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_95__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_95__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_95__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_95__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_99__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_99__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property AU_99__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("AU_99__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property background_10x10px() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("background_10x10px", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property background_image_rgb248() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("background_image_rgb248", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property button_136x24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("button_136x24", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property button_136x24disabled() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("button_136x24disabled", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property button_168x64() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("button_168x64", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property button_168x64disabled() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("button_168x64disabled", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property button_with_arrow() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("button_with_arrow", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Composite__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Composite__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Composite__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Composite__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property down_button() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("down-button", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Error__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Error__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gray_bar32bit() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gray_bar32bit", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gray_bar32bitV2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gray_bar32bitV2", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property gray_bar32bitV3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("gray_bar32bitV3", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Information__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Information__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_1__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_1__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_1__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_1__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_10__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_10__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_10__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_10__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_11__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_11__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_11__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_11__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_12__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_12__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_12__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_12__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_14__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_14__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_14__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_14__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_16__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_16__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_16__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_16__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_18__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_18__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_18__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_18__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_2__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_2__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_2__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_2__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_20__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_20__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_20__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_20__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_22__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_22__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_22__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_22__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_23__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_23__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_23__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_23__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_26__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_26__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_26__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_26__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_28__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_28__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_28__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_28__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_3__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_3__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_3__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_3__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_31__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_31__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_31__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_31__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_33__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_33__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_33__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_33__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_35__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_35__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_35__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_35__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_4__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_4__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_4__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_4__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_40__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_40__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_40__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_40__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_48__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_48__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_48__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_48__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_5__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_5__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_5__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_5__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_6__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_6__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_6__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_6__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_7__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_7__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_7__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_7__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_8__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_8__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_8__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_8__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_9__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_9__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property NZ_9__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("NZ_9__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Placeholder__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Placeholder__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Placeholder__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Placeholder__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property Plain__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Plain__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property PlainGradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("PlainGradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property T1__default() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("T1__default", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property T1__enabled() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("T1__enabled", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property T2__default() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("T2__default", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property T2__enabled() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("T2__enabled", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property T3__default() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("T3__default", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property T3__enabled() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("T3__enabled", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property T4__default() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("T4__default", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property T4__enabled() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("T4__enabled", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property T5__default() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("T5__default", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property T5__enabled() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("T5__enabled", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property T6__default() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("T6__default", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property T6__enabled() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("T6__enabled", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_1__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_1__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_1__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_1__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_10__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_10__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_10__Switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_10__Switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_101__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_101__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_101__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_101__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_102__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_102__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_102__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_102__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_103__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_103__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_103__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_103__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_104__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_104__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_104__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_104__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_11__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_11__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_11__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_11__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_12__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_12__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_12__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_12__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_13__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_13__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_13__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_13__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_14__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_14__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_14__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_14__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_15__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_15__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_15__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_15__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_16__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_16__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_16__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_16__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_17__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_17__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_17__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_17__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_18__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_18__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_18__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_18__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_19__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_19__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_19__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_19__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_2__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_2__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_2__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_2__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_20__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_20__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_20__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_20__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_200__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_200__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_200__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_200__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_21__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_21__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_21__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_21__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_22__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_22__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_22__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_22__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_23__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_23__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_23__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_23__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_24__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_24__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_24__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_24__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_27__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_27__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_27__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_27__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_28__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_28__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_28__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_28__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_29__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_29__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_29__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_29__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_3__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_3__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_3__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_3__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_31__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_31__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_31__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_31__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_32__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_32__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_32__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_32__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_35__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_35__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_35__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_35__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_36__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_36__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_36__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_36__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_37__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_37__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_37__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_37__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_38__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_38__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_38__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_38__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_4__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_4__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_4__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_4__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_41__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_41__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_41__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_41__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_43__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_43__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_43__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_43__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_44__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_44__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_44__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_44__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_45__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_45__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_45__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_45__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_46__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_46__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_46__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_46__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_47__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_47__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_47__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_47__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_49__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_49__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_49__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_49__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_5__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_5__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_5__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_5__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_6__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_6__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_6__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_6__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_61__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_61__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_61__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_61__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_7__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_7__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_7__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_7__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_70__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_70__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_70__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_70__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_704__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_704__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_704__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_704__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_71__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_71__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_71__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_71__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_72__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_72__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_72__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_72__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_80__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_80__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_80__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_80__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_81__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_81__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_81__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_81__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_82__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_82__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_82__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_82__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_83__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_83__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_83__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_83__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_85__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_85__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_85__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_85__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_9__nogradient() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_9__nogradient", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property UK_9__switch() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("UK_9__switch", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property up_button() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("up-button", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend ReadOnly Property white_drop_down_area() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("white_drop_down_area", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
