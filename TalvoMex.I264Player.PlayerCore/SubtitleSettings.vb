' Each subtitle display setting is kept in the base configuration's indexer under a string key,
' and every setter stores the value and then raises PropertyChanged. The settings are exposed two
' ways: as typed public properties (Drawing.Color, Integer, Double) used by code such as
' MakeAssForceStyles, and through private explicit ISubtitleSettings members that turn colors into
' strings with ColorUtils and turn font names into English family names. The same object
' implements ISubtitleSettingsMetadata, which MetaData returns, to report value ranges. Setters
' only change values in memory; ApplySettings is the step that saves them.
Imports System.ComponentModel
Imports System.Configuration
Imports Newtonsoft.Json

''' <summary>
''' Contains all settings about how subtitles are displayed.
''' </summary>
Public Class SubtitleSettings
    Inherits Common.Configuration.PlayerComponentConfigurationBase
    Implements Common.Interfaces.ISubtitleSettings, Common.Interfaces.ISubtitleSettingsMetadata

#Region "Constants"
    ''' <summary>
    ''' Each key serves both as the JsonProperty name and as the indexer key, so renaming a constant
    ''' changes the serialized name and the storage slot together.
    ''' </summary>
    Private Const propName_Alignment As String = "alignment"
    Private Const propName_BorderColor As String = "borderColor"
    Private Const propName_BorderThickness As String = "borderThickness"
    Private Const propName_Color As String = "color"
    Private Const propName_EnableLibass As String = "enableLibass"
    Private Const propName_Font As String = "font"
    Private Const propName_OutlineBlur As String = "outlineBlur"
    Private Const propName_Position As String = "position"
    Private Const propName_ShadowColor As String = "shadowColor"
    Private Const propName_Shadow As String = "shadow"
    Private Const propName_Size As String = "size"

    ''' <summary>
    ''' These bounds are only reported through ISubtitleSettingsMetadata. The setters below store
    ''' any value without checking it, so callers must keep values inside these ranges.
    ''' </summary>
    Const BORDERTHICKNESS_MIN As Integer = 0
    Const BORDERTHICKNESS_MAX As Integer = 8
    Const POSITION_MIN As Integer = 0
    Const POSITION_MAX As Integer = 100
    Const SHADOW_MIN As Integer = 0
    Const SHADOW_MAX As Integer = 10
#End Region ' Constants

#Region "Constructors"
#End Region ' Constructors

#Region "Events"
    ''' <summary>
    ''' Raised with EventArgs.Empty after every set, even when the value is unchanged. It carries no
    ''' property name, so a listener has to re-read whatever it needs.
    ''' </summary>
    Event PropertyChanged As EventHandler Implements Common.Interfaces.ISubtitleSettings.PropertyChanged
#End Region ' Events

#Region "Event invokers"
    Protected Sub OnPropertyChanged()
        RaiseEvent PropertyChanged(Me, EventArgs.Empty)
    End Sub
#End Region ' Event invokers

#Region "Properties"

    ''' <summary>
    ''' Where should the subtitles be aligned on the screen?
    ''' </summary>
    <JsonProperty(propName_Alignment)> _
    <DefaultValue(Common.SubtitleAlignment.Auto)> _
    Public Property Alignment() As Common.SubtitleAlignment Implements Common.Interfaces.ISubtitleSettings.Alignment
        Get
            ' The stored object is cast straight to the enum, so it must hold a SubtitleAlignment
            ' value or a number that converts to one.
            Return CType(Me(propName_Alignment), Common.SubtitleAlignment)
        End Get
        Set(ByVal value As Common.SubtitleAlignment)
            Me(propName_Alignment) = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' How thick should the border thickness be? Value must be between
    ''' BorderThickness_Min and BorderThickness_Max; 0 means no border.
    ''' </summary>
    <JsonProperty(propName_BorderThickness)> _
    Public Property BorderThickness() As Integer Implements Common.Interfaces.ISubtitleSettings.BorderThickness
        Get
            ' CInt of Nothing gives 0 in Visual Basic, so an unset thickness reads as 0, meaning
            ' no border.
            Return CInt(Me(propName_BorderThickness))
        End Get
        Set(ByVal value As Integer)
            Me(propName_BorderThickness) = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' What color should the border be? Alpha value is not applied by the
    ''' player. 
    ''' </summary>
    <JsonProperty(propName_BorderColor)> _
    <DefaultValue("Black")> _
    Public Property BorderColor() As Drawing.Color
        Get
            Dim borderColor_ As Object = Me(propName_BorderColor)
            ' Returning Nothing from a Structure-typed property gives the default Color
            ' (Color.Empty), not a null reference. Callers such as MakeAssForceStyles then read R,
            ' G and B as 0.
            If borderColor_ Is Nothing Then Return Nothing
            Return CType(borderColor_, Drawing.Color)
        End Get
        Set(ByVal value As Drawing.Color)
            Me(propName_BorderColor) = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' What color should the font be? Alpha value is not applied by the player.
    ''' </summary>
    <JsonProperty(propName_Color)> _
    <DefaultValue("White")> _
    Public Property Color() As Drawing.Color
        Get
            Dim color_ As Object = Me(propName_Color)
            ' An unset value reads as Color.Empty, as in BorderColor.
            If color_ Is Nothing Then Return Nothing
            Return CType(color_, Drawing.Color)
        End Get
        Set(ByVal value As Drawing.Color)
            Me(propName_Color) = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Should we use libass instead of ffdshow's built-in subtitle renderer? 
    ''' As of November 2011, ffdshow's built-in subtitle renderer produces
    ''' inferior results than libass; however, libass is slower.
    ''' </summary>
    <JsonProperty(propName_EnableLibass)> _
    <DefaultValue(True)> _
    Public Property EnableLibass() As Boolean
        Get
            ' CBool of Nothing gives False, so an unset value reads as libass disabled.
            Return CBool(Me(propName_EnableLibass))
        End Get
        Set(ByVal value As Boolean)
            Me(propName_EnableLibass) = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' What font should be used? FontFamily must be English name.
    ''' </summary>
    <JsonProperty(propName_Font)> _
    <DefaultValue("SimHei")> _
    Public Property Font() As String
        Get
            ' Unlike the color getters, this has no Nothing check, so a value must be stored under
            ' this key before Font is read.
            Return Me(propName_Font).ToString()
        End Get
        Set(ByVal value As String)
            Me(propName_Font) = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' How blurry should the outline be?
    ''' </summary>
    <JsonProperty(propName_OutlineBlur)> _
    <DefaultValue(2)> _
    <IntegerValidator(MinValue:=0, MaxValue:=8)> _
    Public Property OutlineBlur() As Integer
        Get
            ' The validator attribute only declares the 0 to 8 range; this setter stores the value
            ' as given.
            Return CInt(Me(propName_OutlineBlur))
        End Get
        Set(ByVal value As Integer)
            Me(propName_OutlineBlur) = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Where should the subtitles be displayed from the top of the screen?
    ''' (How far the bottom of the subtitles from the bottom of the screen?)
    ''' Value must be between Position_Min and Position_Max; 0 means most top of screen,
    ''' 100 means most bottom
    ''' </summary>
    <JsonProperty(propName_Position)> _
    <DefaultValue(90)> _
    Public Property Position() As Integer Implements Common.Interfaces.ISubtitleSettings.Position
        Get
            ' An unset value reads as 0 through CInt. GetAlignmentValue reads this value when
            ' Alignment is Auto.
            Return CInt(Me(propName_Position))
        End Get
        Set(ByVal value As Integer)
            Me(propName_Position) = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' How large should the shadow be behind the font? Value
    ''' must be between ShadowMin and ShadowMax; 0 means no shadow.
    ''' </summary>
    <JsonProperty(propName_Shadow)> _
    Public Property Shadow() As Integer Implements Common.Interfaces.ISubtitleSettings.Shadow
        Get
            ' This value is passed as-is to the Default.Shadow field that MakeAssForceStyles
            ' builds.
            Return CInt(Me(propName_Shadow))
        End Get
        Set(ByVal value As Integer)
            Me(propName_Shadow) = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' What color should the shadow be?
    ''' </summary>
    <JsonProperty(propName_ShadowColor)> _
    <DefaultValue("128, 0, 0, 0")> _
    Public Property ShadowColor() As Drawing.Color
        Get
            Dim shadowColor_ As Object = Me(propName_ShadowColor)
            If shadowColor_ Is Nothing Then Return Nothing
            ' The alpha of this color is used in MakeAssForceStyles: it is inverted into the
            ' BackColour alpha byte, so A = 128 becomes 127.
            Return CType(shadowColor_, Drawing.Color)
        End Get
        Set(ByVal value As Drawing.Color)
            Me(propName_ShadowColor) = value
            OnPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' How large should the subtitles be?
    ''' </summary>
    <JsonProperty(propName_Size)> _
    <DefaultValue(5.0)> _
    Public Property Size() As Double Implements Common.Interfaces.ISubtitleSettings.Size
        Get
            ' CDbl of Nothing gives 0, which is below SizeMin, so Size should be set before it is
            ' used.
            Return CDbl(Me(propName_Size))
        End Get
        Set(ByVal Value As Double)
            Me(propName_Size) = Value
            OnPropertyChanged()
        End Set
    End Property
