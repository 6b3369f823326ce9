Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The controller's strings, read from Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("TalvoMex.I264Player.Controller.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property HomepageUrl() As String
            Get
                Return ResourceManager.GetString("HomepageUrl", Culture)
            End Get
        End Property

        Friend ReadOnly Property VersionTooOldMessage() As String
            Get
                Return ResourceManager.GetString("VersionTooOldMessage", Culture)
            End Get
        End Property

        Friend ReadOnly Property InvalidUrlMessage() As String
            Get
                Return ResourceManager.GetString("InvalidUrlMessage", Culture)
            End Get
        End Property

        Friend ReadOnly Property FileAssociationExtension() As String
            Get
                Return ResourceManager.GetString("FileAssociationExtension", Culture)
            End Get
        End Property

        Friend ReadOnly Property FileAssociationName() As String
            Get
                Return ResourceManager.GetString("FileAssociationName", Culture)
            End Get
        End Property

        Friend ReadOnly Property TrailModeTag() As String
            Get
                Return ResourceManager.GetString("TrailModeTag", Culture)
            End Get
        End Property

        Friend ReadOnly Property DataCorruptionErrorText() As String
            Get
                Return ResourceManager.GetString("DataCorruptionErrorText", Culture)
            End Get
        End Property

        Friend ReadOnly Property DataIntegrityErrorText() As String
            Get
                Return ResourceManager.GetString("DataIntegrityErrorText", Culture)
            End Get
        End Property

        Friend ReadOnly Property DownloadCancelledMessage() As String
            Get
                Return ResourceManager.GetString("DownloadCancelledMessage", Culture)
            End Get
        End Property
    End Module
End Namespace
