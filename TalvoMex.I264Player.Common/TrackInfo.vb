''' <summary>
''' All five properties carry the DataMember marker; ToString output and the Type-Id-Name-Language
''' constructor are not part of that data.
''' </summary>
<Serializable()> _
Public Class TrackInfo

    <DataMember()>
    Public Property Type() As TrackType
        Get
            Return _type
        End Get
        Set(value As TrackType)
            _type = value
        End Set
    End Property
    Private _type As TrackType

    <DataMember()>
    Public Property TrackId() As Integer
        Get
            Return _trackId
        End Get
        Set(value As Integer)
            _trackId = value
        End Set
    End Property
    Private _trackId As Integer

    <DataMember()>
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property
    Private _name As String

    ''' <summary>
    ''' All tracks with same language should shared a same translation.
    ''' </summary>
    ''' <value>3-letters ISO 639-2 language code, in lowercase.</value>
    <DataMember()>
    Public Property Language() As String
        Get
            Return _language
        End Get
        Set(value As String)
            _language = value
        End Set
    End Property
    Private _language As String

    <DataMember()>
    Public Property LanguageDisplayName() As String
        Get
            Return _languageDisplayName
        End Get
        Set(value As String)
            _languageDisplayName = value
        End Set
    End Property
    Private _languageDisplayName As String

    ''' <summary>
    ''' If a stream has no name/lang, displayed value should be "type + id";
    ''' if only has name, displayed value should be name; 
    ''' if only has lang, displayed value should be lang;
    ''' if has both name and lang, displayed value should be "name (lang)".
    ''' </summary>
    Public Overloads Overrides Function ToString() As String
        ' Nothing and "" both count as missing.
        Dim hasNoName As Boolean = String.IsNullOrEmpty(Name)
        Dim hasNoLanguageDisplayName As Boolean = String.IsNullOrEmpty(LanguageDisplayName)
        If hasNoName AndAlso hasNoLanguageDisplayName Then
            ' The enum member name, then one space, then the id.
            Return String.Format("{0} {1}", Type.ToString(), TrackId)
        ElseIf hasNoName Then
            Return LanguageDisplayName
        ElseIf hasNoLanguageDisplayName Then
            Return Name
        Else
            ' E.g. Name "Commentary" and display name "English" give "Commentary (English)".
            Return String.Format("{0} ({1})", Name, LanguageDisplayName)
        End If
    End Function

    ''' <summary>
    ''' Leaves every string Nothing and the id 0, so ToString returns the type name followed by "
    ''' 0".
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(id As Integer, type As TrackType, name As String, language As String)
        Me._trackId = id
        Me.Type = type
        Me.Name = name
        Me.Language = language

        ' "und" (ISO 639-2 undetermined) is matched in any case; Nothing, "" and "und" all give an
        ' empty display name, so ToString falls back to Name or type and id.
        If String.IsNullOrEmpty(language) OrElse language.ToLowerInvariant().Equals("und") Then
            Me._languageDisplayName = ""
        Else
            ' Computed once here; setting Language later does not update LanguageDisplayName.
            Me._languageDisplayName= ISO639_2LanguageNameMapping.ToLanguageName(Me._language)
        End If
    End Sub

End Class
