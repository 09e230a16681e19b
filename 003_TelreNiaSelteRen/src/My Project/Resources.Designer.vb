Namespace My.Resources

    ''' <summary>
    ''' The project's resources (My Project/Resources.resx).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("TelreNia.SelteRen.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Icon_Undefined() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Icon_Undefined"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