#End Region ' Properties

#Region "Public methods"
    ''' <summary>
    ''' Helper method for converting the position/alignment value to alignment.
    ''' </summary>
    Public Function GetAlignmentValue() As Integer Implements Common.Interfaces.ISubtitleSettings.GetAlignmentValue
        ' An explicit alignment is returned as its enum value. Only Auto falls through to the
        ' Position thresholds: Position 20 gives Bottom, 90 (the declared default) gives Top, and
        ' both 33 and 66 give Center, because the bounds are strict.
        If Me.Alignment <> Common.SubtitleAlignment.Auto Then Return Me.Alignment
        Select Case Me.Position
            Case Is < 33
                Return Common.SubtitleAlignment.Bottom
            Case Is > 66
                Return Common.SubtitleAlignment.Top
            Case Else
                Return Common.SubtitleAlignment.Center
        End Select
    End Function

    ''' <summary>
    ''' This saves through the shared ConfigurationManager. Setting properties alone raises
    ''' PropertyChanged but does not save anything.
    ''' </summary>
    Sub ApplySettings() Implements Common.Interfaces.ISubtitleSettings.ApplySettings
        Common.Configuration.ConfigurationManager.Save()
    End Sub

#End Region ' Public methods

#Region "Private methods"
    ''' <summary>
    ''' The interface carries colors as strings. Both directions go through the typed BorderColor
    ''' property, so setting from a string still raises PropertyChanged.
    ''' </summary>
    Private Property [ISubtitleSettings_BorderColor]() As String Implements Common.Interfaces.ISubtitleSettings.BorderColor
        Get
            Return Common.ColorUtils.ToString(Me.BorderColor)
        End Get
        Set(ByVal Value As String)
            Me.BorderColor = Common.ColorUtils.FromString(Value)
        End Set
    End Property

    ''' <summary>
    ''' Same conversion as the border color, applied to the text color.
    ''' </summary>
    Private Property [ISubtitleSettings_Color]() As String Implements Common.Interfaces.ISubtitleSettings.Color
        Get
            Return Common.ColorUtils.ToString(Me.Color)
        End Get
        Set(ByVal Value As String)
            Me.Color = Common.ColorUtils.FromString(Value)
        End Set
    End Property

    ''' <summary>
    ''' The settings object is its own metadata provider, so the ranges come from this class's
    ''' constants and literals.
    ''' </summary>
    Private ReadOnly Property ISubtitleSettings_MetaData() As Common.Interfaces.ISubtitleSettingsMetadata Implements Common.Interfaces.ISubtitleSettings.MetaData
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Same string conversion; the alpha that the typed ShadowColor holds feeds the BackColour
    ''' alpha in MakeAssForceStyles.
    ''' </summary>
    Private Property [ISubtitleSettings_ShadowColor]() As String Implements Common.Interfaces.ISubtitleSettings.ShadowColor
        Get
            Return Common.ColorUtils.ToString(Me.ShadowColor)
        End Get
        Set(ByVal Value As String)
            Me.ShadowColor = Common.ColorUtils.FromString(Value)
        End Set
    End Property

    ''' <summary>
    ''' The bounds below are fixed values and do not depend on the stored settings.
    ''' </summary>
    Public ReadOnly Property BorderThicknessMax() As Integer Implements Common.Interfaces.ISubtitleSettingsMetadata.BorderThicknessMax
        Get
            Return BORDERTHICKNESS_MAX
        End Get
    End Property

    Public ReadOnly Property BorderThicknessMin() As Integer Implements Common.Interfaces.ISubtitleSettingsMetadata.BorderThicknessMin
        Get
            Return BORDERTHICKNESS_MIN
        End Get
    End Property

    Public ReadOnly Property PositionMax() As Integer Implements Common.Interfaces.ISubtitleSettingsMetadata.PositionMax
        Get
            Return POSITION_MAX
        End Get
    End Property

    Public ReadOnly Property PositionMin() As Integer Implements Common.Interfaces.ISubtitleSettingsMetadata.PositionMin
        Get
            Return POSITION_MIN
        End Get
    End Property

    Public ReadOnly Property ShadowMax() As Integer Implements Common.Interfaces.ISubtitleSettingsMetadata.ShadowMax
        Get
            Return SHADOW_MAX
        End Get
    End Property

    Public ReadOnly Property ShadowMin() As Integer Implements Common.Interfaces.ISubtitleSettingsMetadata.ShadowMin
        Get
            Return SHADOW_MIN
        End Get
    End Property

    ''' <summary>
    ''' The size bounds are literals rather than constants like the other ranges.
    ''' </summary>
    Public ReadOnly Property SizeMax() As Double Implements Common.Interfaces.ISubtitleSettingsMetadata.SizeMax
        Get
            Return 10
        End Get
    End Property

    Public ReadOnly Property SizeMin() As Double Implements Common.Interfaces.ISubtitleSettingsMetadata.SizeMin
        Get
            Return 0.1
        End Get
    End Property

    ''' <summary>
    ''' Reading the font both checks it and normalizes it. Building a FontFamily from the stored
    ''' name yields the family's Name on success. On any exception it logs and returns an empty
    ''' string instead of throwing. Using disposes the GDI+ family.
    ''' </summary>
    Private Property [ISubtitleSettings_Font]() As String Implements Common.Interfaces.ISubtitleSettings.Font
        Get
            Try
                ' Check that Font is valid
                Using ff = New Drawing.FontFamily(Me.Font)
                    Return ff.Name
                End Using
            Catch ex As Exception
                Log.ErrorFormat("Unable to create FontFamily for ""{0}"": {1}", Me.Font, ex.Message)
                Return ""
            End Try
        End Get
        Set(ByVal value As String)
            ' A null or empty name is replaced with the system default font family, so the setter
            ' never builds a FontFamily from an empty string.
            If String.IsNullOrEmpty(value) Then value = System.Drawing.SystemFonts.DefaultFont.FontFamily.Name
            ' An unknown family name makes this constructor throw. That exception is not caught
            ' here and reaches the caller.
            Using ff = New Drawing.FontFamily(value)
                ' On Mono the English name is taken through MonoGetFontName with LCID 1033
                ' (en-US). Exit Property skips the fallback when that succeeds. An
                ' ExternalException, which it raises for a non-zero GDI+ status, is logged, and
                ' control falls through to GetName.
                If Common.Utils.IsRunningOnMono Then
                    Try
                        ' This assigns the typed Font property, so the English name is stored and
                        ' PropertyChanged is raised.
                        Font = PlayerCoreUtils.MonoGetFontName(ff, 1033)
                        Exit Property
                    Catch ex As System.Runtime.InteropServices.ExternalException
                        Log.Warn("Can't get english font name for the FontFamily: ", ex)
                    End Try
                End If
                ' On other platforms, or after the Mono call fails, the standard GetName with the
                ' same en-US LCID supplies the stored name.
                Font = ff.GetName(1033)
            End Using
        End Set
    End Property
#End Region ' Private methods

#Region "Overridden methods"
    ''' <summary>
    ''' This only calls the base reset; it is declared here so that it can implement
    ''' ISubtitleSettings.ResetToDefault.
    ''' </summary>
    Public Overrides Sub ResetToDefault() Implements Common.Interfaces.ISubtitleSettings.ResetToDefault
        MyBase.ResetToDefault()
    End Sub
#End Region ' Overridden methods
End Class ' SubtitleSettings
