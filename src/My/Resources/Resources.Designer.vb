Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("MelleTix.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property ic_fluent_arrow_circle_left_24_regular() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ic_fluent_arrow_circle_left_24_regular", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ic_fluent_arrow_circle_right_24_regular() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ic_fluent_arrow_circle_right_24_regular", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ic_fluent_arrow_maximize_vertical_24_regular() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ic_fluent_arrow_maximize_vertical_24_regular", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ic_fluent_arrow_minimize_vertical_24_regular() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ic_fluent_arrow_minimize_vertical_24_regular", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ic_fluent_eraser_24_regular() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ic_fluent_eraser_24_regular", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ic_fluent_play_circle_24_regular() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ic_fluent_play_circle_24_regular", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ic_fluent_search_square_24_regular() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ic_fluent_search_square_24_regular", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Spectrum_Emulator_Front_End() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Spectrum Emulator Front End", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property tape_loading_error() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("tape_loading_error", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
