' Maps free-form country names to lowercase flag codes and loads the matching PNG flags embedded
' in the assembly. The constructor fills two name-to-code dictionaries. One comes from an embedded
' JSON resource and the other from a hard-coded alias table, which lookup consults first. Every
' name passes through NormalizeCountryName before it is stored or looked up, so keys are
' accent-free, lowercase and punctuation-folded. When a direct match fails, lookup retries with
' the bracketed text removed. Codes are memoized per normalized name and decoded images per folder
' and code, misses included, so each image key is read from resources at most once per instance.
Imports System.IO
Imports System.Globalization
Imports System.Reflection
Imports System.Text
Imports Newtonsoft.Json.Linq

Public Class CountryFlagResolver
    ''' <summary>
    ''' Used when a caller passes no folder or a blank one; NormalizeResourceFolder turns any
    ''' slashes in it into dots to match manifest resource names.
    ''' </summary>
    Public Const DefaultFlagResourceFolder As String = "flags-png-22x16"
    ''' <summary>
    ''' Only used when a caller passes it explicitly; lookup treats it like any other folder string.
    ''' </summary>
    Public Const TickerFlagResourceFolder As String = "flags-png-50h"

    Private ReadOnly baseDirectory As String
    Private ReadOnly resourceAssembly As Assembly
    ''' <summary>
    ''' Filled from flag-country-map.json and keyed by normalized name; the first JSON entry for a
    ''' given key wins.
    ''' </summary>
    Private ReadOnly countryCodeByName As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Consulted before countryCodeByName, so an alias overrides the JSON map for the same
    ''' normalized name.
    ''' </summary>
    Private ReadOnly aliasCodeByName As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Keyed by BuildImageCacheKey; a Nothing value marks a code whose image was missing or failed
    ''' to decode, so it is not retried.
    ''' </summary>
    Private ReadOnly imageByResourceKey As New Dictionary(Of String, Image)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Memo of lookup results per normalized name, including Nothing for names that matched neither
    ''' dictionary.
    ''' </summary>
    Private ReadOnly codeByCountryCache As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' Shared by all instances, so each distinct key in missingCountriesLogged is recorded once per
    ''' process rather than once per resolver.
    ''' </summary>
    Private Shared ReadOnly missingCountryLogLock As New Object()
    Private Shared ReadOnly missingCountriesLogged As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' Loads the JSON map before the aliases, but they fill separate dictionaries; alias precedence
    ''' comes from the lookup order in GetFlagCodeForCountry, not from this call order.
    ''' </summary>
    Public Sub New(baseDirectory As String)
        Me.baseDirectory = baseDirectory
        Me.resourceAssembly = Assembly.GetExecutingAssembly()
        LoadCountryMap()
        LoadAliases()
    End Sub

    Public Function GetFlagImageForCountry(country As String) As Image
        Return GetFlagImageForCountry(country, DefaultFlagResourceFolder)
    End Function

    ''' <summary>
    ''' Every caller asking for the same folder and code receives the same cached Bitmap instance.
    ''' </summary>
    Public Function GetFlagImageForCountry(country As String, resourceFolder As String) As Image
        Dim flagCode = GetFlagCodeForCountry(country)
        If String.IsNullOrWhiteSpace(flagCode) Then
            LogMissingCountry(country)
            Return Nothing
        End If

        Dim cacheKey = BuildImageCacheKey(resourceFolder, flagCode)
        Dim cached As Image = Nothing
        ' A hit may hold Nothing from an earlier miss, which is returned without touching the
        ' resources again.
        If imageByResourceKey.TryGetValue(cacheKey, cached) Then Return cached

        Try
            Using stream = OpenEmbeddedResourceForFlag(resourceFolder, flagCode)
                If stream IsNot Nothing Then
                    Using bitmap = Image.FromStream(stream)
                        ' Image.FromStream keeps reading from its stream, so a detached Bitmap
                        ' copy is cached before both the decoded image and the stream are
                        ' disposed.
                        Dim copy As New Bitmap(bitmap)
                        imageByResourceKey(cacheKey) = copy
                        Return copy
                    End Using
                End If
            End Using

            ' Reached when no manifest resource name ends with folder.code.png; passing the code
            ' keys this miss apart from an unknown-country miss for the same name.
            LogMissingCountry(country, flagCode)
            imageByResourceKey(cacheKey) = Nothing
            Return Nothing
        Catch ex As Exception
            Logger.WriteDebug("CountryFlagResolver: failed to load flag image for code " & flagCode & ". ex=" & ex.Message, LogLevel.Warn)
            imageByResourceKey(cacheKey) = Nothing
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds only a name, e.g. code "gb-eng" gives "gb-eng.png"; it checks neither that such a
    ''' file or resource exists nor records a miss.
    ''' </summary>
    Public Function GetFlagFileNameForCountry(country As String) As String
        Dim flagCode = GetFlagCodeForCountry(country)
        If String.IsNullOrWhiteSpace(flagCode) Then Return Nothing
        Return flagCode.ToLowerInvariant() & ".png"
    End Function

    ''' <summary>
    ''' Runs the private lookup unchanged, so it reads and fills codeByCountryCache exactly as the
    ''' image methods do.
    ''' </summary>
    Public Function DebugGetFlagCodeForCountry(country As String) As String
        Return GetFlagCodeForCountry(country)
    End Function

    ''' <summary>
    ''' Tries the alias table, then the JSON map, on the normalized name; if both miss, it retries
    ''' without bracketed parts. For "Germany (DL)" the key "germany dl" misses, RemoveBracketParts
    ''' gives "Germany", the alias "germany" yields "de", and "de" is cached under "germany dl".
    ''' </summary>
    Private Function GetFlagCodeForCountry(country As String) As String
        If String.IsNullOrWhiteSpace(country) Then Return Nothing

        Dim normalizedCountry = NormalizeCountryName(country)
        If String.IsNullOrWhiteSpace(normalizedCountry) Then Return Nothing

        Dim cachedCode As String = Nothing
        If codeByCountryCache.TryGetValue(normalizedCountry, cachedCode) Then
            Return cachedCode
        End If

        Dim flagCode As String = Nothing
        If aliasCodeByName.TryGetValue(normalizedCountry, flagCode) OrElse countryCodeByName.TryGetValue(normalizedCountry, flagCode) Then
            codeByCountryCache(normalizedCountry) = flagCode
            Return flagCode
        End If

        Dim withoutBracketParts = RemoveBracketParts(country)
        ' Compares the raw text, so the second pass runs only when RemoveBracketParts changed it,
        ' by removing a bracket pair or by trimming surrounding spaces.
        If Not String.Equals(withoutBracketParts, country, StringComparison.Ordinal) Then
            Dim normalizedWithoutBracketParts = NormalizeCountryName(withoutBracketParts)
            If aliasCodeByName.TryGetValue(normalizedWithoutBracketParts, flagCode) OrElse countryCodeByName.TryGetValue(normalizedWithoutBracketParts, flagCode) Then
                codeByCountryCache(normalizedCountry) = flagCode
                Return flagCode
            End If
        End If

        ' Negative results are cached as well, so an unknown name skips both dictionaries and the
        ' bracket retry on repeat calls.
        codeByCountryCache(normalizedCountry) = Nothing
        Return Nothing
    End Function

    ''' <summary>
    ''' Expects a JSON array of objects with string "name" and "code"; entries lacking either are
    ''' skipped, and codes are trimmed and lowercased. A missing resource or a parse failure is
    ''' logged and leaves the map empty, or holding the entries added before the failure, so lookups
    ''' then rely on aliases alone.
    ''' </summary>
    Private Sub LoadCountryMap()
        Try
            Dim json As String = Nothing
            Using stream = OpenEmbeddedResourceBySuffix("flag-country-map.json")
                If stream Is Nothing Then
                    Logger.WriteDebug("CountryFlagResolver: flag-country-map.json not found", LogLevel.Warn)
                    Return
                End If

                Using reader As New StreamReader(stream, Encoding.UTF8)
                    json = reader.ReadToEnd()
                End Using
            End Using

            Dim root = JArray.Parse(json)
            For Each entry In root.OfType(Of JObject)()
                Dim country = entry.Value(Of String)("name")
                Dim code = entry.Value(Of String)("code")
                If String.IsNullOrWhiteSpace(country) OrElse String.IsNullOrWhiteSpace(code) Then Continue For

                Dim normalizedCountry = NormalizeCountryName(country)
                ' Names that differ only in accents, case or dropped punctuation collapse to one
                ' key, and the first code read keeps it.
                If Not countryCodeByName.ContainsKey(normalizedCountry) Then
                    countryCodeByName.Add(normalizedCountry, code.Trim().ToLowerInvariant())
                End If
            Next
        Catch ex As Exception
            Logger.WriteDebug("CountryFlagResolver: failed to load flag-country-map.json. ex=" & ex.Message, LogLevel.Warn)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the first manifest resource whose name ends with the suffix, ignoring case, in the
    ''' order GetManifestResourceNames lists them; returns Nothing for a blank suffix or no match.
    ''' </summary>
    Private Function OpenEmbeddedResourceBySuffix(suffix As String) As Stream
        If String.IsNullOrWhiteSpace(suffix) Then Return Nothing

        Dim normalizedSuffix = suffix.Trim()
        For Each name In resourceAssembly.GetManifestResourceNames()
            If name.EndsWith(normalizedSuffix, StringComparison.OrdinalIgnoreCase) Then
                Return resourceAssembly.GetManifestResourceStream(name)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Manifest names are dotted paths, so a flag is matched by suffix. For example, folder
    ''' "flags-png-50h" with code " DE" matches a name ending in "flags-png-50h.de.png", and the
    ''' first such name wins.
    ''' </summary>
    Private Function OpenEmbeddedResourceForFlag(resourceFolder As String, code As String) As Stream
        If String.IsNullOrWhiteSpace(code) Then Return Nothing

        Dim normalizedCode = code.Trim().ToLowerInvariant()
        Dim normalizedFolder = NormalizeResourceFolder(resourceFolder)
        For Each name In resourceAssembly.GetManifestResourceNames()
            If name.EndsWith(normalizedFolder & "." & normalizedCode & ".png", StringComparison.OrdinalIgnoreCase) Then
                Return resourceAssembly.GetManifestResourceStream(name)
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' A blank folder falls back to the default; in either case slashes become dots, so "a/b"
    ''' matches the dotted segment "a.b".
    ''' </summary>
    Private Shared Function NormalizeResourceFolder(resourceFolder As String) As String
        If String.IsNullOrWhiteSpace(resourceFolder) Then Return DefaultFlagResourceFolder.Replace("\"c, "."c).Replace("/"c, "."c)
        Return resourceFolder.Trim().Replace("\"c, "."c).Replace("/"c, "."c)
    End Function

    ''' <summary>
    ''' For example "flags-png-22x16|de": the same code in two folders is cached separately, while a
    ''' blank folder shares the default folder's entries.
    ''' </summary>
    Private Shared Function BuildImageCacheKey(resourceFolder As String, code As String) As String
        Return NormalizeResourceFolder(resourceFolder) & "|" & code.Trim().ToLowerInvariant()
    End Function

    ''' <summary>
    ''' AddAlias assigns by index, so a later entry with the same normalized key overwrites an
    ''' earlier one. Keys are stored normalized: "Taiwan *" becomes "taiwan" and "Guam / Guahan"
    ''' becomes "guam guahan". Codes need not be two letters; subdivision codes such as "gb-eng" go
    ''' into the folder.code.png resource suffix unchanged.
    ''' </summary>
    Private Sub LoadAliases()
        AddAlias("The Netherlands", "nl")
        AddAlias("United States", "us")
        AddAlias("United States of America", "us")
        AddAlias("Fed. Rep. of Germany", "de")
        AddAlias("Federal Republic of Germany", "de")
        AddAlias("Germany", "de")
        AddAlias("Alaska", "us")
        AddAlias("Hawaii", "us")
        AddAlias("Russian Federation", "ru")
        AddAlias("European Russia", "ru")
        AddAlias("Asiatic Russia", "ru")
        AddAlias("China (People's Republic)", "cn")
        AddAlias("Korea, South (Republic)", "kr")
        AddAlias("Korea, North (Democratic People's Republic)", "kp")
        AddAlias("Myanmar (Burma)", "mm")
        AddAlias("Myanmar (Burma) (also BRM)", "mm")
        AddAlias("Taiwan *", "tw")
        AddAlias("Canary Islands", "ic")
        AddAlias("Azores", "pt")
        AddAlias("Guam / Guahan", "gu")
        AddAlias("Catalonia", "es-ct")
        AddAlias("Galicia", "es-ga")
        AddAlias("Basque Country", "es-pv")
        AddAlias("United Kingdom of Great Britain and Northern Ireland", "gb")
        AddAlias("England", "gb-eng")
        AddAlias("Scotland", "gb-sct")
        AddAlias("Wales", "gb-wls")
        AddAlias("Northern Ireland", "gb-nir")
        AddAlias("Aland Islands", "ax")
        AddAlias("Ascension", "sh-ac")
        AddAlias("Ascension Island", "sh-ac")
        AddAlias("Vatican State", "va")
        AddAlias("Aland", "ax")
        AddAlias("Cape Verde", "cv")
        AddAlias("Swaziland", "sz")
        AddAlias("Macau", "mo")
        AddAlias("Macao", "mo")
        AddAlias("Guantanamo Bay", "us")
        AddAlias("Easter Island", "cl")
        AddAlias("Tristan da Cunha & Gough", "sh")
        AddAlias("Tristan da Cunha & Gough Islands", "sh")
        AddAlias("St. Helena", "sh")
        AddAlias("Saint Helena", "sh")
        AddAlias("Kaliningrad", "ru")
        AddAlias("Sicily", "it")
        AddAlias("Sardinia", "it")
        AddAlias("African Italy", "it")
        AddAlias("Balearic Islands", "es")
        AddAlias("Ceuta & Melilla", "es")
        AddAlias("Crete", "gr")
        AddAlias("Dodecanese", "gr")
        AddAlias("Madeira Islands", "pt")
        AddAlias("East Malaysia", "my")
        AddAlias("West Malaysia", "my")
        AddAlias("Asiatic Turkey", "tr")
        AddAlias("European Turkey", "tr")
        AddAlias("Republic of Korea", "kr")
        AddAlias("DPR of Korea", "kp")
        AddAlias("US Virgin Islands", "vi")
        AddAlias("British Virgin Islands", "vg")
        AddAlias("Dem. Rep. of the Congo", "cd")
        AddAlias("Revillagigedo", "mx")
        AddAlias("Kermadec Islands", "nz")
        AddAlias("Pitcairn Island", "pn")
        AddAlias("Amsterdam & St. Paul Is.", "tf")
        AddAlias("Kerguelen Islands", "tf")
        AddAlias("Juan de Nova, Europa", "tf")
        AddAlias("Glorioso Islands", "tf")
        AddAlias("Tromelin Island", "tf")
        AddAlias("Trindade & Martim Vaz", "br")
        AddAlias("St. Peter & St. Paul", "br")
        AddAlias("Fernando de Noronha", "br")
        AddAlias("San Andres & Providencia", "co")
        AddAlias("Malpelo Island", "co")
        AddAlias("Juan Fernandez Islands", "cl")
        AddAlias("San Felix & San Ambrosio", "cl")
        AddAlias("Aves Island", "ve")
        AddAlias("Lord Howe Island", "au")
        AddAlias("Midway Island", "us")
        AddAlias("Wake Island", "us")
        AddAlias("Palmyra & Jarvis Islands", "us")
        AddAlias("Desecheo Island", "pr")
        AddAlias("Pratas Island", "tw")
        AddAlias("St. Lucia", "lc")
        AddAlias("St. Paul Island", "ca")
        AddAlias("Trinidad & Tobago", "tt")
        AddAlias("Spratly Islands", "ph")
        AddAlias("N.Z. Subantarctic Is.", "nz")
        AddAlias("St. Kitts & Nevis", "kn")
        AddAlias("South Sandwich Islands", "gs")
        AddAlias("Market Reef", "fi")
        AddAlias("Reunion Island", "re")
        AddAlias("Pr. Edward & Marion Is.", "za")
        AddAlias("Mariana Islands", "mp")
        AddAlias("Baker & Howland Islands", "us")
        AddAlias("Crozet Island", "tf")
        AddAlias("Turks & Caicos Islands", "tc")
        AddAlias("Bonaire", "bq")
        AddAlias("Willis Island", "au")
        AddAlias("Agalega & St. Brandon", "mu")
        AddAlias("Heard Island", "hm")
        AddAlias("Heard & McDonald Islands", "hm")
        AddAlias("Heard Island and McDonald Islands", "hm")
        AddAlias("Navassa Island", "us")
        AddAlias("Chatham Islands", "nz")
        AddAlias("Western Kiribati", "ki")
        AddAlias("Eastern Kiribati", "ki")
        AddAlias("Central Kiribati", "ki")
        AddAlias("Palestine", "ps")
        AddAlias("Svalbard", "sj")
        AddAlias("Jan Mayen", "sj")
        AddAlias("Franz Josef Land", "ru")
        AddAlias("Annobon Island", "gq")
        AddAlias("St. Vincent", "vc")
        AddAlias("Andaman & Nicobar Is.", "in")
        AddAlias("Antigua & Barbuda", "ag")
        AddAlias("South Cook Islands", "ck")
        AddAlias("Sable Island", "ca")
        AddAlias("Bosnia-Herzegovina", "ba")
        AddAlias("Cocos Island", "cc")
        AddAlias("Micronesia", "fm")
        AddAlias("Ogasawara", "jp")
        AddAlias("South Shetland Islands", "aq")
        AddAlias("Rodriguez Island", "mu")
        AddAlias("Galapagos Islands", "ec")
        AddAlias("The Gambia", "gm")
        AddAlias("Sao Tome & Principe", "st")
        AddAlias("Kure Island", "us")
        AddAlias("Slovak Republic", "sk")
        AddAlias("Mellish Reef", "au")
        AddAlias("St. Pierre & Miquelon", "pm")
        AddAlias("Republic of Kosovo", "xk")
        AddAlias("Vatican City", "va")
        AddAlias("Tokelau Islands", "tk")
        AddAlias("South Georgia Island", "gs")
        AddAlias("Sov Mil Order of Malta", "mt")
        AddAlias("Johnston Island", "us")
        AddAlias("Kingdom of Eswatini", "sz")
        AddAlias("UK Base Areas on Cyprus", "gb")
        AddAlias("Wallis & Futuna Islands", "wf")
        AddAlias("St. Barthelemy", "bl")
        AddAlias("Corsica", "fr")
        AddAlias("Saba & St. Eustatius", "bq")
        AddAlias("Republic of South Sudan", "ss")
        AddAlias("Temotu Province", "sb")
        AddAlias("Banaba Island", "ki")
        AddAlias("St. Martin", "mf")
        AddAlias("Chagos Islands", "io")
        AddAlias("Rotuma Island", "fj")
        AddAlias("Lakshadweep Islands", "in")
        AddAlias("Austral Islands", "pf")
        AddAlias("Vienna Intl Ctr", "at")
        AddAlias("Minami Torishima", "jp")
        AddAlias("Bear Island", "sj")
        AddAlias("Bouvet", "bv")
        AddAlias("Bouvet Island", "bv")
        AddAlias("Chesterfield Islands", "nc")
        AddAlias("Conway Reef", "fj")
        AddAlias("Cote d'Ivoire", "ci")
        AddAlias("Curacao", "cw")
        AddAlias("Ducie Island", "pn")
        AddAlias("ITU HQ", "ch")
        AddAlias("Macquarie Island", "au")
        AddAlias("Marquesas Islands", "pf")
        AddAlias("Mount Athos", "gr")
        AddAlias("North Cook Islands", "ck")
        AddAlias("Peter 1 Island", "aq")
        AddAlias("Scarborough Reef", "ph")
        AddAlias("Shetland Islands", "gb-sct")
        AddAlias("South Orkney Islands", "aq")
        AddAlias("Swains Island", "as")
        AddAlias("United Nations HQ", "un")
    End Sub

    ''' <summary>
    ''' Uses the same normalization as lookup, so accents and punctuation in alias names do not
    ''' affect matching.
    ''' </summary>
    Private Sub AddAlias(countryName As String, code As String)
        Dim normalizedCountry = NormalizeCountryName(countryName)
        If String.IsNullOrWhiteSpace(normalizedCountry) OrElse String.IsNullOrWhiteSpace(code) Then Return
        aliasCodeByName(normalizedCountry) = code.Trim().ToLowerInvariant()
    End Sub

    ''' <summary>
    ''' The key is the trimmed raw name, not the normalized one, so "Spain" and " spain" share an
    ''' entry (the set ignores case) but "Spain." does not; the optional code is appended after a
    ''' "|".
    ''' </summary>
    Private Sub LogMissingCountry(country As String, Optional code As String = Nothing)
        If String.IsNullOrWhiteSpace(country) Then Return

        Dim key = country.Trim()
        If Not String.IsNullOrWhiteSpace(code) Then
            key &= "|" & code.Trim().ToLowerInvariant()
        End If

        ' The set is shared by every instance, so the membership check and the add are done
        ' together under the lock.
        SyncLock missingCountryLogLock
            If missingCountriesLogged.Contains(key) Then Return
            missingCountriesLogged.Add(key)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Each pass removes the first "(" and the next ")" after it, with everything between. "Myanmar
    ''' (Burma) (also BRM)" becomes "Myanmar" after two passes and a trim. If no ")" follows the
    ''' first "(", IndexOf returns -1 and the loop stops.
    ''' </summary>
    Private Shared Function RemoveBracketParts(input As String) As String
        If String.IsNullOrWhiteSpace(input) Then Return ""
        Dim result = input
        While result.Contains("(") AndAlso result.Contains(")")
            Dim openIndex = result.IndexOf("("c)
            Dim closeIndex = result.IndexOf(")"c, openIndex)
            If openIndex < 0 OrElse closeIndex <= openIndex Then Exit While
            result = result.Remove(openIndex, closeIndex - openIndex + 1)
        End While
        Return result.Trim()
    End Function

    ''' <summary>
    ''' FormD decomposition splits accented letters into a base letter and a NonSpacingMark, which
    ''' is dropped. Letters, digits and whitespace are kept in lowercase, "&amp;", "/" and "-"
    ''' become spaces, and other punctuation disappears. Runs of space, tab, CR and LF then collapse
    ''' to single spaces. So "Côte d'Ivoire" gives "cote divoire" and "Bosnia-Herzegovina" gives
    ''' "bosnia herzegovina".
    ''' </summary>
    Private Shared Function NormalizeCountryName(input As String) As String
        If String.IsNullOrWhiteSpace(input) Then Return ""

        Dim normalized = input.Normalize(NormalizationForm.FormD)
        Dim builder As New StringBuilder(normalized.Length)

        For Each ch In normalized
            If CharUnicodeInfo.GetUnicodeCategory(ch) = UnicodeCategory.NonSpacingMark Then Continue For

            If Char.IsLetterOrDigit(ch) OrElse Char.IsWhiteSpace(ch) Then
                builder.Append(Char.ToLowerInvariant(ch))
            ElseIf ch = "&"c OrElse ch = "/"c OrElse ch = "-"c Then
                builder.Append(" "c)
            End If
        Next

        Return String.Join(" ", builder.ToString().Split({" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries))
    End Function
End Class
