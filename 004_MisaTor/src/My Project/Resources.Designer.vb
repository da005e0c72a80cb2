'------------------------------------------------------------------------------
' Strongly typed access to the resources in My Project\Resources.resx.
'------------------------------------------------------------------------------

Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("MisaTor.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property arrowleft() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("arrowleft"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property arrowright() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("arrowright"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property green_tick() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("green_tick"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property red_cross() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("red_cross"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
