' Maps three-letter ISO 639-2 language codes to display names, ignoring case. The shared
' constructor walks the framework's neutral, specific and installed Win32 cultures once. For each
' new three-letter code it switches a specific culture to its neutral culture by two-letter code
' and strips any parenthesized part from the display name. ToLanguageName then does a lookup,
' returning the code itself when it is unknown.
Imports TalvoMex.I264Player.Common.Diagnostics
Imports System.Collections.Generic
Imports System.Globalization

''' <summary>
'''  Internal use only.
''' </summary>
Friend NotInheritable Class ISO639_2LanguageNameMapping
	Private Shared ReadOnly _mapping As Dictionary(Of String, String)

	Shared Sub New()
		Dim cultures As CultureInfo() = CultureInfo.GetCultures(CultureTypes.NeutralCultures Or CultureTypes.SpecificCultures Or CultureTypes.InstalledWin32Cultures)
		' One spare slot for the "chi" alias added below.
		_mapping = New Dictionary(Of String, String)(cultures.Length + 1, StringComparer.InvariantCultureIgnoreCase)

           For Each culture As CultureInfo In cultures
               Dim languageCode As String = culture.ThreeLetterISOLanguageName
               ' The first culture seen for a code wins; skipping repeats also keeps Add from
               ' throwing.
               If _mapping.ContainsKey(languageCode) Then
                   Continue For
               End If

               If Not culture.IsNeutralCulture Then
                   culture = TryGetNeutralCulture(culture)
               End If

               Dim languageName As String = ExtractLanguageName(culture.DisplayName)
               _mapping.Add(languageCode, languageName)

               ' ISO 639-2 has two codes for Chinese, so the bibliographic "chi" gets the same
               ' name as "zho".
               If languageCode.ToLowerInvariant().Equals("zho") Then
                   _mapping.Add("chi", languageName)
               End If
           Next culture
       End Sub

       Private Shared Function ExtractLanguageName(ByVal name As String) As String
           If String.IsNullOrEmpty(name) Then
               Throw New ArgumentException("name is nothing or empty.", "name")
           End If

           ' "English (United States)" becomes "English". The full-width parenthesis is only
           ' looked for when no ASCII one exists.
           Dim index As Integer = name.IndexOf("(")
           If index < 0 Then
               index = name.IndexOf("（")
               If index < 0 Then
                   Return name
               End If
           End If

           Return name.Substring(0, index).Trim()
       End Function

       Private Shared Function TryGetNeutralCulture(ByVal culture As CultureInfo) As CultureInfo
           Try
               ' Example: "en-US" becomes "en". On failure the specific culture is kept, and its
               ' region suffix is still trimmed by ExtractLanguageName.
               Return CultureInfo.GetCultureInfo(culture.TwoLetterISOLanguageName)
           Catch ex As Exception
               Return culture
           End Try
       End Function

       Public Shared Function ToLanguageName(ByVal languageCode As String) As String
           If String.IsNullOrEmpty(languageCode) Then
               Throw New ArgumentException("languageCode is nothing or empty.", "languageCode")
           End If

           Dim languageName = String.Empty
           ' The comparer ignores case, so "DEU" finds the "deu" entry.
           If Not _mapping.TryGetValue(languageCode, languageName) Then
               Return languageCode
           End If

           Return languageName
       End Function

       Private Sub New()
       End Sub
   End Class
