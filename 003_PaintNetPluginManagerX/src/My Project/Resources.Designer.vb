Namespace My.Resources

    ''' <summary>
    ''' A strongly-typed resource module, for looking up the images of Resources.resx.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Paint.Net_Plugin_Manager_X.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property help() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("help"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property refresh() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("refresh"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
