Option Strict On
Option Explicit On

Namespace My.Resources

    'The images of ResourceFile.resx, read as My.Resources.ResourceFile.<name>.
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module ResourceFile

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("AdvancedLeaderBoard.ResourceFile", GetType(ResourceFile).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Monitor1() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Monitor1"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Monitor2() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Monitor2"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Monitor3() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Monitor3"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Monitor2_missing() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Monitor2_missing"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Monitor3_missing() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Monitor3_missing"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property gear() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("gear"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property transparent() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("transparent"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property current_diver() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("current_diver"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property LdrBrd() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("LdrBrd"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property LdrBrd_current() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("LdrBrd_current"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property melbedex_trans_bg() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("melbedex_trans_bg"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
