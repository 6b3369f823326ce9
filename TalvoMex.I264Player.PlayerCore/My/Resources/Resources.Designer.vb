Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("TalvoMex.I264Player.PlayerCore.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Auto.
        '''</summary>
        Friend ReadOnly Property Alignment_Auto() As String
            Get
                Return ResourceManager.GetString("Alignment_Auto", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to 下.
        '''</summary>
        Friend ReadOnly Property Bottom() As String
            Get
                Return ResourceManager.GetString("Bottom", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to 中.
        '''</summary>
        Friend ReadOnly Property Center() As String
            Get
                Return ResourceManager.GetString("Center", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Direct3D.
        '''</summary>
        Friend ReadOnly Property Direct3D() As String
            Get
                Return ResourceManager.GetString("Direct3D", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to DirectSound.
        '''</summary>
        Friend ReadOnly Property DirectSound() As String
            Get
                Return ResourceManager.GetString("DirectSound", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to DirectX.
        '''</summary>
        Friend ReadOnly Property DirectX() As String
            Get
                Return ResourceManager.GetString("DirectX", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to DirectX - No Acceleration.
        '''</summary>
        Friend ReadOnly Property DirectXNoAccel() As String
            Get
                Return ResourceManager.GetString("DirectXNoAccel", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to OpenGL.
        '''</summary>
        Friend ReadOnly Property OpenGL() As String
            Get
                Return ResourceManager.GetString("OpenGL", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to OpenGL (2.0).
        '''</summary>
        Friend ReadOnly Property OpenGL2() As String
            Get
                Return ResourceManager.GetString("OpenGL2", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Player Configuration.
        '''</summary>
        Friend ReadOnly Property PlayerConfigurationTitle() As String
            Get
                Return ResourceManager.GetString("PlayerConfigurationTitle", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to 上.
        '''</summary>
        Friend ReadOnly Property Top() As String
            Get
                Return ResourceManager.GetString("Top", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Win32 Wave Out.
        '''</summary>
        Friend ReadOnly Property Win32WaveOut() As String
            Get
                Return ResourceManager.GetString("Win32WaveOut", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
