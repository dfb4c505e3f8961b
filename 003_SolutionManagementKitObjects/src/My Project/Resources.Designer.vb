Namespace My.Resources
    ''' <summary>
    ''' The icons of Resources.resx, read through one ResourceManager.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Solution_Management_Kit_Objects.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property AggDesign() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("AggDesign"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property Attributes() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Attributes"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property Command() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Command"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property Connected() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Connected"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property Cube() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Cube"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property Database() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Database"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property DeployAggDesigns() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("DeployAggDesigns"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property DeployMdxScript() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("DeployMdxScript"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property DimensionIcon() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("DimensionIcon"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property Disconnected() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Disconnected"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property EditAggregations() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("EditAggregations"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property EditVariable() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("EditVariable"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property Folder() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Folder"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property ForLoop() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("ForLoop"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property M2MIcon() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("M2MIcon"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property Measure() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Measure"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property MeasureGroup() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("MeasureGroup"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property Partition() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Partition"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property Path() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("Path"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property performance() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("performance"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property SetIcon() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("SetIcon"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property user() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("user"), System.Drawing.Icon)
            End Get
        End Property

        Friend ReadOnly Property users() As System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("users"), System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
