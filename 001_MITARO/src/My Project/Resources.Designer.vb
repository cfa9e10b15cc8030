Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("MITARO.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property FzgFW() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("FzgFW"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property LeerKachel() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("LeerKachel"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Pin_rot() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Pin_rot"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
