' Declares subtitle appearance settings together with their numeric limits. ISubtitleSettings
' holds position, size, border, font, colours, shadow and alignment, raises PropertyChanged, and
' has ApplySettings and ResetToDefault.
Namespace Interfaces
    Public Interface ISubtitleSettings
        Property Position() As Integer

        Property Size() As Double

        Property BorderThickness() As Integer

        Property Font() As String

        Property Alignment() As SubtitleAlignment

        Property Color() As String

        Property BorderColor() As String

        Property Shadow() As Integer

        Property ShadowColor() As String

        ReadOnly Property MetaData() As ISubtitleSettingsMetadata

        Sub ApplySettings()

        Sub ResetToDefault()

        Event PropertyChanged As EventHandler

        Function GetAlignmentValue() As Integer
    End Interface

    ''' <summary>
    ''' Min and max pairs giving the allowed range of each numeric property of ISubtitleSettings.
    ''' </summary>
    Public Interface ISubtitleSettingsMetadata

        ReadOnly Property PositionMax() As Integer

        ReadOnly Property PositionMin() As Integer


        ReadOnly Property SizeMax() As Double

        ReadOnly Property SizeMin() As Double


        ReadOnly Property BorderThicknessMax() As Integer

        ReadOnly Property BorderThicknessMin() As Integer

        ReadOnly Property ShadowMin() As Integer

        ReadOnly Property ShadowMax() As Integer

    End Interface
End Namespace
