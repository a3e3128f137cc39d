Namespace My.Resources
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("API_Planner_MP.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property images() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("images"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property images__1_() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("images__1_"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property logo_mp() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("logo_mp"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
