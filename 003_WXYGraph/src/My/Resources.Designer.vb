Namespace My.Resources

    ''' <summary>
    ''' The project's resources: the point-symbol bitmaps of the traces.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("WXYGraph.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property PointSymbol1() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PointSymbol1"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PointSymbol2() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PointSymbol2"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PointSymbol3() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PointSymbol3"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PointSymbol4() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PointSymbol4"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PointSymbol5() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PointSymbol5"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PointSymbol6() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PointSymbol6"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PointSymbol7() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PointSymbol7"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PointSymbol8() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PointSymbol8"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PointSymbol9() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PointSymbol9"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PointSymbol10() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PointSymbol10"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PointSymbol11() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PointSymbol11"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PointSymbol12() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PointSymbol12"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PointSymbol13() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PointSymbol13"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PointSymbol14() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PointSymbol14"), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property PointSymbol15() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("PointSymbol15"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
