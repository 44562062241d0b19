Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The program's pictures, read from the resources built from Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("ElviTor.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Blank1() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Blank1"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ContactMultiple16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ContactMultiple16"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Photo() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Photo"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property telephone_png() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("telephone_png"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
