Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("LORVAVEX.MINETRA.Satelites.Garberex.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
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

        Friend ReadOnly Property AssemblyName() As String
            Get
                Return ResourceManager.GetString("AssemblyName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Garberex() As Global.System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Garberex", resourceCulture)
                Return CType(obj, Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property spFacturasBitacora() As String
            Get
                Return ResourceManager.GetString("spFacturasBitacora", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property spFacturasBoletos() As String
            Get
                Return ResourceManager.GetString("spFacturasBoletos", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property spFacturasConsumos() As String
            Get
                Return ResourceManager.GetString("spFacturasConsumos", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property spFacturasEmitidasTXT() As String
            Get
                Return ResourceManager.GetString("spFacturasEmitidasTXT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property spFacturasPublicoGeneral() As String
            Get
                Return ResourceManager.GetString("spFacturasPublicoGeneral", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property spFoliosFacturadosConsumos() As String
            Get
                Return ResourceManager.GetString("spFoliosFacturadosConsumos", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property spFoliosFacturadosEstacionamiento() As String
            Get
                Return ResourceManager.GetString("spFoliosFacturadosEstacionamiento", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property spFoliosFacturadosPublicoGeneral() As String
            Get
                Return ResourceManager.GetString("spFoliosFacturadosPublicoGeneral", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property spRefacturar() As String
            Get
                Return ResourceManager.GetString("spRefacturar", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property spTriggersGranTotal() As String
            Get
                Return ResourceManager.GetString("spTriggersGranTotal", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SQLFacturasEmitidasTXT() As String
            Get
                Return ResourceManager.GetString("SQLFacturasEmitidasTXT", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SQLFoliosFacturados() As String
            Get
                Return ResourceManager.GetString("SQLFoliosFacturados", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
