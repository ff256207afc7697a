Option Strict On
Option Explicit On

Namespace My.Resources

    'Strongly-typed resources of src/My/Resources.resx.
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("SimplyFactUpdater.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property simply_update() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("simply_update"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
