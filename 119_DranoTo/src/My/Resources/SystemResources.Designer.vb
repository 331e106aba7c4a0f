Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class for the state icons of linked blocks.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class SystemResources

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("DranoTo.SystemResources", GetType(SystemResources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Shared ReadOnly Property status_gears() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("status_gears"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend Shared ReadOnly Property status_lock() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("status_lock"), System.Drawing.Bitmap)
            End Get
        End Property
    End Class
End Namespace
