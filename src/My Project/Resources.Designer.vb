Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("Card_Payment_Acquiring_PI.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Card_Terminal_Trust_100x100() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Card_Terminal_Trust_100x100", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Tendered___Cards___Trust() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Tendered___Cards___Trust", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Tendered___Cards___Trust_TRU_Link() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Tendered___Cards___Trust_TRU_Link", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

    End Module
End Namespace
