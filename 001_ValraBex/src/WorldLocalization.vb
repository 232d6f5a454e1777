' Maps country and language names to .NET cultures and applies them to the current thread. It then
' rewrites that culture's short date format to use slashes and records its day/month/year order in
' a shared field. SetSoftwareCulture turns a language name into a country and calls
' SetGlobalization. SetGlobalization resolves the culture through GetCurrentCountryFormat, sets
' both thread cultures, runs SetMyDateFormat and stores the culture in Options.SoftCulture;
' SetSoftwareCulture then loads the matching font. Option Compare Text makes the Select Case
' string tests case-insensitive. Every function and sub uses On Error Resume Next, so a failure
' shows up as a Nothing result or unchanged state rather than an exception.
Option Compare Text

Imports System.Text.RegularExpressions

''' <summary>
''' Inherits Dates, whose pribenixDateFormats enumeration supplies the values held in
''' CurrentMyDateFormat.
''' </summary>
Public Class WorldLocalization : Inherits Dates

    ''' <summary>
    ''' Alphabetical list of country display names. It is an instance field, not Shared, so each
    ''' WorldLocalization instance builds its own copy of the array.
    ''' </summary>
    Public Countries() As String = {"Afghanistan", _
                                  "Albania", _
                                  "Algeria", _
                                  "Andorra", _
                                  "Angola", _
                                  "Antigua", _
                                  "Argentina", _
                                  "Armenia", _
                                  "Australia", _
                                  "Austria", _
                                  "Azerbaijan", _
                                  "Bahamas", _
                                  "Bahrain", _
                                  "Bangladesh", _
                                  "Barbados", _
                                  "Belarus", _
                                  "Belgium", _
                                  "Belize", _
                                  "Benin", _
                                  "Bhutan", _
                                  "Bolivia", _
                                  "Bosnia Herzegovina", _
                                  "Botswana", _
                                  "Brazil", _
                                  "Brunei", _
                                  "Bulgaria", _
                                  "Burkina", _
                                  "Burundi", _
                                  "Cambodia", _
                                  "Cameroon", _
                                  "Canada", _
                                  "Cape Verde", _
                                  "Central African Rep", _
                                  "Chad", _
                                  "Chile", _
                                  "China", _
                                  "Colombia", _
                                  "Comoros", _
                                  "Congo", _
                                  "Congo Democratic Rep", _
                                  "Costa Rica", _
                                  "Croatia", _
                                  "Cuba", _
                                  "Cyprus", _
                                  "Czech Republic", _
                                  "Denmark", _
                                  "Djibouti", _
                                  "Dominica", _
                                  "Dominican Republic", _
                                  "East Timor", _
                                  "Ecuador", _
                                  "Egypt", _
                                  "El Salvador", _
                                  "Equatorial Guinea", _
                                  "Eritrea", _
                                  "Estonia", _
                                  "Ethiopia", _
                                  "Fiji", _
                                  "Finland", _
                                  "France", _
                                  "Gabon", _
                                  "Gambia", _
                                  "Georgia", _
                                  "Germany", _
                                  "Ghana", _
                                  "Greece", _
                                  "Grenada", _
                                  "Guatemala", _
                                  "Guinea", _
                                  "Guinea-Bissau", _
                                  "Guyana", _
                                  "Haiti", _
                                  "Honduras", _
                                  "Hungary", _
                                  "Iceland", _
                                  "India", _
                                  "Indonesia", _
                                  "Iran", _
                                  "Iraq", _
                                  "Ireland Republic", _
                                  "Israel", _
                                  "Italy", _
                                  "Ivory Coast", _
                                  "Jamaica", _
                                  "Japan", _
                                  "Jordan", _
                                  "Kazakhstan", _
                                  "Kenya", _
                                  "Kiribati", _
                                  "Korea North", _
                                  "Korea South", _
                                  "Kosovo", _
                                  "Kuwait", _
                                  "Kyrgyzstan", _
                                  "Laos", _
                                  "Latvia", _
                                  "Lebanon", _
                                  "Lesotho", _
                                  "Liberia", _
                                  "Libya", _
                                  "Liechtenstein", _
                                  "Lithuania", _
                                  "Luxembourg", _
                                  "Macedonia", _
                                  "Madagascar", _
                                  "Malawi", _
                                  "Malaysia", _
                                  "Maldives", _
                                  "Mali", _
                                  "Malta", _
                                  "Marshall Islands", _
                                  "Mauritania", _
                                  "Mauritius", _
                                  "Mexico", _
                                  "Micronesia", _
                                  "Moldova", _
                                  "Monaco", _
                                  "Mongolia", _
                                  "Montenegro", _
                                  "Morocco", _
                                  "Mozambique", _
                                  "Myanmar Burma", _
                                  "Namibia", _
                                  "Nauru", _
                                  "Nepal", _
                                  "Netherlands", _
                                  "New Zealand", _
                                  "Nicaragua", _
                                  "Niger", _
                                  "Nigeria", _
                                  "Norway", _
                                  "Oman", _
                                  "Pakistan", _
                                  "Palau", _
                                  "Panama", _
                                  "Papua New Guinea", _
                                  "Paraguay", _
                                  "Peru", _
                                  "Philippines", _
                                  "Poland", _
                                  "Portugal", _
                                  "Qatar", _
                                  "Romania", _
                                  "Russian Federation", _
                                  "Rwanda", _
                                  "St Kitts & Nevis", _
                                  "St Lucia", _
                                  "Saint Vincent & the Grenadines", _
                                  "Samoa", _
                                  "San Marino", _
                                  "Sao Tome & Principe", _
                                  "Saudi Arabia", _
                                  "Senegal", _
                                  "Serbia", _
                                  "Seychelles", _
                                  "Sierra Leone", _
                                  "Singapore", _
                                  "Slovakia", _
                                  "Slovenia", _
                                  "Solomon Islands", _
                                  "Somalia", _
                                  "South Africa", _
                                  "Spain", _
                                  "Sri Lanka", _
                                  "Sudan", _
                                  "Suriname", _
                                  "Swaziland", _
                                  "Sweden", _
                                  "Switzerland", _
                                  "Syria", _
                                  "Taiwan", _
                                  "Tajikistan", _
                                  "Tanzania", _
                                  "Thailand", _
                                  "Togo", _
                                  "Tonga", _
                                  "Trinidad & Tobago", _
                                  "Tunisia", _
                                  "Turkey", _
                                  "Turkmenistan", _
                                  "Tuvalu", _
                                  "Uganda", _
                                  "Ukraine", _
                                  "United Arab Emirates", _
                                  "United Kingdom", _
                                  "United States", _
                                  "Uruguay", _
                                  "Uzbekistan", _
                                  "Vanuatu", _
                                  "Vatican City", _
                                  "Venezuela", _
                                  "Vietnam", _
                                  "Yemen", _
                                  "Zambia", _
                                  "Zimbabwe"}
    ''' <summary>
    ''' Shared backing store for the detected date order. SetMyDateFormat writes it, and it keeps
    ''' its previous value whenever SetMyDateFormat finds no matching order.
    ''' </summary>
    Private Shared vCurrentMyDateFormat As Dates.pribenixDateFormats
    ''' <summary>
    ''' Exposes the date order found by the last SetGlobalization call. Because it is Shared, every
    ''' instance reads the same value, and an external set is overwritten on the next
    ''' SetGlobalization.
    ''' </summary>
    Public Shared Property CurrentMyDateFormat() As Dates.pribenixDateFormats
        Get
            Return vCurrentMyDateFormat
        End Get
        Set(ByVal Value As Dates.pribenixDateFormats)
            vCurrentMyDateFormat = Value
        End Set
    End Property

    ''' <summary>
    ''' Resolves a country or language name to a specific culture through a fixed table, then a name
    ''' search, then en-US. A few countries pick between their cultures by looking at the installed
    ''' Windows UI culture.
    ''' </summary>
    Public Shared Function GetCurrentCountryFormat(ByVal Kountry As String) As System.Globalization.CultureInfo
        On Error Resume Next
        ' Under Option Compare Text these labels match without regard to case, so "usa", "USA" and
        ' "Usa" all return en-US.
        Select Case Kountry
            Case "US", "USA", "United States", "English"
                Return New System.Globalization.CultureInfo("en-US")
            Case "UK", "Great Britain", "United Kingdom", "England"
                Return New System.Globalization.CultureInfo("en-GB")
            Case "Australia"
                Return New System.Globalization.CultureInfo("en-AU")
            Case "Germany"
                Return New System.Globalization.CultureInfo("de-DE")
            Case "France"
                Return New System.Globalization.CultureInfo("fr-FR")
            Case "Brazil"
                Return New System.Globalization.CultureInfo("pt-BR")
            Case "Belgium"
                ' For multi-language countries the installed UI culture decides the result only
                ' when it is one of that country's listed cultures. Any other installed culture
                ' gets the first-listed default, e.g. an nl-NL system asking for "Belgium" gets
                ' fr-BE.
                Select Case System.Globalization.CultureInfo.InstalledUICulture.Name
                    Case "fr-BE"
                        Return (New System.Globalization.CultureInfo("fr-BE"))
                    Case "nl-BE"
                        Return (New System.Globalization.CultureInfo("nl-BE"))
                    Case Else
                        Return (New System.Globalization.CultureInfo("fr-BE"))
                End Select
            Case "Mexico"
                Return (New System.Globalization.CultureInfo("es-MX"))
            Case "Portugal"
                Return (New System.Globalization.CultureInfo("pt-PT"))
            Case "Turkey"
                Return (New System.Globalization.CultureInfo("tr-TR"))
            Case "Austria"
                Return (New System.Globalization.CultureInfo("de-AT"))
            Case "Canada"
                Select Case System.Globalization.CultureInfo.InstalledUICulture.Name
                    Case "en-CA"
                        Return (New System.Globalization.CultureInfo("en-CA"))
                    Case "fr-CA"
                        Return (New System.Globalization.CultureInfo("fr-CA"))
                    Case Else
                        Return (New System.Globalization.CultureInfo("en-CA"))
                End Select
            Case "Ireland"
                Select Case System.Globalization.CultureInfo.InstalledUICulture.Name
                    Case "en-IE"
                        Return (New System.Globalization.CultureInfo("en-IE"))
                    Case "ga-IE"
                        Return (New System.Globalization.CultureInfo("ga-IE"))
                    Case Else
                        Return (New System.Globalization.CultureInfo("en-IE"))
                End Select
            Case "Italy"
                Return (New System.Globalization.CultureInfo("it-IT"))
            Case "Spain"
                Return (New System.Globalization.CultureInfo("es-ES"))
            Case "Switzerland"
                Select Case System.Globalization.CultureInfo.InstalledUICulture.Name
                    Case "de-CH"
                        Return (New System.Globalization.CultureInfo("de-CH"))
                    Case "it-CH"
                        Return (New System.Globalization.CultureInfo("it-CH"))
                    Case "fr-CH"
                        Return (New System.Globalization.CultureInfo("fr-CH"))
                    Case Else
                        Return (New System.Globalization.CultureInfo("de-CH"))
                End Select
            Case "China", "Chinese"
                Return (New System.Globalization.CultureInfo("zh-CN"))
            Case "Norway"
                Return (New System.Globalization.CultureInfo("nb-NO"))
            Case "Sweden"
                Return (New System.Globalization.CultureInfo("sv-SE"))
            Case "Ukraine"
                Return (New System.Globalization.CultureInfo("uk-UA"))
            Case "Taiwan"
                Return (New System.Globalization.CultureInfo("zh-TW"))
            Case "Hong Kong"
                Return (New System.Globalization.CultureInfo("zh-HK"))
            Case "Russia"
                Return (New System.Globalization.CultureInfo("ru-RU"))
            Case "Romania"
                Return (New System.Globalization.CultureInfo("ro-RO"))
            Case "Puerto Rico"
                Return (New System.Globalization.CultureInfo("es-PR"))
            Case "Poland", "Polska"
                Return (New System.Globalization.CultureInfo("pl-PL"))
            Case "Peru"
                Return (New System.Globalization.CultureInfo("es-PE"))
            Case "New Zealand"
                Select Case System.Globalization.CultureInfo.InstalledUICulture.Name
                    Case "en-NZ"
                        Return (New System.Globalization.CultureInfo("en-NZ"))
                    Case "mi-NZ"
                        Return (New System.Globalization.CultureInfo("mi-NZ"))
                    Case Else
                        Return (New System.Globalization.CultureInfo("en-NZ"))
                End Select
            Case "Netherlands"
                Select Case System.Globalization.CultureInfo.InstalledUICulture.Name
                    Case "nl-NL"
                        Return (New System.Globalization.CultureInfo("nl-NL"))
                    Case "fy-NL"
                        Return (New System.Globalization.CultureInfo("fy-NL"))
                    Case Else
                        Return (New System.Globalization.CultureInfo("nl-NL"))
                End Select
            Case "Japan"
                Return (New System.Globalization.CultureInfo("ja-JP"))
            Case "Korea"
                Return (New System.Globalization.CultureInfo("ko-KR"))
            Case "Hungary"
                Return (New System.Globalization.CultureInfo("hu-HU"))
            Case "Greece"
                Return (New System.Globalization.CultureInfo("el-GR"))
            Case "Finland"
                Select Case System.Globalization.CultureInfo.InstalledUICulture.Name
                    Case "fi-FI"
                        Return (New System.Globalization.CultureInfo("fi-FI"))
                    Case "sv-FI"
                        Return (New System.Globalization.CultureInfo("sv-FI"))
                    Case "se-FI"
                        Return (New System.Globalization.CultureInfo("se-FI"))
                    Case Else
                        Return (New System.Globalization.CultureInfo("fi-FI"))
                End Select
            Case "Denmark"
                Return (New System.Globalization.CultureInfo("da-DK"))
            Case "Chile"
                Return (New System.Globalization.CultureInfo("es-CL"))
            Case "Czech Republic", "Czech"
                Return (New System.Globalization.CultureInfo("cs-CZ"))
            Case "Bulgaria"
                Return (New System.Globalization.CultureInfo("bg-BG"))
            Case Else
                ' Names without an explicit case are searched as substrings of each specific
                ' culture's English name or culture code, case-insensitively. The first culture in
                ' GetCultures order wins, e.g. "Egypt" matches a culture whose English name is
                ' "Arabic (Egypt)".
                Dim info As System.Globalization.CultureInfo
                For Each info In System.Globalization.CultureInfo.GetCultures(System.Globalization.CultureTypes.SpecificCultures)
                    If (InStr(info.EnglishName, Kountry, CompareMethod.Text) > 0) Or (InStr(info.Name, Kountry, CompareMethod.Text) > 0) Then
                        Return (info)
                    End If
                Next
                ' Reached only when no specific culture's English name or code contains the input.
                Return (New System.Globalization.CultureInfo("en-US"))
        End Select
    End Function


    ''' <summary>
    ''' Returns the English region name for a culture, e.g. en-GB gives "United Kingdom".
    ''' </summary>
    Public Shared Function GetCurrentCountry(ByVal Kulture As System.Globalization.CultureInfo) As String
        On Error Resume Next
        ' RegionInfo needs a specific culture name. For a neutral culture such as "en" the
        ' constructor raises, the error is skipped, info stays Nothing and the function returns
        ' Nothing.
        Dim info As New System.Globalization.RegionInfo(Kulture.Name)
        Return info.EnglishName
    End Function


    ''' <summary>
    ''' Reports whether two short date patterns have the same component order, ignoring separators
    ''' and the length of each field. Example: "MM/dd/yyyy" and "M/d/yy" both reduce to "mdy" and
    ''' compare equal.
    ''' </summary>
    Public Shared Function CompareShortDatePatterns(ByVal FirstPattern As String, ByVal SecondPattern As String) As Boolean

        On Error Resume Next

        ' Only a pattern without "/" has the current culture's separator swapped for "/". After
        ' SetMyDateFormat has run that separator is itself "/", so a pattern such as "dd.MM.yyyy"
        ' keeps its dots at this step.
        If (InStr(FirstPattern, "/", CompareMethod.Text) = 0) Then
            FirstPattern = Regex.Replace(FirstPattern, Regex.Escape(Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.DateSeparator), "/")
        End If
        If (InStr(SecondPattern, "/", CompareMethod.Text) = 0) Then
            SecondPattern = Regex.Replace(SecondPattern, Regex.Escape(Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.DateSeparator), "/")
        End If
        ' Collapses any run of two or more of the same letter to one, ignoring case, so "yyyy" and
        ' "yy" both become "y". A single "M" is left in upper case until the LCase below.
        FirstPattern = Regex.Replace(FirstPattern, "m{2,}", "m", RegexOptions.IgnoreCase)
        FirstPattern = Regex.Replace(FirstPattern, "d{2,}", "d", RegexOptions.IgnoreCase)
        FirstPattern = Regex.Replace(FirstPattern, "y{2,}", "y", RegexOptions.IgnoreCase)
        SecondPattern = Regex.Replace(SecondPattern, "m{2,}", "m", RegexOptions.IgnoreCase)
        SecondPattern = Regex.Replace(SecondPattern, "d{2,}", "d", RegexOptions.IgnoreCase)
        SecondPattern = Regex.Replace(SecondPattern, "y{2,}", "y", RegexOptions.IgnoreCase)

        ' Slashes are removed and the text is lower-cased, leaving just the order letters, e.g.
        ' "d/m/y" becomes "dmy".
        FirstPattern = LCase(Replace(FirstPattern, "/", ""))
        SecondPattern = LCase(Replace(SecondPattern, "/", ""))

        ' The reduced second pattern is used as a regular expression, so the result is True
        ' whenever it occurs anywhere inside the reduced first pattern, not only on exact
        ' equality.
        Return (Regex.IsMatch(FirstPattern, SecondPattern, RegexOptions.IgnoreCase))
    End Function
    ''' <summary>
    ''' Applies the given culture to the calling thread only, as both formatting and UI culture;
    ''' other threads keep their own cultures. Kulture should be writable: on a read-only culture
    ''' the date-format changes in SetMyDateFormat raise and are skipped.
    ''' </summary>
    Public Shared Sub SetGlobalization(ByVal Kulture As System.Globalization.CultureInfo)
        On Error Resume Next
        Threading.Thread.CurrentThread.CurrentCulture = Kulture
        Threading.Thread.CurrentThread.CurrentUICulture = Kulture
        ' Must follow the two thread assignments, since SetMyDateFormat reads and edits the
        ' thread's current cultures.
        SetMyDateFormat()
        ' Runs last, so Options.SoftCulture receives the culture after SetMyDateFormat has changed
        ' its separator and short date pattern.
        Options.SoftCulture = Kulture
    End Sub

    ''' <summary>
    ''' Applies the installed Windows UI culture with the same steps as the other overloads. The
    ''' installed culture is read-only, so a writable copy of it is applied.
    ''' </summary>
    Public Shared Sub SetGlobalization(ByVal UseSystem As Boolean)
        ' The UseSystem argument is not read; any call applies the installed culture.
        On Error Resume Next
        Dim Kulture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.InstalledUICulture.Clone()
        Threading.Thread.CurrentThread.CurrentCulture = Kulture
        Threading.Thread.CurrentThread.CurrentUICulture = Kulture
        SetMyDateFormat()
        Options.SoftCulture = Kulture
    End Sub

    Public Shared Sub SetGlobalization(ByVal Country As String)
        On Error Resume Next
        ' GetCurrentCountryFormat returns Nothing when a culture constructor fails, so a writable
        ' copy of the installed UI culture is the fallback here.
        Dim Kulture As System.Globalization.CultureInfo = GetCurrentCountryFormat(Country)
        If Kulture Is Nothing Then
            Kulture = System.Globalization.CultureInfo.InstalledUICulture.Clone()
        End If
        Threading.Thread.CurrentThread.CurrentCulture = Kulture
        Threading.Thread.CurrentThread.CurrentUICulture = Kulture
        SetMyDateFormat()
        Options.SoftCulture = Kulture
    End Sub

    ''' <summary>
    ''' Forces "/" as the date separator on both thread cultures, then classifies the short date
    ''' pattern's field order into CurrentMyDateFormat. Example: de-DE "dd.MM.yyyy" becomes
    ''' "dd/MM/yyyy", splits into "dd","mm","yyyy" and gives dmy; en-US "M/d/yyyy" gives mdy.
    ''' </summary>
    Private Shared Sub SetMyDateFormat()
        On Error Resume Next

        ' The UI culture is changed first. When both thread cultures are the same object, as
        ' SetGlobalization sets them, the second block below repeats the same edits harmlessly.
        With Threading.Thread.CurrentThread.CurrentUICulture.DateTimeFormat
            .DateSeparator = "/"
            ' Only "." and "-" are turned into "/". Patterns using other separators keep them, and
            ' the split below then yields fewer parts.
            .ShortDatePattern = Replace(.ShortDatePattern, ".", "/")
            .ShortDatePattern = Replace(.ShortDatePattern, "-", "/")
        End With
        With Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat
            .DateSeparator = "/"
            .ShortDatePattern = Replace(.ShortDatePattern, ".", "/")
            .ShortDatePattern = Replace(.ShortDatePattern, "-", "/")
        End With
        ' Lower-casing lets a single "d", "m" or "y" test find "MM", "dd" or "yyyy" in any case
        ' form.
        Dim DateArray() As String = Split(LCase(Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern), "/")
        ' Cases are tried in order, and mdy is checked before the looser md case, so a full
        ' month/day/year pattern is never classified as md. With And, every InStr in a case is
        ' evaluated, so a pattern with fewer than three parts raises on DateArray(2), and that
        ' error is skipped.
        Select Case True
            Case InStr(DateArray(0), "d") > 0 And InStr(DateArray(1), "m") > 0 And InStr(DateArray(2), "y") > 0
                vCurrentMyDateFormat = pribenixDateFormats.dmy
            Case InStr(DateArray(0), "m") > 0 And InStr(DateArray(1), "d") > 0 And InStr(DateArray(2), "y") > 0
                vCurrentMyDateFormat = pribenixDateFormats.mdy
            Case InStr(DateArray(0), "y") > 0 And InStr(DateArray(1), "m") > 0 And InStr(DateArray(2), "d") > 0
                vCurrentMyDateFormat = pribenixDateFormats.ymd
            ' Matches when only the first two parts are month then day and the third part holds no
            ' "y", e.g. "MM/dd/" split into three parts. When no case matches, the previous format
            ' is kept.
            Case InStr(DateArray(0), "m") > 0 And InStr(DateArray(1), "d") > 0
                vCurrentMyDateFormat = pribenixDateFormats.md
        End Select
    End Sub

    ''' <summary>
    ''' Maps a UI language name to a country for SetGlobalization and then loads that language's
    ''' font from the "Options\GeneralFont" settings. Culture is applied before the font is read.
    ''' Under Option Compare Text, "english" selects the same branch as "English".
    ''' </summary>
    Public Shared Sub SetSoftwareCulture(ByVal Language As String)
        On Error Resume Next
        ' Helper.MyLang is stored before the match, so it keeps the caller's text even when that
        ' text falls through to the default branch.
        Helper.MyLang = Language
        Select Case Helper.MyLang
            Case "English"
                SetGlobalization("United States")
                Options.GetFont("Options\GeneralFont", "GridFont", True)
            Case "French"
                SetGlobalization("France")
                Options.GetFont("Options\GeneralFont", "FrenchFont", True)
            Case "German"
                SetGlobalization("Germany")
                Options.GetFont("Options\GeneralFont", "GermanFont", True)
            Case "Spanish"
                SetGlobalization("Spain")
                Options.GetFont("Options\GeneralFont", "SpanishFont", True)
            Case "Portuguese"
                SetGlobalization("Portugal")
                Options.GetFont("Options\GeneralFont", "PortugueseFont", True)
            Case "Italian"
                SetGlobalization("Italy")
                Options.GetFont("Options\GeneralFont", "ItalianFont", True)
            Case "Danish"
                ' "Danish" has no label in GetCurrentCountryFormat, so the culture comes from that
                ' function's English-name substring search rather than from its "Denmark" case.
                SetGlobalization("Danish")
                Options.GetFont("Options\GeneralFont", "DanishFont", True)
            Case "Korean"
                SetGlobalization("Korea")
                Options.GetFont("Options\GeneralFont", "KoreanFont", True)
            Case "Swedish"
                SetGlobalization("Sweden")
                Options.GetFont("Options\GeneralFont", "SwedishFont", True)
            Case "Japanese"
                SetGlobalization("Japan")
                Options.GetFont("Options\GeneralFont", "JapaneseFont", True)
            Case "Norwegian"
                SetGlobalization("Norway")
                Options.GetFont("Options\GeneralFont", "NorwegianFont", True)
            Case "Polish"
                SetGlobalization("Poland")
                Options.GetFont("Options\GeneralFont", "PolishFont", True)
            Case "Chinese Simplified"
                SetGlobalization("China")
                Options.GetFont("Options\GeneralFont", "ChineseSimplifiedFont", True)
            Case "Chinese Traditional"
                SetGlobalization("Taiwan")
                Options.GetFont("Options\GeneralFont", "ChineseTraditionalFont", True)
            ' Any unlisted language gets the same culture and font as English.
            Case Else
                SetGlobalization("United States")
                Options.GetFont("Options\GeneralFont", "GridFont", True)
        End Select

    End Sub

    ''' <summary>
    ''' Returns the calling thread's current culture, which is what SetGlobalization set only if it
    ''' ran on this same thread.
    ''' </summary>
    Public Shared Function GetSoftwareCulture() As System.Globalization.CultureInfo
        On Error Resume Next
        Return Threading.Thread.CurrentThread.CurrentCulture
    End Function

End Class
