Option Strict On
Option Explicit On

Namespace My.Resources

    'Recursos de las imágenes del menú (marcadores en blanco en Resources\).
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("SynoNor.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = Value
            End Set
        End Property

        Friend ReadOnly Property technical_support_icon() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("technical_support_icon", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property anydesk_icon_146231() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("anydesk_icon_146231", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property agregar_ip_lista_blanca() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("agregar_ip_lista_blanca", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property SynoNor_logo04() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("SynoNor_logo04", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property img_btn_contab_cubo_derecha() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("img_btn_contab_cubo_derecha", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property img_btn_sueldos_cubo_derecha() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("img_btn_sueldos_cubo_derecha", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property img_btn_ventas_cubo_derecha() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("img_btn_ventas_cubo_derecha", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property img_btn_aba_cubo_derecha() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("img_btn_aba_cubo_derecha", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property img_btn_stock_cubo_derecha() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("img_btn_stock_cubo_derecha", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property img_btn_docs_cubo_derecha() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("img_btn_docs_cubo_derecha", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
