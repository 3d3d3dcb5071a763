' Collects the shared utilities used across the application. They cover INI settings access
' through the Windows profile API, debug logging to a timestamped file and a console window,
' Maidenhead locator and great-circle geometry, band lookup from frequencies, validation of hosts,
' ports and map parameters, sound and tray notifications, and the donation-key check. State is
' held in module fields: the debug file name and abort flag, the notification cooldown time and a
' single tray icon. The INI helpers are the common path to Form1.inifile for getClustersFromIni,
' EnterDonationKey and CheckDonationKey. The CTY cache functions must run around an importer's
' rebuild: first PrepareImporterCacheForCurrentCty, then SaveImporterCtyCacheVersion.
Imports System.IO
Imports System.Globalization
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Media
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports GMap.NET

''' <summary>
''' Every member is shared module-wide. The private fields below hold process-wide state, so every
''' caller of the logging or notification helpers sees the same file, cooldown and tray icon.
''' </summary>
Module helper
    ''' <summary>
    ''' Stays empty until the first debug line is written. writeDebug1 then builds the log file name
    ''' once and reuses it for the rest of the run.
    ''' </summary>
    Private debugfile As String
    Private fs As IO.FileStream
    ''' <summary>
    ''' Mean Earth radius in kilometres. CalculateDistance multiplies the haversine central angle by
    ''' it, so its results are whole kilometres.
    ''' </summary>
    Private Const EarthRadiusKm As Double = 6371
    ''' <summary>
    ''' Created on the first ShowNotification call and reused afterwards, so only one tray icon
    ''' exists however many balloons are shown.
    ''' </summary>
    Private notifyIcon As NotifyIcon

    ''' <summary>
    ''' Gives the process a console window. writeToConsole calls it on demand when GetConsoleWindow
    ''' reports none.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="AllocConsole", SetLastError:=True)>
    Private Function AllocConsole() As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="FreeConsole", SetLastError:=True)>
    Private Function FreeConsole() As Boolean
    End Function

    ''' <summary>
    ''' Returns IntPtr.Zero when the process has no console attached. writeToConsole uses this to
    ''' decide whether to allocate one.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetConsoleWindow")>
    Private Function GetConsoleWindow() As IntPtr
    End Function

    ''' <summary>
    ''' ANSI profile read. The caller passes a preallocated string buffer, and the return value is
    ''' the number of characters copied into it. INI_ReadValueFromFile depends on that count to cut
    ''' the buffer.
    ''' </summary>
    Public Declare Function GetPrivateProfileString Lib "kernel32.dll" Alias "GetPrivateProfileStringA" (<MarshalAs(UnmanagedType.LPStr)> ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Int32, ByVal lpFileName As String) As Int32

    ''' <summary>
    ''' ANSI profile write. It returns nonzero on success. A null key removes the whole section,
    ''' which INI_DeleteSection relies on.
    ''' </summary>
    Private Declare Function WritePrivateProfileString Lib "kernel32.dll" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpKeyName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal lpString As String, ByVal lpFileName As String) As Int32


    ''' <summary>
    ''' Set after the first failure to write the debug file. From then on writeDebug1 skips both the
    ''' file and the console, so one error box is shown instead of one per log line.
    ''' </summary>
    Private debugAbort As Boolean = False
    ''' <summary>
    ''' Entries are stored in lower case. IsCallsignInDonationList lower-cases its argument before
    ''' Contains, so matching ignores case.
    ''' </summary>
    Private ReadOnly DonatedCallsignList As New List(Of String) From {
        "zenridor1",
        "valnotix"
}

    ''' <summary>
    ''' Starts at DateTime.MinValue, so the very first PlayNotification call always passes the
    ''' cooldown test.
    ''' </summary>
    Private lastPlayed As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Short-wave broadcast band ranges in kHz with inclusive bounds. The entries are in ascending
    ''' order and do not overlap, so GetSWLBandForFrequency's first-match scan gives at most one
    ''' answer.
    ''' </summary>
    Public SWLBands As New List(Of (Band As String, StartKHz As Double, EndKHz As Double)) From {
    ("VLF", 3, 30),
    ("LW", 145, 285),
    ("MW (AM)", 500, 1799),
    ("120m", 2300, 2495),
    ("90m", 3200, 3400),
    ("75m", 3900, 4000),
    ("60m", 4750, 4995),
    ("49m", 5900, 6250),
    ("41m", 7200, 7450),
    ("31m", 9400, 9900),
    ("25m", 11600, 12100),
    ("22m", 13570, 13870),
    ("19m", 15100, 15830),
    ("16m", 17480, 17900),
    ("15m", 18900, 19020),
    ("13m", 21450, 21850),
    ("11m", 25600, 26100)
   }

    ''' <summary>
    ''' Maps broadcast area codes to display names. Most keys have three letters, and a few have one
    ''' or two. Lookups use the default ordinal, case-sensitive comparer. A duplicate key added here
    ''' would throw while the module initialises.
    ''' </summary>
    Public SWLCountryDictionary As New Dictionary(Of String, String) From {
    {"ABW", "Aruba"},
    {"AFG", "Afghanistan"},
    {"AFS", "South Africa"},
    {"AGL", "Angola"},
    {"AIA", "Anguilla"},
    {"ALB", "Albania"},
    {"ALG", "Algeria"},
    {"ALS", "Alaska"},
    {"AMS", "Saint Paul & Amsterdam Is."},
    {"AND", "Andorra"},
    {"AOE", "Western Sahara"},
    {"ARG", "Argentina"},
    {"ARM", "Armenia"},
    {"ARS", "Saudi Arabia"},
    {"ASC", "Ascension Island"},
    {"ATA", "Antarctica"},
    {"ATG", "Antigua and Barbuda"},
    {"ATN", "Netherlands Leeward Antilles (dissolved in 2010)"},
    {"AUS", "Australia"},
    {"AUT", "Austria"},
    {"AZE", "Azerbaijan"},
    {"AZR", "Azores"},
    {"B", "Brasil"},
    {"BAH", "Bahamas"},
    {"BDI", "Burundi"},
    {"BEL", "Belgium"},
    {"BEN", "Benin"},
    {"BER", "Bermuda"},
    {"BES", "Bonaire, St Eustatius, Saba (Dutch islands in the Caribbean)"},
    {"BFA", "Burkina Faso"},
    {"BGD", "Bangla Desh"},
    {"BHR", "Bahrain"},
    {"BIH", "Bosnia-Herzegovina"},
    {"BIO", "Chagos Is. (Diego Garcia) (British Indian Ocean Territory)"},
    {"BLM", "Saint-Barthelemy"},
    {"BLR", "Belarus"},
    {"BLZ", "Belize"},
    {"BOL", "Bolivia"},
    {"BOT", "Botswana"},
    {"BRB", "Barbados"},
    {"BRU", "Brunei Darussalam"},
    {"BTN", "Bhutan"},
    {"BUL", "Bulgaria"},
    {"BVT", "Bouvet"},
    {"CAB", "Cabinda *"},
    {"CAF", "Central African Republic"},
    {"CAN", "Canada"},
    {"CBG", "Cambodia"},
    {"CEU", "Ceuta *"},
    {"CG7", "Guantanamo Bay"},
    {"CHL", "Chile"},
    {"CHN", "China (People's Republic)"},
    {"CHR", "Christmas Island (Indian Ocean)"},
    {"CKH", "Cook Island"},
    {"CLA", "Clandestine stations *"},
    {"CLM", "Colombia"},
    {"CLN", "Sri Lanka"},
    {"CME", "Cameroon"},
    {"CNR", "Canary Islands"},
    {"COD", "Democratic Republic of Congo (capital Kinshasa)"},
    {"COG", "Republic of Congo (capital Brazzaville)"},
    {"COM", "Comores"},
    {"CPT", "Clipperton"},
    {"CPV", "Cape Verde Islands"},
    {"CRO", "Crozet Archipelago"},
    {"CTI", "Ivory Coast (Côte d'Ivoire)"},
    {"CTR", "Costa Rica"},
    {"CUB", "Cuba"},
    {"CUW", "Curacao"},
    {"CVA", "Vatican State"},
    {"CYM", "Cayman Islands"},
    {"CYP", "Cyprus"},
    {"CZE", "Czech Republic"},
    {"D", "Germany"},
    {"DJI", "Djibouti"},
    {"DMA", "Dominica"},
    {"DNK", "Denmark"},
    {"DOM", "Dominican Republic"},
    {"E", "Spain"},
    {"EGY", "Egypt"},
    {"EQA", "Ecuador"},
    {"ERI", "Eritrea"},
    {"EST", "Estonia"},
    {"ETH", "Ethiopia"},
    {"EUR", "Iles Europe & Bassas da India *"},
    {"F", "France"},
    {"FIN", "Finland"},
    {"FJI", "Fiji"},
    {"FLK", "Falkland Islands"},
    {"FRO", "Faroe Islands"},
    {"FSM", "Federated States of Micronesia"},
    {"G", "United Kingdom of Great Britain and Northern Ireland"},
    {"GAB", "Gabon"},
    {"GEO", "Georgia"},
    {"GHA", "Ghana"},
    {"GIB", "Gibraltar"},
    {"GLP", "Guadeloupe"},
    {"GMB", "Gambia"},
    {"GNB", "Guinea-Bissau"},
    {"GNE", "Equatorial Guinea"},
    {"GPG", "Galapagos *"},
    {"GRC", "Greece"},
    {"GRD", "Grenada"},
    {"GRL", "Greenland"},
    {"GTM", "Guatemala"},
    {"GUF", "French Guyana"},
    {"GUI", "Guinea"},
    {"GUM", "Guam / Guahan"},
    {"GUY", "Guyana"},
    {"HKG", "Hong Kong, part of China"},
    {"HMD", "Heard & McDonald Islands"},
    {"HND", "Honduras"},
    {"HNG", "Hungary"},
    {"HOL", "The Netherlands"},
    {"HRV", "Croatia"},
    {"HTI", "Haiti"},
    {"HWA", "Hawaii"},
    {"HWL", "Howland & Baker"},
    {"I", "Italy"},
    {"ICO", "Cocos (Keeling) Island"},
    {"IND", "India"},
    {"INS", "Indonesia"},
    {"IRL", "Ireland"},
    {"IRN", "Iran"},
    {"IRQ", "Iraq"},
    {"ISL", "Iceland"},
    {"ISR", "Israel"},
    {"IW", "International Waters"},
    {"IWA", "Ogasawara (Bonin, Iwo Jima) *"},
    {"J", "Japan"},
    {"JAR", "Jarvis Island"},
    {"JDN", "Juan de Nova *"},
    {"JMC", "Jamaica"},
    {"JMY", "Jan Mayen *"},
    {"JON", "Johnston Island"},
    {"JOR", "Jordan"},
    {"JUF", "Juan Fernandez Island *"},
    {"KAL", "Kaliningrad *"},
    {"KAZ", "Kazakstan / Kazakhstan"},
    {"KEN", "Kenya"},
    {"KER", "Kerguelen"},
    {"KGZ", "Kyrgyzstan"},
    {"KIR", "Kiribati"},
    {"KNA", "St Kitts and Nevis"},
    {"KOR", "Korea, South (Republic)"},
    {"KOS", "Kosovo"},
    {"KRE", "Korea, North (Democratic People's Republic)"},
    {"KWT", "Kuwait"},
    {"LAO", "Laos"},
    {"LBN", "Lebanon"},
    {"LBR", "Liberia"},
    {"LBY", "Libya"},
    {"LCA", "Saint Lucia"},
    {"LIE", "Liechtenstein"},
    {"LSO", "Lesotho"},
    {"LTU", "Lithuania"},
    {"LUX", "Luxembourg"},
    {"LVA", "Latvia"},
    {"MAC", "Macao"},
    {"MAF", "St Martin"},
    {"MAU", "Mauritius"},
    {"MCO", "Monaco"},
    {"MDA", "Moldova"},
    {"MDG", "Madagascar"},
    {"MDR", "Madeira"},
    {"MDW", "Midway Islands"},
    {"MEL", "Melilla *"},
    {"MEX", "Mexico"},
    {"MHL", "Marshall Islands"},
    {"MKD", "Macedonia (F.Y.R.)"},
    {"MLA", "Malaysia"},
    {"MLD", "Maldives"},
    {"MLI", "Mali"},
    {"MLT", "Malta"},
    {"MNE", "Montenegro"},
    {"MNG", "Mongolia"},
    {"MOZ", "Mozambique"},
    {"MRA", "Northern Mariana Islands"},
    {"MRC", "Morocco"},
    {"MRN", "Marion & Prince Edward Islands"},
    {"MRT", "Martinique"},
    {"MSR", "Montserrat"},
    {"MTN", "Mauritania"},
    {"MWI", "Malawi"},
    {"MYA", "Myanmar (Burma) (also BRM)"},
    {"MYT", "Mayotte"},
    {"NCG", "Nicaragua"},
    {"NCL", "New Caledonia"},
    {"NFK", "Norfolk Island"},
    {"NGR", "Niger"},
    {"NIG", "Nigeria"},
    {"NIU", "Niue"},
    {"NMB", "Namibia"},
    {"NOR", "Norway"},
    {"NPL", "Nepal"},
    {"NRU", "Nauru"},
    {"NZL", "New Zealand"},
    {"OCE", "French Polynesia"},
    {"OMA", "Oman"},
    {"PAK", "Pakistan"},
    {"PAQ", "Easter Island"},
    {"PHL", "Philippines"},
    {"PHX", "Phoenix Is."},
    {"PLM", "Palmyra Island"},
    {"PLW", "Palau"},
    {"PNG", "Papua New Guinea"},
    {"PNR", "Panama"},
    {"POL", "Poland"},
    {"POR", "Portugal"},
    {"PRG", "Paraguay"},
    {"PRU", "Peru"},
    {"PRV", "Okino-Tori-Shima (Parece Vela) *"},
    {"PSE", "Palestine"},
    {"PTC", "Pitcairn"},
    {"PTR", "Puerto Rico"},
    {"QAT", "Qatar"},
    {"REU", "La Réunion"},
    {"ROD", "Rodrigues"},
    {"ROU", "Romania"},
    {"RRW", "Rwanda"},
    {"RUS", "Russian Federation"},
    {"S", "Sweden"},
    {"SAP", "San Andres & Providencia *"},
    {"SDN", "Sudan"},
    {"SEN", "Senegal"},
    {"SEY", "Seychelles"},
    {"SGA", "South Georgia Islands *"},
    {"SHN", "Saint Helena"},
    {"SLM", "Solomon Islands"},
    {"SLV", "El Salvador"},
    {"SMA", "Samoa (American)"},
    {"SMO", "Samoa"},
    {"SMR", "San Marino"},
    {"SNG", "Singapore"},
    {"SOK", "South Orkney Islands *"},
    {"SOM", "Somalia"},
    {"SPM", "Saint Pierre et Miquelon"},
    {"SRB", "Serbia"},
    {"SRL", "Sierra Leone"},
    {"SSD", "South Sudan"},
    {"SSI", "South Sandwich Islands *"},
    {"STP", "Sao Tome & Principe"},
    {"SUI", "Switzerland"},
    {"SUR", "Suriname"},
    {"SVB", "Svalbard *"},
    {"SVK", "Slovakia"},
    {"SVN", "Slovenia"},
    {"SWZ", "Swaziland"},
    {"SXM", "Sint Maarten"},
    {"SYR", "Syria"},
    {"TCA", "Turks and Caicos Islands"},
    {"TCD", "Tchad"},
    {"TGO", "Togo"},
    {"THA", "Thailand"},
    {"TJK", "Tajikistan"},
    {"TKL", "Tokelau"},
    {"TKM", "Turkmenistan"},
    {"TLS", "Timor-Leste"},
    {"TON", "Tonga"},
    {"TRC", "Tristan da Cunha"},
    {"TRD", "Trinidad and Tobago"},
    {"TUN", "Tunisia"},
    {"TUR", "Turkey"},
    {"TUV", "Tuvalu"},
    {"TWN", "Taiwan *"},
    {"TZA", "Tanzania"},
    {"UAE", "United Arab Emirates"},
    {"UGA", "Uganda"},
    {"UKR", "Ukraine"},
    {"UN", "United Nations *"},
    {"URG", "Uruguay"},
    {"USA", "United States of America"},
    {"UZB", "Uzbekistan"},
    {"VCT", "Saint Vincent and the Grenadines"},
    {"VEN", "Venezuela"},
    {"VIR", "American Virgin Islands"},
    {"VRG", "British Virgin Islands"},
    {"VTN", "Vietnam"},
    {"VUT", "Vanuatu"},
    {"WAK", "Wake Island"},
    {"WAL", "Wallis and Futuna"},
    {"XBY", "Abyei area"},
    {"XGZ", "Gaza strip"},
    {"XSP", "Spratly Islands"},
    {"XUU", "Unidentified"},
    {"XWB", "West Bank"},
    {"YEM", "Yemen"},
    {"ZMB", "Zambia"},
    {"ZWE", "Zimbabwe"}
}


    ''' <summary>
    ''' Maps broadcast language codes to descriptions. Keys starting with "-" describe kinds of
    ''' transmission rather than languages, such as Morse, carrier, music or time signal.
    ''' </summary>
    Public SWLLanguageCodes As New Dictionary(Of String, String) From {
    {"-CW", "Morse Station"},
    {"-EC", "Empty Carrier"},
    {"-HF", "HFDL Squitter (Aircraft comms station)"},
    {"-MX", "Music"},
    {"-TS", "Time Signal Station"},
    {"-TY", "Teletype or other digital Station (RTTY/SITOR/..)"},
    {"A", "Arabic"},
    {"AB", "Abkhaz: Georgia-Abkhazia"},
    {"AC", "Aceh: Indonesia-Sumatera"},
    {"ACH", "Achang / Ngac'ang: Myanmar, South China"},
    {"AD", "Adygea / Adyghe / Circassian: Russia-Caucasus"},
    {"ADI", "Adi: India-Assam, Arunachal Pr."},
    {"AF", "Afrikaans: South Africa, Namibia"},
    {"AFA", "Afar: Djibouti, Ethiopia, Eritrea"},
    {"AHA", "Amharic: Ethiopia"},
    {"AK", "Akha: Burma, China-Yunnan"},
    {"AL", "Albanian: Albania, Macedonia/Yugoslavia"},
    {"ALG", "Algerian (Arabic): Algeria"},
    {"AM", "Amoy: S China, Taiwan, SoEaAsia"},
    {"AMD", "Tibetan Amdo: Tibet, Qinghai, Gansu, Sichuan"},
    {"AR", "Armenian: Armenia, USA, RUS, GEO, SYR, LBN, IRN, EGY"},
    {"ASS", "Assamese: India-Assam"},
    {"ASY", "Assyrian/Syriac/Neo-Aramaic: Iraq, Iran, Syria"},
    {"AW", "Awadhi: N&Ce India"},
    {"AZ", "Azeri/Azerbaijani: Azerbaijan"},
    {"BE", "Bengali/Bangla: Bangladesh, India"},
    {"BI", "Bilen/Bile: Eritrea-Keren"},
    {"BJ", "Bhojpuri/Bihari: India, Nepal"},
    {"BR", "Burmese / Barma / Myanmar: Myanmar"},
    {"BSL", "Bislama: Vanuatu"},
    {"BU", "Bulgarian: Bulgaria"},
    {"CA", "Cantonese / Yue: China-Guangdong, Hongkong, Malaysia"},
    {"CH", "Chin (not further specified): Myanmar"},
    {"CR", "Creole / Haitian: Haiti"},
    {"CZ", "Czech: Czech Republic"},
    {"D", "German: Germany, Austria, Switzerland, Belgium"},
    {"DA", "Danish: Denmark"},
    {"DR", "Dari / Eastern Farsi: Afghanistan, Pakistan"},
    {"E", "English: UK, USA, India, others"},
    {"EO", "Esperanto: Constructed language"},
    {"ES", "Estonian: Estonia"},
    {"F", "French: France, Canada, Belgium, Switzerland"},
    {"FI", "Finnish: Finland"},
    {"GU", "Gujarati: India-Gujarat, Maharashtra, Rajasthan"},
    {"HI", "Hindi: India"},
    {"I", "Italian: Italy, Switzerland, San Marino"},
    {"IN", "Indonesian / Bahasa Indonesia: Indonesia"},
    {"JP", "Japanese: Japan"},
    {"KA", "Karen: Myanmar"},
    {"K", "Korean: Korea, China"},
    {"P", "Portuguese: Brazil, Angola, Portugal"},
    {"PS", "Pashto / Pushtu: Afghanistan, Pakistan"},
    {"RO", "Romanian: Romania, Moldova, Serbia"},
    {"R", "Russian: Russia, Ukraine, Kazakhstan, Belarus"},
    {"S", "Spanish/Castellano: Spain, Latin America, USA"},
    {"SI", "Sinhalese/Sinhala: Sri Lanka"},
    {"SO", "Somali: Somalia, Ethiopia, Kenya, Djibouti"},
    {"SR", "Serbian: Serbia, Bosnia-Hercegovina"},
    {"SW", "Swahili/Kisuaheli: Tanzania, Kenya, Ea.DR Congo"},
    {"T", "Thai: Thailand"},
    {"TU", "Turkish: Turkey, Bulgaria, N Cyprus"},
    {"VN", "Vietnamese: Vietnam"},
    {"XH", "Xhosa: South Africa"},
    {"YO", "Yoruba: Nigeria, Benin"},
    {"Z", "Zulu: South Africa, Lesotho"}
}

    ''' <summary>
    ''' Turns arbitrary text into a usable XML element name. Trimming comes first, then every
    ''' character that is not a word character or hyphen becomes "_". Example: " 20m Band! " becomes
    ''' "20m_Band_" and then "_20m_Band_". Empty or whitespace-only input makes s(0) throw, because
    ''' the regex leaves an empty string empty.
    ''' </summary>
    Public Function ToValidXmlTag(input As String) As String
        Dim s = input.Trim()

        ' Ungültige Zeichen entfernen oder ersetzen
        s = Regex.Replace(s, "[^\w\-]", "_")

        ' Wenn es mit einer Zahl beginnt -> mit _ prefixen
        If Char.IsDigit(s(0)) Then
            ' XML names may not start with a digit, so a leading underscore is added only in that
            ' case.
            s = "_" & s
        End If

        Return s
    End Function
    ''' <summary>
    ''' inifile is typed Object and passed late-bound to File.Exists. When the file is present it
    ''' only sets Form1.iniLoaded. When it is missing it also forces the settings form to the front
    ''' so the user can create one.
    ''' </summary>
    Public Sub checkINIExists(ByVal inifile As Object)
        If File.Exists(inifile) Then
            Form1.iniLoaded = True
        Else
            ' Form1 stops being topmost before the settings form becomes topmost, so the settings
            ' window is not hidden behind the main window.
            Form1.iniLoaded = False
            Form1.TopMost = False
            Form1.settingsForm.TopMost = True
            Form1.settingsForm.Show()
        End If
    End Sub

    ''' <summary>
    ''' Ensures that an importer-specific CTY cache is considered fresh for the currently loaded CTY database (LoadVersion).
    ''' Returns True when stale caches were invalidated and a reload/reprocessing should occur.
    ''' </summary>
    Public Function PrepareImporterCacheForCurrentCty(importerName As String, ctyManager As CTYDataManager, ctyMetaFile As String, ParamArray cacheFiles As String()) As Boolean
        ' A missing manager or blank CacheVersion returns False and leaves every cache in place,
        ' because without a version nothing can be compared.
        Dim currentVersion = If(ctyManager?.CacheVersion, "")
        If String.IsNullOrWhiteSpace(currentVersion) Then Return False

        ' An unreadable metadata file leaves cachedVersion empty. That differs from any real
        ' version, so a read failure also leads to invalidation.
        Dim cachedVersion = ""
        If File.Exists(ctyMetaFile) Then
            Try
                cachedVersion = File.ReadAllText(ctyMetaFile).Trim()
            Catch ex As Exception
                Logger.WriteDebug(String.Format("{0}: failed to read CTY cache metadata. ex={1}", importerName, ex.Message), LogLevel.Warn)
            End Try
        End If

        ' Ordinal comparison is exact and case-sensitive, and the stored text was trimmed.
        ' Example: metadata "A" with current version "A" returns False. Metadata "A" with current
        ' version "B" falls through to the deletes below.
        If String.Equals(cachedVersion, currentVersion, StringComparison.Ordinal) Then
            Return False
        End If

        ' Each delete has its own Try, so one locked file does not stop the others from being
        ' removed. A failure is only logged, and the function still reports invalidation.
        For Each cacheFile In cacheFiles
            Try
                If File.Exists(cacheFile) Then
                    File.Delete(cacheFile)
                End If
            Catch ex As Exception
                Logger.WriteDebug(String.Format("{0}: failed to delete stale cache file {1}. ex={2}", importerName, Path.GetFileName(cacheFile), ex.Message), LogLevel.Warn)
            End Try
        Next

        ' The metadata file is deleted last. If the process stops partway, the version stamp is
        ' gone and the next call invalidates again.
        Try
            If File.Exists(ctyMetaFile) Then
                File.Delete(ctyMetaFile)
            End If
        Catch ex As Exception
            Logger.WriteDebug(String.Format("{0}: failed to delete stale CTY cache metadata. ex={1}", importerName, ex.Message), LogLevel.Warn)
        End Try

        Logger.WriteDebug(String.Format("{0}: CTY data changed, importer caches invalidated", importerName), LogLevel.Info)
        ' True tells the importer to rebuild. After the rebuild it should call
        ' SaveImporterCtyCacheVersion so the next check returns False.
        Return True
    End Function

    ''' <summary>
    ''' Writes the current CTY cache version into the importer's metadata file after its caches are
    ''' rebuilt. A blank version writes nothing. Write errors are only logged, which means the next
    ''' PrepareImporterCacheForCurrentCty call invalidates again.
    ''' </summary>
    Public Sub SaveImporterCtyCacheVersion(importerName As String, ctyManager As CTYDataManager, ctyMetaFile As String)
        Dim currentVersion = If(ctyManager?.CacheVersion, "")
        If String.IsNullOrWhiteSpace(currentVersion) Then Return

        Try
            File.WriteAllText(ctyMetaFile, currentVersion)
        Catch ex As Exception
            Logger.WriteDebug(String.Format("{0}: failed to write CTY cache metadata. ex={1}", importerName, ex.Message), LogLevel.Warn)
        End Try
    End Sub

    ''' <summary>
    ''' Returns strDefault when the key or file is absent, because the API copies the default into
    ''' the buffer.
    ''' </summary>
    Public Function INI_ReadValueFromFile(strSection As String, strKey As String, strDefault As String, strFile As String) As String
        Dim strTemp As String
        ' A 1024-character buffer of spaces. The API writes the value into it, and longer values
        ' come back truncated to fit.
        strTemp = Space$(1024)
        Dim result As Integer = GetPrivateProfileString(strSection, strKey, strDefault, strTemp, strTemp.Length, strFile)
        ' The returned count marks the end of the real value. Keeping only that prefix drops the
        ' trailing padding and the terminator.
        Return strTemp.Substring(0, result)
    End Function

    ''' <summary>
    ''' True when the API reported success. An existing key is overwritten, and a missing section or
    ''' file is created by the API.
    ''' </summary>
    Public Function INI_WriteValueToFile(ByVal strSection As String, ByVal strKey As String, ByVal strValue As String, ByVal strFile As String) As Boolean
        Dim res

        res = WritePrivateProfileString(strSection, strKey, strValue, strFile)
        Return (res <> 0)
    End Function

    Public Sub INI_DeleteSection(ByVal strSection As String, ByVal strFile As String)
        Dim aNothing As String = Nothing
        ' Passing Nothing as both key and value makes WritePrivateProfileString remove the entire
        ' section.
        WritePrivateProfileString(strSection, aNothing, aNothing, strFile)
    End Sub


    ''' <summary>
    ''' Probes one fixed key named TestKey. The result is True only when that key holds a non-empty
    ''' value; other keys in the section are not looked at.
    ''' </summary>
    Public Function INI_SectionExists(strSection As String, strFile As String) As Boolean
        Return Not String.IsNullOrEmpty(INI_ReadValueFromFile(strSection, "TestKey", "", strFile))
    End Function


    ''' <summary>
    ''' Detaches the console. The API's Boolean result is ignored, and any managed exception is
    ''' swallowed.
    ''' </summary>
    Public Sub CloseConsole1()
        Try
            FreeConsole()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Attaches a console. The result is ignored here too, and writeToConsole can also allocate one
    ''' on demand.
    ''' </summary>
    Public Sub OpenConsole1()
        Try
            AllocConsole()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Appends a timestamped line to the debug log and echoes it to the console in a colour chosen
    ''' by code. It runs only while Form1.debugLog is on and no earlier write has failed. The file
    ''' is opened lazily on the first call with VB file number 1 and stays open for later calls.
    ''' </summary>
    Public Sub writeDebug1(ByVal txt As String, ByVal code As Int16)
        Dim d As String

        ' When debug logging is off the call does nothing, and no file or console is created.
        If Form1.debugLog Then

            Try
                'TEST if debugAbort is true, then we have a error in Streamwriter. No retry to writing debug file
                If debugAbort = False Then

                    'TEST if folder exist
                    Dim path As String = Application.StartupPath
                    ' A missing startup folder throws into the Catch below. That sets debugAbort,
                    ' so logging stops for the rest of the run.
                    If Directory.Exists(path) Then
                        ' The folder exists
                    Else
                        ' The folder does not exist
                        Throw New Exception("Folder '" & path & "' does not exist!")
                    End If

                    ' Only the first call opens the file. Later calls find debugfile set and write
                    ' straight to handle 1, which is why the name and the handle live at module
                    ' level.
                    If debugfile = "" Then
                        'TEST if debugfile contains a filename. if file is new opened, it is a empty sting
                        d = DateTime.Now.ToString("ddMMyyyy_HHmmss")
                        If path = "" Then
                            path = My.Computer.FileSystem.SpecialDirectories.MyDocuments
                        End If
                        ' Example: product "App" at 14:03:09 on 2 May gives
                        ' App_02052024_140309.log in the startup folder. Second resolution keeps
                        ' separate runs apart.
                        debugfile = path & "\" & Application.ProductName & "_" & d & ".log"
                        'Global FileHandle
                        FileOpen(1, debugfile, OpenMode.Output, OpenAccess.Write, OpenShare.Shared)
                    End If


                    ' Line timestamps use day.month.year with a 24-hour clock, and the same stamp
                    ' is passed to the console copy.
                    d = DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss")
                    Dim txt_d As String = d & ": " & txt & vbLf
                    Print(1, txt_d)

                    ' The console gets the same text without the trailing line feed, because
                    ' Console.WriteLine adds its own.
                    writeToConsole(d & ": " & txt, code)

                End If

            Catch ex As Exception
                'Not important if writing to debug file has a error. It is not important.
                SplashScreen1.Close()
                MsgBox("Error writing debug-file. Text" & txt & "Exception:" & ex.Message)
                ' Set after the message box so the user is told once. Every later call then skips
                ' the whole block, including the console echo.
                debugAbort = True ' no retry for writing to file
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Colour mapping for code: 1 green, 2 red, 3 dark yellow, 4 magenta, 5 dark grey, anything
    ''' else white. Control characters are stripped before printing so embedded line breaks cannot
    ''' split an entry.
    ''' </summary>
    Private Sub writeToConsole(str As String, code As Short)
        ' A console is created lazily on the first message, so the console window appears only
        ' once there is something to show.
        If GetConsoleWindow() = IntPtr.Zero Then
            AllocConsole()
        End If

        Try
            ' AutoFlush makes each line appear at once. A new writer is bound to standard output
            ' on every call, so writes still work after a console is attached later in the run.
            Dim stdout As New StreamWriter(Console.OpenStandardOutput()) With {
            .AutoFlush = True
        }
            ' Redirects Console.Out to the new writer. Without this, output after AllocConsole
            ' could go to a handle captured before the console existed.
            Console.SetOut(stdout)

            ' Reset the color to default before writing anything
            Console.ResetColor()

            ' Set the foreground color based on severity
            If code = 2 Then
                ' ResetColor runs before each choice, so a colour never carries over from the
                ' previous message.
                Console.ForegroundColor = ConsoleColor.Red
            ElseIf code = 1 Then
                Console.ForegroundColor = ConsoleColor.Green
            ElseIf code = 3 Then
                Console.ForegroundColor = ConsoleColor.DarkYellow
            ElseIf code = 4 Then
                Console.ForegroundColor = ConsoleColor.Magenta
            ElseIf code = 5 Then
                Console.ForegroundColor = ConsoleColor.DarkGray
            Else
                Console.ForegroundColor = ConsoleColor.White
            End If

            ' Output to console in the original style
            Console.WriteLine(CleanString(str))
        Catch ex As Exception
            ' can not write -> do nothing
        End Try

    End Sub

    ''' <summary>
    ''' Checks whether the callsign is in the list of donated callsigns.
    ''' </summary>
    Public Function IsCallsignInDonationList(callsign As String) As Boolean
        ' Lower-casing the input matches the lower-case list entries. A Nothing callsign throws
        ' here.
        Return DonatedCallsignList.Contains(callsign.ToLowerInvariant())
    End Function


    ''' <summary>
    ''' Calculate Azimuth (Direction) From Own Position To DX Position
    ''' </summary>
    ''' <param name="lat1">Latitude From Own Position</param>
    ''' <param name="lon1">Longitude From Own Position</param>
    ''' <param name="lat2">Latitude From DX Position</param>
    ''' <param name="lon2">Longitude From DX Position</param>
    ''' <returns>Double-Value In Degrees</returns>
    Public Function CalculateAzimuth(ByVal lat1 As Double, ByVal lon1 As Double, ByVal lat2 As Double, ByVal lon2 As Double) As Double
        ' Convert To RADIANS
        Dim lat1Rad As Double = (lat1 * Math.PI) / 180.0
        ' Only lat1 and lat2 are converted on their own. Longitudes appear only as their
        ' difference dLon, so the bearing does not depend on where the prime meridian is.
        Dim lat2Rad As Double = (lat2 * Math.PI) / 180.0
        ' Example: from (0, 0) to (0, 10), dLon is 10 degrees in radians.
        Dim dLon As Double = ((lon2 - lon1) * Math.PI) / 180.0

        ' Calculate New Azimuth
        Dim y As Double = Math.Sin(dLon) * Math.Cos(lat2Rad)
        ' These are the two components of the initial great-circle bearing. In the example y = sin
        ' 10° × cos 0 > 0 and x = 0, so Atan2 gives 90°, due east.
        Dim x As Double = (Math.Cos(lat1Rad) * Math.Sin(lat2Rad)) - (Math.Sin(lat1Rad) * Math.Cos(lat2Rad) * Math.Cos(dLon))

        ' Atan2 returns −180..180. Adding 360 and taking Mod 360 maps this to 0..360, so −90
        ' (west) becomes 270.
        Return (Math.Atan2(y, x) * 180.0 / Math.PI + 360.0) Mod 360.0

    End Function

    ''' <summary>
    ''' Great-circle distance in whole kilometres by the haversine formula. Example: (0, 0) to (0,
    ''' 1) gives a central angle of 0.017453 rad, times 6371 ≈ 111.19, returned as 111.
    ''' </summary>
    Public Function CalculateDistance(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As Integer
        ' Konvertiere Breiten- und Längengrade in Radianten
        Dim lat1Rad As Double = DegreesToRadians(lat1)
        Dim lon1Rad As Double = DegreesToRadians(lon1)
        Dim lat2Rad As Double = DegreesToRadians(lat2)
        Dim lon2Rad As Double = DegreesToRadians(lon2)

        ' Haversine-Formel
        Dim dLat As Double = lat2Rad - lat1Rad
        Dim dLon As Double = lon2Rad - lon1Rad

        ' a is the haversine of the central angle. It stays within 0..1 for real coordinates,
        ' which the Sqrt(1 − a) below requires.
        Dim a As Double = Math.Sin(dLat / 2) * Math.Sin(dLat / 2) + Math.Cos(lat1Rad) * Math.Cos(lat2Rad) * Math.Sin(dLon / 2) * Math.Sin(dLon / 2)
        ' Using Atan2 rather than an arcsine keeps the result stable for nearly antipodal points,
        ' where a approaches 1.
        Dim c As Double = 2 * Math.Atan2(Math.Sqrt(a), Math.Sqrt(1.0 - a))

        ' Entfernung berechnen
        Dim distance As Double = EarthRadiusKm * c

        ' CInt rounds to the nearest integer, with halves going to the even neighbour. It does not
        ' truncate.
        Return CInt(distance)
    End Function

    ''' <summary>
    ''' Shared degree-to-radian conversion for CalculateDistance. The other geometry functions
    ''' inline the same formula.
    ''' </summary>
    Private Function DegreesToRadians(degrees As Double) As Double
        Return degrees * Math.PI / 180.0
    End Function

    ''' <summary>
    ''' Returns the centre of a 4- or 6-character Maidenhead locator in degrees. Example: "JO31"
    ''' gives J = 9 → lon 0 and O = 14 → lat 50, plus 3×2 and 1×1 → (51, 6), centred to (51.5, 7).
    ''' Lower-case input is upper-cased first.
    ''' </summary>
    Public Function LocatorToLatLonCenter(ByVal locator As String) As (Latitude As Double, Longitude As Double)
        Try
            ' Überprüfen des Locator-Formats
            If String.IsNullOrEmpty(locator) OrElse (locator.Length <> 4 AndAlso locator.Length <> 6) Then
                ' The sentinel (999, 999) is outside IsValidLatLon's ranges, so that check rejects
                ' it. Callers should test for it before plotting.
                Return (999, 999)
            End If

            ' Konvertieren des Locators in Großbuchstaben
            locator = locator.ToUpper()

            ' Längen- und Breitengradberechnung
            Dim lon As Double = (Asc(locator(0)) - Asc("A")) * 20.0 - 180
            ' The first letter pair selects a 20° × 10° field counted from −180 and −90. "A" is 0.
            Dim lat As Double = (Asc(locator(1)) - Asc("A")) * 10.0 - 90

            ' The digits select a 2° × 1° square inside the field. A non-digit here makes CDbl
            ' throw, and the Catch returns the sentinel.
            lon += CDbl(locator(2).ToString) * 2
            lat += CDbl(locator(3).ToString) * 1

            ' Bei 6-stelligen Locator auch die Längen- und Breitengradanteile berechnen
            If locator.Length = 6 Then
                ' The sub-square letters divide the square into 24 × 24 cells of 5' × 2.5'.
                ' Example: "JO31le" adds l = 11 → 0.9167° and e = 4 → 0.1667°.
                lon += (Asc(locator(4)) - Asc("A")) * (2.0 / 24)
                lat += (Asc(locator(5)) - Asc("A")) * (1.0 / 24)

                ' Berechnung auf den Mittelpunkt des Feldes
                lon += (2.0 / 24) / 2
                ' A half cell is added to reach the centre. For "JO31le" this gives lat 51.1875
                ' and lon 6.9583.
                lat += (1.0 / 24) / 2
            Else
                ' Berechnung auf den Mittelpunkt des Feldes
                lon += 1
                ' For a 4-character locator the centre is half of a 2° × 1° square, so +1°
                ' longitude and +0.5° latitude.
                lat += 0.5
            End If

            ' Rückgabe der geographischen Position als Breiten- und Längengrad
            Return (lat, lon)
        Catch ex As Exception
            ' Any parsing error, such as a non-digit in position 3 or 4, gives the same sentinel
            ' as a bad length.
            Return (999, 999)
        End Try
    End Function


    ''' <summary>
    ''' Returns the south-west and north-east corners of the locator's square for map drawing.
    ''' Example: "JO31" gives SW (51, 6) and NE (52, 8). "JO31le" gives SW (51.1667, 6.9167) and NE
    ''' (51.2083, 7.0). Only the first six characters are read.
    ''' </summary>
    Public Function LocatorToBounds(locator As String) As (sw As PointLatLng, ne As PointLatLng)
        locator = locator.Trim().ToUpperInvariant()

        ' This throws instead of returning a sentinel the way LocatorToLatLonCenter does, so
        ' callers must catch ArgumentException. A Nothing locator fails even earlier at Trim.
        If locator.Length < 4 Then Throw New ArgumentException("Invalid locator")

        ' Parse the maidenhead locator
        Dim longitude As Double = (AscW(locator(0)) - 65) * 20 - 180
        Dim latitude As Double = (AscW(locator(1)) - 65) * 10 - 90

        If locator.Length >= 4 Then
            ' Subtracting 48 maps the character codes "0".."9" to 0..9. Subtracting 65 above maps
            ' "A" to 0.
            longitude += (AscW(locator(2)) - 48) * 2
            latitude += (AscW(locator(3)) - 48) * 1
        End If

        If locator.Length >= 6 Then
            ' Each sub-square letter moves the corner by 1/24 of the 2° × 1° square.
            longitude += (AscW(locator(4)) - 65) * (2.0 / 24)
            latitude += (AscW(locator(5)) - 65) * (1.0 / 24)
        End If

        ' Define bounds for 6-character locator
        Dim lonIncrement As Double = 20.0 ' 2 degrees for 4-char, reduced for 6-char below
        ' The 20/10 starting values are always replaced, because the length check above guarantees
        ' at least four characters.
        Dim latIncrement As Double = 10.0 ' 1 degree for 4-char, reduced for 6-char below

        If locator.Length >= 4 Then
            ' A square is 2° wide and 1° high.
            lonIncrement = 2.0
            latIncrement = 1.0
        End If

        If locator.Length >= 6 Then
            ' For six characters the box shrinks to one sub-square, 0.0833° × 0.0417°.
            lonIncrement /= 24
            latIncrement /= 24
        End If

        Dim point1 As New PointLatLng(latitude, longitude)
        ' point2 is the opposite corner, found by adding the box size to the SW corner.
        Dim point2 As New PointLatLng(latitude + latIncrement, longitude + lonIncrement)

        Return (point1, point2)
    End Function


    ''' <summary>
    ''' Rejects NaN and infinities first, because both range comparisons are False for NaN. Both
    ''' ranges include their end points, so the poles and ±180 pass.
    ''' </summary>
    Public Function IsValidLatLon(lat As Double, lon As Double) As Boolean
        If Double.IsNaN(lat) OrElse Double.IsNaN(lon) Then Return False
        If Double.IsInfinity(lat) OrElse Double.IsInfinity(lon) Then Return False

        If lat < -90 OrElse lat > 90 Then Return False
        If lon < -180 OrElse lon > 180 Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Builds a 6-character locator with a lower-case sub-square. Example: lat 51.19, lon 6.96
    ''' gives adjusted 141.19/186.96 → field "JO", square "31", sub-square "le". This round-trips
    ''' with LocatorToLatLonCenter("JO31le").
    ''' </summary>
    Public Function LatLonToLocator(lat As Double, lon As Double) As String
        ' Verschiebe die Längen- und Breitengrade, um negative Werte zu vermeiden.
        Dim adjustedLon As Double = lon + 180.0
        ' The shift makes both values non-negative, so Floor and Mod behave the same on every
        ' hemisphere.
        Dim adjustedLat As Double = lat + 90.0

        ' Berechne die QTH-Locator-Koordinaten.
        Dim lonIndex As Integer = CInt(Math.Floor(adjustedLon / 20))
        Dim latIndex As Integer = CInt(Math.Floor(adjustedLat / 10))
        ' 186.96 / 20 = 9.35 → 9 → "J", and 141.19 / 10 = 14.12 → 14 → "O".
        Dim locator1 As String = Chr(65 + lonIndex) & Chr(65 + latIndex)

        ' Berechne den zweiten Teil des QTH-Locators.
        Dim lonIndex2 As Integer = CInt(Math.Floor((adjustedLon Mod 20) / 2))
        ' The remainder inside the field gives the square digits: 186.96 Mod 20 = 6.96 / 2 → 3,
        ' and 141.19 Mod 10 = 1.19 → 1.
        Dim latIndex2 As Integer = CInt(Math.Floor((adjustedLat Mod 10) / 1))
        Dim locator2 As String = lonIndex2.ToString & latIndex2.ToString

        ' Berechne den dritten Teil des QTH-Locators.
        Dim lonIndex3 As Integer = CInt(Math.Floor((adjustedLon Mod 2) / 2 * 24))
        ' The remainder inside the square is scaled to 24 steps: 0.96 / 2 × 24 = 11.52 → 11, and
        ' 0.19 × 24 = 4.56 → 4.
        Dim latIndex3 As Integer = CInt(Math.Floor((adjustedLat Mod 1) / 1 * 24))
        ' 97 is "a", so the sub-square letters come out in lower case.
        Dim locator3 As String = Chr(97 + lonIndex3) & Chr(97 + latIndex3)

        ' Kombiniere die QTH-Locator-Teile.
        Return locator1 & locator2 & locator3
    End Function


    ''' <summary>
    ''' Drops every control character, including CR, LF and tab, so a console entry stays on one
    ''' line.
    ''' </summary>
    Private Function CleanString(ByVal input As String) As String
        Return New String(input.Where(Function(c) Not Char.IsControl(c)).ToArray())
    End Function

    ''' <summary>
    ''' wert is a string converted implicitly to an Integer ARGB value, and the return type is
    ''' Object. Alpha is dropped and the result is 0xRRGGBB. Example: "16711680" (red 255) returns
    ''' 16711680.
    ''' </summary>
    Public Function GetARGBFromValue(ByVal wert As String)
        Dim KatFarbe As Color

        ' A non-numeric wert fails in this implicit conversion and throws to the caller.
        KatFarbe = Color.FromArgb(wert)
        Dim r As Integer = KatFarbe.R
        Dim g As Integer = KatFarbe.G
        Dim b As Integer = KatFarbe.B
        ' Shifting R by 16 and G by 8 packs the channels into the RGB integer layout that
        ' GetContrastColor takes apart again.
        Return ((r << 16) Or (g << 8) Or b)


    End Function

    ''' <summary>
    ''' Exits the application when another process runs the same executable. It looks only at
    ''' processes whose name contains "cluster-tci-bridge", reads each one's command line over WMI,
    ''' and compares it with Application.ExecutablePath. Elapsed time is logged at the end.
    ''' </summary>
    Public Sub checkRunningInstance()

        Dim swatch As New Stopwatch()
        swatch.Start()

        Dim thisid As Double
        Dim filetocheck As String
        Dim filefound As String
        Dim instancia As New Process

        ' The current process ID is kept so the process does not match itself.
        thisid = Process.GetCurrentProcess.Id
        Dim workingProcesses() As Process = Process.GetProcesses()
        filetocheck = Application.ExecutablePath

        Try
            Logger.WriteDebug("helper: checkRunningInstance() checking if an instance of the program is already running from the same directory", LogLevel.DebugLevel)
            ' Reuses the instancia variable as the loop variable. The Process created at its
            ' declaration is replaced on the first pass.
            For Each instancia In workingProcesses
                ' The process name is lower-cased before the substring test, so the match ignores
                ' case.
                If InStr(instancia.ProcessName.ToLower, "cluster-tci-bridge") > 0 Then
                    Logger.WriteDebug("helper: checkRunningInstance() We found a running instance", LogLevel.DebugLevel)
                    ' WMI returns the full command line, which Process does not expose. The query
                    ' is filtered to the single PID being examined.
                    Using searcher As New Management.ManagementObjectSearcher("SELECT CommandLine FROM Win32_Process WHERE ProcessId = " & instancia.Id)
                        For Each obj As Management.ManagementObject In searcher.Get()
                            Dim pid As Double = instancia.Id
                            ' Quotes around the executable path are removed so a quoted command
                            ' line can equal the unquoted ExecutablePath.
                            filefound = Replace(obj("CommandLine").ToString, """", "")
                            ' A match on the own PID is only logged as "own".
                            If pid <> thisid Then
                                Logger.WriteDebug("helper: checkRunningInstance() found ProcID=" & pid & " this ProcID=" & thisid, LogLevel.DebugLevel)
                                'If the same executable is running we should stop...
                                If Trim(LCase(filefound)) = Trim(LCase(filetocheck)) Then
                                    ' The comparison is trimmed and lower-cased on both sides, so
                                    ' path casing differences do not matter.
                                    Logger.WriteDebug("helper: checkRunningInstance() found file=" & filefound & " thisfile=" & filetocheck, LogLevel.DebugLevel)
                                    SplashScreen1.Close()
                                    MsgBox("An instance of " & Form1.appname & " is already running from this directory. Exiting now!")
                                    Logger.WriteDebug("helper: checkRunningInstance() An instance of " & Form1.appname & " is already running from this directory. Exiting now!", LogLevel.Warn)
                                    ' Application.Exit only starts shutdown. Exit Sub stops the
                                    ' scan so no second message box appears.
                                    Application.Exit()
                                    Exit Sub
                                End If
                            Else
                                Logger.WriteDebug("helper: checkRunningInstance() Found instance is own. All good here.", LogLevel.Info)
                            End If

                        Next
                    End Using
                End If
            Next

        Catch ex As Exception
            Logger.WriteDebug("ERROR: check running processes. Ex=" & ex.Message, LogLevel.Error)
            Logger.WriteDebug("ERROR: check running processes ex=" & ex.StackTrace, LogLevel.Error)
        End Try
        swatch.Stop()
        Logger.WriteDebug($"helper - checkRunningInstance() Took {swatch.ElapsedMilliseconds}ms", LogLevel.DebugLevel)

    End Sub

    ''' <summary>
    ''' The defaults 3 and "abc" are sentinels meaning "use the configured sound". Type 0 plays an
    ''' embedded wav, type 1 plays a file from disk, and any other type plays nothing. Calls less
    ''' than three seconds after the last accepted call are dropped.
    ''' </summary>
    Public Sub PlayNotification(Optional typ As Integer = 3, Optional path As String = "abc")
        Dim cooldownSec As Integer = 3

        ' A guard that keeps a negative cooldown from ever blocking calls. It has no effect while
        ' the value is fixed at 3.
        If cooldownSec < 0 Then cooldownSec = 0

        ' Example: calls at t = 0 s and t = 2 s, so the second is skipped. A call at t = 3.5 s
        ' plays. The skipped call does not move lastPlayed.
        If (DateTime.Now - lastPlayed).TotalSeconds < cooldownSec Then
            Logger.WriteDebug($"helper: PlayNotification() skipped due to cooldown ({cooldownSec}s)", LogLevel.Info)
            Exit Sub
        End If

        ' The timestamp is updated before any sound is loaded, so a missing or broken file still
        ' starts the cooldown.
        lastPlayed = DateTime.Now

        ' The sentinels are replaced from Form1, so passing typ = 3 or path "abc" on purpose
        ' always yields the configured values.
        If typ = 3 Then typ = Form1.AlarmSoundType
        If path = "abc" Then path = Form1.AlarmSoundFile

        ' Play does not wait for the sound to finish, so the caller is not held up for its length.
        Select Case typ
            Case 0
                ' The resource name has the form root namespace + file name. ListEmbeddedResources
                ' can log the real names if this lookup returns Nothing.
                Using soundStream As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream("Cluster_TCI_Bridge.notify.wav")
                    If soundStream Is Nothing Then
                        Logger.WriteDebug("helper: PlayNotification() embedded wav file notify.wav not found!", LogLevel.Warn)
                        Exit Sub
                    End If

                    Using player As New SoundPlayer(soundStream)
                        player.Play()
                    End Using
                End Using

            Case 1
                Try
                    ' A blank or non-existent path is logged and ignored, so a misconfigured alarm
                    ' file never throws to the caller.
                    If String.IsNullOrWhiteSpace(path) OrElse Not System.IO.File.Exists(path) Then
                        Logger.WriteDebug($"helper: PlayNotification() wave file {path} not found!", LogLevel.Warn)
                        Exit Sub
                    End If
                    ' SoundPlayer raises InvalidOperationException for data that is not a valid
                    ' wave file. That case gets its own log message below.
                    Using player As New SoundPlayer(path)
                        player.Play()
                    End Using
                Catch ex As InvalidOperationException
                    Logger.WriteDebug($"helper: PlayNotification() wave file {path} not valid! Ex={ex.Message}", LogLevel.Warn)
                Catch ex As Exception
                    Logger.WriteDebug($"helper: PlayNotification() unable to play wave file {path} Ex={ex.Message}", LogLevel.Error)
                End Try
        End Select
    End Sub
    ''' <summary>
    ''' Sets the text on the shared tray icon and shows the balloon for 3000 ms. The icon is created
    ''' visible on first use and stays in the tray afterwards.
    ''' </summary>
    Public Sub ShowNotification(title As String, text As String)
        ' Lazy creation keeps a single NotifyIcon, so repeated notifications do not add more tray
        ' icons.
        If notifyIcon Is Nothing Then
            notifyIcon = New NotifyIcon()
            notifyIcon.Icon = SystemIcons.Information ' Oder ein eigenes Icon
            notifyIcon.Visible = True
        End If

        notifyIcon.BalloonTipTitle = title
        notifyIcon.BalloonTipText = text
        notifyIcon.BalloonTipIcon = ToolTipIcon.Info
        ' The timeout is only a request. Windows may show the balloon for a different length of
        ' time.
        notifyIcon.ShowBalloonTip(3000)
    End Sub

    ' Returns TRUE if the string is a valid IP address, else FALSE
    Public Function IsIPAddressValid(addrString As String) As Boolean
        Try

            ' We use Split to get discrete parts of the string
            Dim addrParts() As String = addrString.Split(New Char() {"."c})

            ' If we do not have 4 Parts, return False
            If addrParts.Length <> 4 Then Return False

            ' If we cannot parse any of the four parts into an integer, return False
            For Each strPart As String In addrParts
                ' The initial value 1 is always overwritten by TryParse.
                Dim i As Integer = 1
                ' Empty parts such as those in "1..2.3" fail TryParse, so doubled dots are
                ' rejected.
                If Not Int32.TryParse(strPart, i) Then Return False
                ' Runs after TryParse succeeded, so CDbl cannot throw here.
                If CDbl(strPart) > 255 Then Return False
            Next
            Return True

        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Accepts only integers from 1 to 65535. Example: "0", "65536" and "http" are all rejected.
    ''' Values outside Int32 fail TryParse.
    ''' </summary>
    Public Function isValidPort(portStr As String) As Boolean
        Dim i As Integer

        If Not Integer.TryParse(portStr, i) Then
            Return False ' Port ist keine Zahl
        End If

        ' Port 0 is excluded along with anything above the 16-bit range.
        If i < 1 OrElse i > 65535 Then
            Return False ' Port liegt außerhalb des gültigen Bereichs
        End If

        Return True ' Port ist gültig
    End Function

    ''' <summary>
    ''' Accepts literal IPv4 or IPv6 addresses, or a bare host name that the Uri parser keeps
    ''' unchanged as its host.
    ''' </summary>
    Public Function IsValidIpAddressOrHostname(input As String) As Boolean
        If String.IsNullOrWhiteSpace(input) Then
            Return False
        End If

        ' Prüfen, ob es eine IP-Adresse ist
        Dim addr As IPAddress = Nothing
        ' IPAddress.TryParse is tried first, so dotted numbers never reach the URI check.
        If IPAddress.TryParse(input, addr) Then
            Return True ' Es ist eine gültige IP-Adresse
        End If

        ' Prüfen, ob es ein gültiger Hostname ist
        Try
            Dim uri As Uri = Nothing
            If Uri.TryCreate("https://" & input, UriKind.Absolute, uri) Then
                ' Wenn die URI-Erstellung erfolgreich ist, ist es ein gültiger Hostname
                If uri.Scheme = Uri.UriSchemeHttp OrElse uri.Scheme = Uri.UriSchemeHttps Then
                    ' Requiring Host to equal the input exactly rejects input carrying a port, a
                    ' path, user info or a query, because those parts are not in Uri.Host.
                    Return uri.Host = input AndAlso Not input.Contains("/")
                End If
            End If
        Catch
            ' Fehler beim Parsen des Hostnamens
            Return False
        End Try

        Return False ' Ungültige Eingabe
    End Function
    ''' <summary>
    ''' Function to get all existing bands
    ''' </summary>
    ''' <returns></returns>
    Public Function GetBands() As List(Of String)
        ' A new list is built on every call, so callers may change the returned list. It holds 18
        ' bands, ordered from long to short wavelength.
        Return New List(Of String) From {
        "160 M", "80 M", "60 M", "40 M", "30 M",
        "20 M", "17 M", "15 M", "12 M", "10 M",
        "8 M", "6 M", "5 M", "4 M", "2 M",
        "70 CM", "23 CM", "13 CM"
        }
    End Function

    ''' <summary>
    ''' Function to calculate the band of a single frequency
    ''' </summary>
    ''' <param name="freqDbl">Frequency in kHz (1800=160m,3500=80m,..)</param>
    ''' <returns></returns>
    Public Function getBand(freqDbl)
        ' freqDbl is untyped, and the comparisons run late-bound on whatever is passed. The value
        ' is read as kHz. The tests run top to bottom and the first match wins. Example: 14074 →
        ' "20 M", 5357 → "60 M", 6000 → "".
        Try
            ' This range and the 60 M one use strict bounds, so 470 and 475 themselves return "".
            ' Every other band includes both ends.
            If freqDbl > 470 And freqDbl < 475 Then Return "630 M"
            If freqDbl >= 1800 And freqDbl <= 2000 Then Return "160 M"
            If freqDbl >= 3500 And freqDbl <= 4000 Then Return "80 M"
            ' Covers everything strictly between 5000 and 6000 kHz, so any frequency in that span
            ' counts as 60 M.
            If freqDbl > 5000 And freqDbl < 6000 Then Return "60 M"
            If freqDbl >= 7000 And freqDbl <= 7300 Then Return "40 M"
            If freqDbl >= 10000 And freqDbl <= 10500 Then Return "30 M"
            If freqDbl >= 14000 And freqDbl <= 14350 Then Return "20 M"
            If freqDbl >= 18000 And freqDbl <= 18200 Then Return "17 M"
            If freqDbl >= 21000 And freqDbl <= 21450 Then Return "15 M"
            If freqDbl >= 24000 And freqDbl <= 25000 Then Return "12 M"
            If freqDbl >= 28000 And freqDbl <= 30000 Then Return "10 M"
            If freqDbl >= 40000 And freqDbl <= 42000 Then Return "8 M"
            If freqDbl >= 50000 And freqDbl <= 56000 Then Return "6 M"
            If freqDbl >= 70000 And freqDbl <= 71000 Then Return "4 M"
            If freqDbl >= 144000 And freqDbl <= 146000 Then Return "2 M"
            If freqDbl >= 430000 And freqDbl <= 440000 Then Return "70 CM"
            If freqDbl >= 1240000 And freqDbl <= 1300000 Then Return "23 CM"
            If freqDbl >= 2300000 And freqDbl <= 2450000 Then Return "13 CM"
            If freqDbl >= 3300000 And freqDbl <= 3500000 Then Return "9 CM"
            If freqDbl >= 5650000 And freqDbl <= 5925000 Then Return "5 CM"
            If freqDbl >= 10000000 And freqDbl <= 10500000 Then Return "3 CM"
            If freqDbl >= 24000000 And freqDbl <= 24250000 Then Return "1.2 CM"
            ' Frequencies in no listed range get an empty string, the same value the error path
            ' returns.
            Return ""
        Catch ex As Exception
            ' A value that cannot be compared numerically, such as a non-numeric string, ends here
            ' and returns "" without throwing.
            If Form1.debugLog Then Logger.WriteDebug("helper: getBand for frequency " & freqDbl & " : EXCEPTION " & ex.Message, LogLevel.Error)
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Removes commas, semicolons, colons, angle brackets and backslashes from a string
    ''' in order to avoid validation errors like "Illegal characters in path" 
    ''' when used in file paths.
    ''' </summary>
    Public Function CleanComment(input As String) As String
        ' Removes these six characters wherever they appear. Example: "a,b;c:d" becomes "abcd". A
        ' Nothing input throws, and CleanCommentForTci guards against that.
        Dim invalidChars As Char() = {","c, ";"c, ":"c, "<"c, ">"c, "\"c}
        For Each c As Char In invalidChars
            input = input.Replace(c.ToString(), String.Empty)
        Next
        Return input
    End Function

    ''' <summary>
    ''' Builds a one-line TCI spot comment. Example: "a,b" &amp; vbCrLf &amp; vbTab &amp; "c   d"
    ''' becomes "ab c d".
    ''' </summary>
    Public Function CleanCommentForTci(input As String) As String
        ' Nothing becomes an empty string before CleanComment, so this variant never throws on a
        ' missing comment.
        Dim s As String = CleanComment(If(input, String.Empty))

        ' Keep TCI spot comments on a single line without tabs or double spaces.
        s = s.Replace(ChrW(13) & ChrW(10), " ")
        ' CRLF is replaced first so a Windows line break becomes one space and not two. Any lone
        ' CR or LF is handled afterwards.
        s = s.Replace(ChrW(13), " ")
        s = s.Replace(ChrW(10), " ")
        s = s.Replace(ChrW(9), " ")

        ' Repeats until no double space remains. One Replace pass turns four spaces into two, so a
        ' single pass would not be enough.
        Do While s.Contains("  ")
            s = s.Replace("  ", " ")
        Loop

        Return s.Trim()
    End Function

    ''' <summary>
    ''' Parses the three ByRef outputs from strings. It returns False at the first value that fails
    ''' to parse or is out of range: latitude −90..90, longitude −180..180, zoom greater than 0 and
    ''' at most 10. Outputs already parsed keep their values even when the function returns False.
    ''' </summary>
    Public Function ValidateMapParameters(_lat As String, _lon As String, _zoom As String, ByRef latitude As Double, ByRef longitude As Double, ByRef zoom As Double) As Boolean
        ' Commas are turned into points and parsed with the invariant culture, so "51,5" and
        ' "51.5" both give 51.5 on any system locale.
        Dim ci As CultureInfo = CultureInfo.InvariantCulture
        ' Comma Replacement if necessary
        If Not Double.TryParse(_lat.Replace(",", "."), NumberStyles.Any, ci, latitude) OrElse latitude < -90 OrElse latitude > 90 Then
            Return False
        End If
        If Not Double.TryParse(_lon.Replace(",", "."), NumberStyles.Any, ci, longitude) OrElse longitude < -180 OrElse longitude > 180 Then
            Return False
        End If
        ' Zero is rejected and 10 is allowed.
        If Not Double.TryParse(_zoom.Replace(",", "."), NumberStyles.Any, ci, zoom) OrElse zoom <= 0 OrElse zoom > 10 Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Moves a broken XML file aside so it is not read again and is kept for inspection. The backup
    ''' always goes to the startup folder as &lt;name&gt;_broken.xml, whatever folder the source was
    ''' in. An older backup with that name is deleted first.
    ''' </summary>
    Public Sub RenameBrokenXMLFile(filenameXML As String)
        Try
            ' Delete the old backup file if it exists
            Dim fileName As String = Path.GetFileNameWithoutExtension(filenameXML)
            ' Example: C:\data\spots.xml becomes <startup folder>\spots_broken.xml.
            Dim backupFilePath As String = Path.Combine(Application.StartupPath, fileName & "_broken.xml")
            If File.Exists(backupFilePath) = True Then
                File.Delete(backupFilePath)
            End If
            ' File.Move fails when the destination exists, which is why the old backup is deleted
            ' above. A missing source raises an IO exception that is only logged.
            File.Move(filenameXML, backupFilePath)
        Catch ex As IO.IOException
            Logger.WriteDebug("Error on renaming the corrupt xml-file: " + ex.Message, LogLevel.Warn)

        Catch ex As System.Exception
            Logger.WriteDebug("Unexpected error on renaming the corrupt xml-file: " + ex.Message, LogLevel.Warn)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a UTF-8 XML spot document for UDP. All parameters are untyped. time must start with
    ''' four digits HHmm, and the timestamp gets today's UTC date with seconds set to 0. Only
    ''' spotter, dx and comment pass through SecurityElement.Escape.
    ''' </summary>
    Public Function GetXMLForUDP(dx, freqdbl, mode, band, time, spotter, comment)

        ' Step 1: Gather Application Information
        Dim appName As String = Application.ProductName
        Dim stationName As String = System.Environment.MachineName
        ' Step 2: Calculate Timestamp
        Dim dateUTC As DateTime = DateTime.UtcNow.Date
        ' Substring and Integer.Parse throw on a time shorter than four characters or on
        ' non-digits. The exception goes to the caller.
        Dim hours As Integer = Integer.Parse(time.Substring(0, 2))
        Dim minutes As Integer = Integer.Parse(time.Substring(2, 2))
        ' Example: time "1432" gives today's UTC date at 14:32:00. An hour above 23 makes the
        ' DateTime constructor throw.
        Dim timestampUTC As New DateTime(dateUTC.Year, dateUTC.Month, dateUTC.Day, hours, minutes, 0, DateTimeKind.Utc)
        Dim timestampString As String = timestampUTC.ToString("yyyy-MM-dd HH:mm:ss")
        ' Step 3: Construct the XML

        Dim xmlBuilder As New System.Text.StringBuilder()
        ' XML Header

        xmlBuilder.AppendLine("<?xml version=""1.0"" encoding=""utf-8""?>")
        ' Start of XML
        xmlBuilder.AppendLine("<spot>")
        ' App Name and Station Name
        xmlBuilder.AppendLine($"    <app>{appName}</app>")
        xmlBuilder.AppendLine($"    <StationName>{stationName}</StationName>")
        ' Spot Information
        xmlBuilder.AppendLine($"    <timestamp>{timestampString}</timestamp>")
        ' Escape turns the XML special characters into entities so callsigns and comments cannot
        ' break the document.
        xmlBuilder.AppendLine($"    <spottercall>{System.Security.SecurityElement.Escape(spotter)}</spottercall>")
        xmlBuilder.AppendLine($"    <band>{band}</band>")
        xmlBuilder.AppendLine($"    <frequency>{CDbl(freqdbl).ToString(System.Globalization.CultureInfo.InvariantCulture)}</frequency>")
        xmlBuilder.AppendLine($"    <mode>{mode}</mode>")
        xmlBuilder.AppendLine($"    <dxcall>{System.Security.SecurityElement.Escape(dx)}</dxcall>")
        xmlBuilder.AppendLine($"    <comment>{System.Security.SecurityElement.Escape(comment)}</comment>")
        ' End of XML
        xmlBuilder.AppendLine("</spot>")
        Return xmlBuilder.ToString()

    End Function

    ''' <summary>
    ''' Logs every manifest resource name of the executing assembly. This helps check the names used
    ''' by PlayNotification and the embedded DLL loaders.
    ''' </summary>
    Public Sub ListEmbeddedResources()
        Dim resources() As String = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceNames()
        Logger.WriteDebug("List resources:", LogLevel.DebugLevel)
        For Each resource As String In resources
            Logger.WriteDebug("Found resource:" & resource, LogLevel.DebugLevel)
        Next
    End Sub

    ''' <summary>
    ''' Loads the embedded Newtonsoft.Json assembly from a resource and registers an AssemblyResolve
    ''' handler that returns it. It must run before the runtime first tries to resolve that
    ''' assembly. A missing resource throws FileNotFoundException.
    ''' </summary>
    Public Sub LoadEmbeddedDll()

        Dim assembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim resourceName As String = "Cluster_TCI_Bridge.Newtonsoft.Json.dll"

        Using stream As IO.Stream = assembly.GetManifestResourceStream(resourceName)
            If stream Is Nothing Then
                Throw New IO.FileNotFoundException(String.Format("Ressource '{0}' nicht gefunden.", resourceName))
            End If

            ' The array is sized to the whole stream. A single Read call is expected to fill it.
            Dim assemblyData(CInt(stream.Length) - 1) As Byte
            stream.Read(assemblyData, 0, assemblyData.Length)

            ' Loaded from bytes, the assembly has no file location. Resolution therefore has to go
            ' through the handler below.
            Dim loadedAssembly As Reflection.Assembly = Reflection.Assembly.Load(assemblyData)

            ' The handler compares only the name prefix, so any requested version of
            ' Newtonsoft.Json gets this copy. Each call adds one more handler.
            AddHandler AppDomain.CurrentDomain.AssemblyResolve,
                Function(sender, args)
                    If args.Name.StartsWith("Newtonsoft.Json") Then
                        Return loadedAssembly
                    End If
                    Return Nothing
                End Function
        End Using
    End Sub

    ''' <summary>
    ''' Same pattern as LoadEmbeddedDll for the One_Sgp4 assembly. It reads the resource into
    ''' memory, loads it, and answers matching resolve requests with that instance.
    ''' </summary>
    Public Sub LoadEmbeddedSGP4Dll()

        Dim assembly As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        Dim resourceName As String = "Cluster_TCI_Bridge.One_Sgp4.dll"

        Using stream As IO.Stream = assembly.GetManifestResourceStream(resourceName)
            If stream Is Nothing Then
                Throw New IO.FileNotFoundException(String.Format("Ressource '{0}' nicht gefunden.", resourceName))
            End If

            Dim assemblyData(CInt(stream.Length) - 1) As Byte
            stream.Read(assemblyData, 0, assemblyData.Length)

            Dim loadedAssembly As Reflection.Assembly = Reflection.Assembly.Load(assemblyData)

            ' The handler returns Nothing for other names, so other handlers or normal probing can
            ' still resolve them.
            AddHandler AppDomain.CurrentDomain.AssemblyResolve,
                Function(sender, args)
                    If args.Name.StartsWith("One_Sgp4") Then
                        Return loadedAssembly
                    End If
                    Return Nothing
                End Function
        End Using
    End Sub


    ''' <summary>
    ''' Builds the telnet cluster list from the INI file. It reads section "Telnet" as index 0, then
    ''' Telnet1, Telnet2 and so on until a section has no Auto value. Example: Telnet (Auto=1),
    ''' Telnet1 (Auto=0), Telnet2 (Auto=1), with no Telnet3, gives clusters 0 and 2.
    ''' </summary>
    Public Function getClustersFromIni() As List(Of TelnetCluster)
        Dim inifile As String = Form1.inifile
        Dim clusterList As New List(Of TelnetCluster)

        ' === Lade erste Telnet-Sektion (ohne Nummer) ===
        Dim section As String = "Telnet"
        ' An empty Auto value means the base section is missing or unconfigured, and it is skipped
        ' entirely.
        Dim auto As String = INI_ReadValueFromFile(section, "Auto", "", inifile)

        ' This test also stops the auto = "" branch in the condition below from matching for the
        ' base section.
        If auto <> String.Empty Then
            Dim host As String = INI_ReadValueFromFile(section, "Host", "", inifile)
            Dim port As String = INI_ReadValueFromFile(section, "Port", "", inifile)
            Dim user As String = INI_ReadValueFromFile(section, "User", "", inifile)
            Dim pass As String = INI_ReadValueFromFile(section, "Password", "", inifile)
            ' The stored password is passed through Encryptor.Decrypt before being handed to
            ' TelnetCluster.
            pass = Encryptor.Decrypt(pass, "YOUR_ENCRYPTION_KEY")
            Dim sendshdx As Boolean = INI_ReadValueFromFile(section, "SendSHDX", "", inifile) = "1"

            ' A section is used only when Auto is "1", the port passes isValidPort and a host is
            ' set. Any other Auto value, such as "0", skips it.
            If (auto = "" OrElse auto = "1") And isValidPort(port) And host <> "" Then
                Dim cluster As New TelnetCluster(host, Convert.ToInt32(port), user, pass, sendshdx, 0)
                clusterList.Add(cluster)
            End If
        End If

        ' === Lade weitere Telnet-Sektionen, z.B. Telnet1, Telnet2, ... ===
        Dim index As Integer = 1
        ' Numbering starts at 1 and must have no gaps. The loop stops at the first numbered
        ' section with an empty Auto, and any sections after it are ignored.
        section = $"Telnet{index}"
        ' The Auto key is read twice per section, once here as the loop test and once again inside
        ' the loop.
        Do While INI_ReadValueFromFile(section, "Auto", "", inifile) <> String.Empty
            Dim host As String = INI_ReadValueFromFile(section, "Host", "", inifile)
            Dim port As String = INI_ReadValueFromFile(section, "Port", "", inifile)
            Dim user As String = INI_ReadValueFromFile(section, "User", "", inifile)
            Dim pass As String = INI_ReadValueFromFile(section, "Password", "", inifile)
            pass = Encryptor.Decrypt(pass, "YOUR_ENCRYPTION_KEY")
            auto = INI_ReadValueFromFile(section, "Auto", "", inifile)
            Dim sendshdx As Boolean = INI_ReadValueFromFile(section, "SendSHDX", "", inifile) = "1"

            ' Skipped sections still advance index, so each TelnetCluster keeps its section number
            ' even when earlier ones were left out.
            If (auto = "" OrElse auto = "1") And isValidPort(port) And host <> "" Then
                Dim cluster As New TelnetCluster(host, Convert.ToInt32(port), user, pass, sendshdx, index)
                clusterList.Add(cluster)
            End If

            ' The next section name is built here before the loop test runs again.
            index += 1
            section = $"Telnet{index}"
        Loop

        ' === Rückgabe der geladenen Cluster-Liste ===
        Return clusterList
    End Function

    ''' <summary>
    ''' Asks for a callsign and a key, checks the key against GenerateKey, and stores the values in
    ''' section General of the INI file. It then reads them back to confirm the save and calls
    ''' CheckDonationKey to update the main form. The about form owns the message boxes and is
    ''' closed on success.
    ''' </summary>
    Public Sub EnterDonationKey()
        Dim callsign As String
        Dim key As String

        ' The default text is a zero-width space. InputBox returns "" only on Cancel, so an
        ' untouched OK (the zero-width space alone) can be told apart from Cancel.
        callsign = Microsoft.VisualBasic.InputBox("Please enter your callsign:", "Callsign", ChrW(8203))

        ' An empty result means Cancel, so the method leaves without a message.
        If callsign = "" Then
            Exit Sub
        End If

        ' OK pressed with the field left untouched, which counts as an empty entry.
        If callsign = ChrW(8203) Then
            MessageBox.Show(about, "Callsign cannot be empty. Please try again.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' The zero-width space is removed wherever it is, in case the user typed around it, and
        ' then the value is trimmed.
        callsign = callsign.Replace(ChrW(8203), "").Trim()
        If callsign = "" Then
            MessageBox.Show(about, "Callsign cannot be empty. Please try again.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' Same Cancel versus empty scheme as the callsign prompt.
        key = Microsoft.VisualBasic.InputBox("Please enter or paste key:", "Key", ChrW(8203))

        If key = "" Then
            Exit Sub
        End If

        If key = ChrW(8203) Then
            MessageBox.Show(about, "Key cannot be empty. Please try again.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

            Exit Sub
        End If
        key = key.Replace(ChrW(8203), "").Trim()
        If key = "" Then
            MessageBox.Show(about, "Key cannot be empty. Please try again.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' New check with GenerateKey
        Dim generatedKey As String = GenerateKey(callsign, Application.ProductName)
        ' The comparison is exact and case-sensitive. GenerateKey returns upper-case hex, so a key
        ' typed in lower case is rejected.
        If key <> generatedKey Then
            MessageBox.Show(about, "Sorry the entered key is not valid!", "Donation key", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Exit Sub
        End If

        ' Each write runs only if the previous ones succeeded, because AndAlso short-circuits.
        Dim saveOK As Boolean = True
        ' KeyValid is set to 0 before the value and callsign change, so an interrupted save never
        ' leaves KeyValid = 1 next to a half-written key.
        saveOK = saveOK AndAlso INI_WriteValueToFile("General", "KeyValid", "0", Form1.inifile)
        saveOK = saveOK AndAlso INI_WriteValueToFile("General", "KeyValue", key, Form1.inifile)
        saveOK = saveOK AndAlso INI_WriteValueToFile("General", "KeyCallsign", callsign, Form1.inifile)
        ' KeyValid becomes 1 only after the key and callsign are stored.
        saveOK = saveOK AndAlso INI_WriteValueToFile("General", "KeyValid", "1", Form1.inifile)

        ' The empty Then branch is the success path. Reading the three values back catches writes
        ' that reported success but did not land in the file.
        If saveOK _
            AndAlso INI_ReadValueFromFile("General", "KeyValue", "", Form1.inifile) = key _
            AndAlso INI_ReadValueFromFile("General", "KeyCallsign", "", Form1.inifile) = callsign _
            AndAlso INI_ReadValueFromFile("General", "KeyValid", "", Form1.inifile) = "1" Then
        Else
            MessageBox.Show(about, "The key is valid, but could not be saved. Please check write access to the settings file:" & Environment.NewLine & Form1.inifile, "Donation key", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' Re-reads the stored values and updates the donate picture and callsign label on Form1,
        ' the same way as at startup.
        CheckDonationKey()

        MessageBox.Show(about, "Key is valid. Donate-Button will be hidden! Thank you very much! 73 de Ixdarel, ZENRIDOR", "Donation key", MessageBoxButtons.OK, MessageBoxIcon.Information)
        about.Close()
    End Sub

    ''' <summary>
    ''' Generate a Key from Callsign and Applicationname
    ''' </summary>
    ''' <param name="callsign">Callsign of User</param>
    ''' <param name="applicationName">Name of the Application (Cluster-TCI-Bridge)</param>
    ''' <returns>Generated Key (8 hex characters)</returns>
    Public Function GenerateKey(ByVal callsign As String, ByVal applicationName As String) As String
        ' The key is the first 8 hex characters of SHA-256 over "CALLSIGN|applicationName|salt".
        ' The callsign is upper-cased first, so "abc" and "ABC" get the same key. The application
        ' name is used with its case unchanged.
        Dim salt As String = "ZENRIDOR"
        ' The "|" separators keep different callsign and name splits from producing the same input
        ' string.
        Dim combinedString As String = $"{callsign.ToUpper()}|{applicationName}|{salt}"

        Using sha As SHA256 = SHA256.Create()
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(combinedString)
            Dim hash As Byte() = sha.ComputeHash(bytes)
            ' BitConverter gives upper-case hex pairs joined by "-". Removing the hyphens leaves
            ' 64 characters.
            Dim hashString As String = BitConverter.ToString(hash).Replace("-", "")
            ' Only 32 bits of the hash are kept.
            Dim reducedKey As String = hashString.Substring(0, 8) ' Reduzierung auf 8 Zeichen

            Return reducedKey.ToUpper()
        End Using
    End Function

    ''' <summary>
    ''' Checks the stored donation key at any time and sets Form1's donate picture and callsign
    ''' label to match. Only KeyValid = "1" with a matching key hides the donate picture. Any other
    ''' state shows it.
    ''' </summary>
    Public Sub CheckDonationKey()
        ' A missing or "0" KeyValid leaves the stored values unchecked and untouched.
        If INI_ReadValueFromFile("General", "KeyValid", "", Form1.inifile) = "1" Then
            Dim callsign As String
            Dim keyvalue As String
            Dim generatedkey As String
            callsign = INI_ReadValueFromFile("General", "KeyCallsign", "", Form1.inifile)
            keyvalue = INI_ReadValueFromFile("General", "KeyValue", "", Form1.inifile)
            generatedkey = GenerateKey(callsign, Application.ProductName)

            ' A stored key that no longer matches its callsign, for example after editing or under
            ' a different ProductName, is cleared and KeyValid is set to 0.
            If keyvalue <> generatedkey Then
                'reset to default
                INI_WriteValueToFile("General", "KeyValue", "", Form1.inifile)
                INI_WriteValueToFile("General", "KeyCallsign", "", Form1.inifile)
                INI_WriteValueToFile("General", "KeyValid", "0", Form1.inifile)
                Form1.pbDonate.Visible = True
                Form1.LblCallsign.Visible = False
            Else
                ' The label shows the stored callsign upper-cased, whatever case it was saved in.
                Form1.LblCallsign.Visible = True
                Form1.LblCallsign.Text = callsign.ToUpper
                Form1.pbDonate.Visible = False
            End If
        Else
            Form1.pbDonate.Visible = True
            Form1.LblCallsign.Visible = False
        End If
    End Sub
    ''' <summary>
    ''' Picks black or white text for a background using the weighted luminance 0.299R + 0.587G +
    ''' 0.114B, in the range 0..255, with a threshold of 128. Example: grey (150,150,150) has
    ''' luminance 150, so black here. GetContrastcolorNew, with its threshold of 170, returns white
    ''' for the same grey.
    ''' </summary>
    Public Function GetContrastColorSpecial(bg As Color) As Color
        Dim luminance As Double = (0.299 * bg.R + 0.587 * bg.G + 0.114 * bg.B)
        Return If(luminance > 128, Color.Black, Color.White)
    End Function

    ''' <summary>
    ''' Same luminance formula with a higher threshold of 170. Only fairly bright backgrounds get
    ''' black text.
    ''' </summary>
    Public Function GetContrastcolorNew(col As Color) As Color
        'Return complimentary color
        Dim brightness As Double
        brightness = (0.299 * col.R) + (0.587 * col.G) + (0.114 * col.B)
        ' Example: yellow (255,255,0) has brightness 226.6, so black. Pure red (255,0,0) has 76.2,
        ' so white.
        If brightness > 170 Then
            Return Color.Black
        Else
            Return Color.White
        End If

    End Function


    ''' <summary>
    ''' Integer variant for packed 0xRRGGBB values such as the output of GetARGBFromValue. Black or
    ''' white comes back masked to 24 bits, that is 0 or 0xFFFFFF.
    ''' </summary>
    Public Function GetContrastColor(rgbValue As Integer) As Integer
        Try
            ' RGB-Werte extrahieren
            Dim r As Integer = (rgbValue >> 16) And &HFF
            Dim g As Integer = (rgbValue >> 8) And &HFF
            Dim b As Integer = rgbValue And &HFF

            ' Berechne die Helligkeit
            Dim brightness As Double = 0.299 * r + 0.587 * g + 0.114 * b

            ' Wähle eine kontrastierende Farbe (schwarz oder weiß)
            If brightness > 170 Then
                ' The mask drops the alpha byte so the result stays in the same 24-bit layout as
                ' the input.
                Return Color.Black.ToArgb() And &HFFFFFF
            Else
                Return Color.White.ToArgb() And &HFFFFFF
            End If
        Catch ex As Exception
            ' Fallback
            Return Color.Black.ToArgb()
        End Try
    End Function

    ''' <summary>
    ''' Coarse country lookup from hard-coded callsign prefixes, with the input upper-cased first.
    ''' Example: "kh6abc" → Hawaii, "K1ABC" → United States, "DL1ABC" → World.
    ''' </summary>
    Public Function GetCountryFromCallsign(ByVal callsign As String) As String
        ' Konvertiere das Rufzeichen in Großbuchstaben
        Dim upperCall As String = callsign.ToUpper()
        ' Select Case True runs the first Case whose condition is True. The specific prefixes must
        ' stay above the broad catch-all for prefixes starting with K, N or W.
        Select Case True
            ' Überprüfe verschiedene Präfixe und gib das entsprechende Land zurück
            Case upperCall.StartsWith("AH0") OrElse upperCall.StartsWith("KH0") OrElse upperCall.StartsWith("NH0") OrElse upperCall.StartsWith("WH0")
                Return "Mariana Islands"
            Case upperCall.StartsWith("AH1") OrElse upperCall.StartsWith("KH1") OrElse upperCall.StartsWith("NH1") OrElse upperCall.StartsWith("WH1")
                Return "American Phoenix (Baker/Howland Islands)"
            Case upperCall.StartsWith("AH2") OrElse upperCall.StartsWith("KH2") OrElse upperCall.StartsWith("NH2") OrElse upperCall.StartsWith("WH2") OrElse upperCall.StartsWith("KG6")
                Return "Guam"
            Case upperCall.StartsWith("AH3") OrElse upperCall.StartsWith("KH3") OrElse upperCall.StartsWith("NH3") OrElse upperCall.StartsWith("WH3")
                Return "Johnston Island"
            Case upperCall.StartsWith("AH4") OrElse upperCall.StartsWith("KH4") OrElse upperCall.StartsWith("NH4") OrElse upperCall.StartsWith("WH4")
                Return "Midway Island"
            Case upperCall.StartsWith("AH5") OrElse upperCall.StartsWith("KH5") OrElse upperCall.StartsWith("NH5") OrElse upperCall.StartsWith("WH5")
                Return "Palmyra Island"
            Case upperCall.StartsWith("AH5K") OrElse upperCall.StartsWith("KH5K") OrElse upperCall.StartsWith("NH5K") OrElse upperCall.StartsWith("WH5K")
                Return "Kingman Reef"
            Case upperCall.StartsWith("AH6") OrElse upperCall.StartsWith("AH7") OrElse upperCall.StartsWith("KH6") OrElse upperCall.StartsWith("KH7") OrElse upperCall.StartsWith("NH6") OrElse upperCall.StartsWith("NH7") OrElse upperCall.StartsWith("WH6") OrElse upperCall.StartsWith("WH7")
                Return "Hawaii"
            Case upperCall.StartsWith("AH7K") OrElse upperCall.StartsWith("KH7K") OrElse upperCall.StartsWith("NH7K") OrElse upperCall.StartsWith("WH7K")
                Return "Kure Island"
            Case upperCall.StartsWith("AH8") OrElse upperCall.StartsWith("KH8") OrElse upperCall.StartsWith("NH8") OrElse upperCall.StartsWith("WH8")
                Return "American Samoa"
            Case upperCall.StartsWith("AH9") OrElse upperCall.StartsWith("KH9") OrElse upperCall.StartsWith("NH9") OrElse upperCall.StartsWith("WH9")
                Return "Wake Island"
            Case upperCall.StartsWith("AL7") OrElse upperCall.StartsWith("KL7") OrElse upperCall.StartsWith("WL7")
                Return "Alaska"
            Case upperCall.StartsWith("KL9KA") AndAlso upperCall <= "KHZ"
                Return "US Military Personnel in Korea"
            Case upperCall.StartsWith("KA2CC")
                Return "Japan"
            Case upperCall.StartsWith("KC4")
                Return "Antarctica"
            Case upperCall.StartsWith("KG4")
                Return "Guantanamo Bay"
            Case upperCall.StartsWith("KP1") OrElse upperCall.StartsWith("NP1") OrElse upperCall.StartsWith("WP1")
                Return "Navassa Island"
            Case upperCall.StartsWith("KP2") OrElse upperCall.StartsWith("KV4") OrElse upperCall.StartsWith("NP2") OrElse upperCall.StartsWith("WP2")
                Return "Virgin Islands"
            Case upperCall.StartsWith("KP4") OrElse upperCall.StartsWith("NP4") OrElse upperCall.StartsWith("WP4")
                Return "Puerto Rico"
            Case upperCall.StartsWith("KP5") OrElse upperCall.StartsWith("NP5") OrElse upperCall.StartsWith("WP5")
                Return "Desecheo Island"
            Case upperCall.StartsWith("KX") OrElse upperCall.StartsWith("V73")
                Return "Marshall Islands"
            ' The catch-all for US prefixes. It sits after the specific K, N and W prefixes, which
            ' would otherwise be swallowed here.
            Case upperCall.StartsWith("AA") OrElse upperCall.StartsWith("AK") OrElse upperCall.StartsWith("K") OrElse upperCall.StartsWith("N") OrElse upperCall.StartsWith("W")
                Return "United States"
            Case Else
                ' Anything not matched above returns the generic "World".
                Return "World"
        End Select
    End Function

    ''' <summary>
    ''' Resolves a callsign through Form1.CTYManager and returns country, continent and coordinates.
    ''' </summary>
    Public Function GetDetailsByCallsignNew(callsign As String) As (Country As String, Continent As String, Latitude As Double, Longitude As Double)
        If Form1.CTYManager IsNot Nothing Then

            ' Resolve using CTYDataManager
            Dim result = Form1.CTYManager.ResolveCallsign(callsign)

            Return (result.Country, result.Continent, result.Latitude, result.Longitude)

        Else
            ' Without a loaded CTY manager the result is "Unknown" at (0, 0). That point passes
            ' IsValidLatLon, so callers should test the country and not the coordinates.
            Return ("Unknown", "Unknown", 0.0, 0.0)
        End If
    End Function
    ''' <summary>
    ''' Turns an "HHmmZ" spot time into a full UTC DateTime. It assumes the spot happened within the
    ''' last 24 hours. Example: at 00:05:30Z, "2358Z" becomes 23:58:30 yesterday, while "0004Z"
    ''' stays today at 00:04:30.
    ''' </summary>
    Public Function ConvertTimeToDateTime(timeString As String) As DateTime
        ' The length and the trailing Z are checked first. Integer.Parse below still throws
        ' FormatException on non-digit characters.
        If timeString.Length <> 5 OrElse Not timeString.EndsWith("Z") Then
            Throw New FormatException("Wrong time format. Expected HHmmZ")
        End If

        Dim hour As Integer = Integer.Parse(timeString.Substring(0, 2))
        Dim minute As Integer = Integer.Parse(timeString.Substring(2, 2))

        ' Parse accepts values such as 25, so the range check is what rejects impossible times.
        If hour < 0 OrElse hour > 23 OrElse minute < 0 OrElse minute > 59 Then
            Throw New FormatException("Invalid hour or minute in UTC time string.")
        End If

        ' Aktuelle UTC-Zeit holen
        Dim utcNow As DateTime = DateTime.UtcNow
        Dim currentSecond As Integer = utcNow.Second
        Dim currentMillisecond As Integer = utcNow.Millisecond

        ' Zielzeit mit aktuellem UTC-Datum, aber UTC-Zeit vom String
        Dim targetTime As DateTime = New DateTime(utcNow.Year, utcNow.Month, utcNow.Day, hour, minute, currentSecond, DateTimeKind.Utc)
        ' The current seconds and milliseconds are copied in. The result keeps sub-minute ordering
        ' relative to now, and a spot from the current minute compares as "now".
        targetTime = targetTime.AddMilliseconds(currentMillisecond)

        ' Wenn Zielzeit deutlich in der Zukunft liegt → ein Tag zurück
        If targetTime > utcNow.AddMinutes(1) Then
            ' A time more than one minute ahead of now can only be from before midnight. Moving it
            ' back a day handles spots that cross 00:00Z.
            targetTime = targetTime.AddDays(-1)
        End If

        Return targetTime
    End Function

    ''' <summary>
    ''' Berechnet den geografischen Mittelpunkt zwischen zwei Koordinaten (Breitengrad, Längengrad).
    ''' </summary>
    Public Function GetGeographicMidpoint(lat1 As Double, lon1 As Double, lat2 As Double, lon2 As Double) As (Latitude As Double, Longitude As Double)
        ' Example: the midpoint of (0, 0) and (0, 90) is (0, 45), because Bx = 0, By = 1, latMid =
        ' Atan2(0, √2) = 0 and lonMid = Atan2(1, 1) = 45°.
        Dim lat1Rad As Double = lat1 * Math.PI / 180.0
        Dim lon1Rad As Double = lon1 * Math.PI / 180.0
        Dim lat2Rad As Double = lat2 * Math.PI / 180.0
        Dim lon2Rad As Double = lon2 * Math.PI / 180.0

        Dim dLon As Double = lon2Rad - lon1Rad

        ' Bx and By project the second point onto the equatorial plane of a frame aligned with the
        ' first point's meridian.
        Dim Bx As Double = Math.Cos(lat2Rad) * Math.Cos(dLon)
        Dim By As Double = Math.Cos(lat2Rad) * Math.Sin(dLon)

        ' latMid is taken along the great circle, so for points far apart it differs from the
        ' plain average of the latitudes.
        Dim latMid As Double = Math.Atan2(Math.Sin(lat1Rad) + Math.Sin(lat2Rad), Math.Sqrt((Math.Cos(lat1Rad) + Bx) * (Math.Cos(lat1Rad) + Bx) + By * By))
        ' The longitude offset is measured from lon1. The result is lon1 plus that offset, with no
        ' wrapping applied.
        Dim lonMid As Double = lon1Rad + Math.Atan2(By, Math.Cos(lat1Rad) + Bx)

        Return (
        Latitude:=latMid * 180.0 / Math.PI,
        Longitude:=lonMid * 180.0 / Math.PI
    )
    End Function

    ''' <summary>
    ''' Streams the file through MD5 and returns 32 lower-case hex characters. The whole file is
    ''' never held in memory. A missing file throws to the caller.
    ''' </summary>
    Public Function ComputeFileHash(filePath As String) As String
        Using md5 As System.Security.Cryptography.MD5 = System.Security.Cryptography.MD5.Create()
            Using stream As System.IO.FileStream = System.IO.File.OpenRead(filePath)
                Dim hash As Byte() = md5.ComputeHash(stream)
                ' The string form is normalised so hashes from different places compare with a
                ' plain String equality.
                Return BitConverter.ToString(hash).Replace("-", "").ToLowerInvariant()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Gibt das Band für eine gegebene Frequenz in kHz zurück.
    ''' </summary>
    ''' <param name="freqkHz">Frequenz in kHz</param>
    ''' <returns>Band als String, z.B. "75m", oder "" wenn nicht gefunden</returns>
    Public Function GetSWLBandForFrequency(freqkHz As Double) As String
        ' Scans in list order with inclusive bounds. Example: 9650 → "31m", 4000 → "75m", 8000 →
        ' "" because it falls between 41m and 31m.
        For Each band In SWLBands
            If freqkHz >= band.StartKHz AndAlso freqkHz <= band.EndKHz Then
                Return band.Band
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Führt eine Aktion auf dem UI-Thread aus, wenn InvokeRequired = True ist.
    ''' Kann für Controls wie RichTextBox oder normale Controls verwendet werden.
    ''' </summary>
    Public Sub InvokeIfRequired(ctrl As Control, ByVal action As Action)
        ' Needed for calls from network or timer threads. WinForms controls may only be touched on
        ' the thread that created them.
        If ctrl.InvokeRequired Then
            ' Invoke is synchronous. The caller waits until the UI thread has run the action, and
            ' exceptions thrown inside it come back to the caller.
            ctrl.Invoke(New MethodInvoker(Sub() action()))
        Else
            action()
        End If
    End Sub
    ''' <summary>
    ''' Deletes the files directly inside the cache-hash folder under the startup path and tells the
    ''' user when done. Subfolders are left alone. A file that cannot be deleted is logged and
    ''' skipped, and the rest are still deleted.
    ''' </summary>
    Public Sub ClearCacheFiles()
        Try
            Dim cachePath As String = Path.Combine(Application.StartupPath, "cache-hash")

            ' A missing folder is not an error. It is logged and nothing is shown to the user.
            If Not Directory.Exists(cachePath) Then
                Logger.WriteDebug("ClearCacheFiles: cache-hash folder not found (" & cachePath & ")", LogLevel.Info)
                Exit Sub
            End If

            ' TopDirectoryOnly keeps the deletion to the folder's own files.
            Dim files As String() = Directory.GetFiles(cachePath, "*.*", SearchOption.TopDirectoryOnly)
            For Each file As String In files
                ' A per-file Try keeps one locked file from stopping the loop.
                Try
                    Dim fi As New FileInfo(file)
                    fi.Delete()
                    Logger.WriteDebug("ClearCacheFiles: Deleted " & file, LogLevel.Info)
                Catch ex As Exception
                    Logger.WriteDebug("ClearCacheFiles: Error deleting " & file & " - " & ex.Message, LogLevel.Warn)
                End Try
            Next

            Logger.WriteDebug("ClearCacheFiles: completed", LogLevel.Info)
            ' The completion box appears even when some files could not be deleted. Those failures
            ' are visible only in the log.
            MessageBox.Show("Alle Cache-Dateien wurden gelöscht.", "Cache bereinigt", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            Logger.WriteDebug("ClearCacheFiles: unexpected error - " & ex.Message, LogLevel.Warn)
            MessageBox.Show("Fehler beim Löschen der Cache-Dateien: " & ex.Message, "Fehler", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Signature of the EnumWindows callback. Returning False ends the enumeration early.
    ''' </summary>
    Public Delegate Function EnumWindowsProc(ByVal hWnd As IntPtr, ByVal lParam As IntPtr) As Boolean

    ''' <summary>
    ''' Calls the callback once for each top-level window until the callback returns False.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="EnumWindows")>
    Private Function EnumWindows(ByVal callback As EnumWindowsProc, ByVal lParam As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Copies at most nMaxCount − 1 characters of the window title into the builder.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="GetWindowText")>
    Private Function GetWindowText(ByVal hWnd As IntPtr, ByVal lpString As System.Text.StringBuilder, ByVal nMaxCount As Integer) As Integer
    End Function

    ''' <summary>
    ''' Brings the window to the front so the SendKeys input that follows reaches it.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SetForegroundWindow")>
    Private Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Returns the handle of the first top-level window whose title contains partialStr, ignoring
    ''' case, or IntPtr.Zero when none does. Enumeration order decides which window wins when
    ''' several match.
    ''' </summary>
    Public Function FindWindowByPartialTitle(ByVal partialStr As String) As IntPtr
        Dim foundHandle As IntPtr = IntPtr.Zero

        ' The lambda writes into the local foundHandle. EnumWindows runs synchronously, so the
        ' delegate and the local are still alive for every callback.
        EnumWindows(Function(h, l)
                        ' A 512-character buffer, so only the first 511 characters of each title
                        ' are searched.
                        Dim sb As New System.Text.StringBuilder(512)
                        GetWindowText(h, sb, sb.Capacity)
                        If sb.ToString().ToLower().Contains(partialStr.ToLower()) Then
                            foundHandle = h
                            ' Returning False ends EnumWindows at the first match, so later
                            ' windows are never checked.
                            Return False ' Stop enumeration
                        End If
                        Return True
                    End Function, IntPtr.Zero)

        Return foundHandle
    End Function

    ''' <summary>
    ''' Finds a window whose title contains "dxlog.net", brings it to the front and types the
    ''' callsign into whatever control has focus there. If no such window exists, a message box is
    ''' shown and nothing is sent.
    ''' </summary>
    Public Sub SendCallToDXLog(ByVal callsign As String)
        ' The title match ignores case, so any window whose title contains this text in any case
        ' qualifies.
        Dim dxLogHandle As IntPtr = FindWindowByPartialTitle("dxlog.net")
        If dxLogHandle = IntPtr.Zero Then
            MsgBox("DXLog window not found.")
            Exit Sub
        End If
        ' The keystrokes go to the foreground window, so the window must be activated before
        ' SendKeys.
        SetForegroundWindow(dxLogHandle)
        ' SendKeys reads characters such as + ^ % ~ and parentheses as key codes, so the callsign
        ' is sent as a key sequence and not as raw text.
        SendKeys.SendWait(callsign)
    End Sub

    ''' <summary>
    ''' Finds the target window and sends Ctrl+W followed by the callsign. It looks first for the
    ''' title fragment set in Form1.SpotClickToN1MMWindowSignature, and falls back to a fixed
    ''' default title. When neither window is found it only logs a warning, unlike SendCallToDXLog,
    ''' which shows a message box.
    ''' </summary>
    Public Sub SendCallToN1MM(ByVal callsign As String)
        ' If maps a Nothing setting to an empty string, so the blank test below covers both cases.
        Dim selectedWindow As String = If(Form1.SpotClickToN1MMWindowSignature, String.Empty)
        Dim n1MMHandle As IntPtr = IntPtr.Zero

        If Not String.IsNullOrWhiteSpace(selectedWindow) Then
            n1MMHandle = FindWindowByPartialTitle(selectedWindow)
        End If

        ' The fallback also applies when a configured title is set but no window matches it.
        If n1MMHandle = IntPtr.Zero Then
            ' Fall back to the default N1MM entry window title.
            n1MMHandle = FindWindowByPartialTitle("N1MM Logger+")
        End If

        If n1MMHandle = IntPtr.Zero Then
            Logger.WriteDebug("helper.SendCallToN1MM(): N1MM window not found.", LogLevel.Warn)
            Exit Sub
        End If

        SetForegroundWindow(n1MMHandle)
        ' Ctrl+W is sent before the callsign, as a separate SendWait call.
        SendKeys.SendWait("^w") ' Ctrl-W
        SendKeys.SendWait(callsign)
    End Sub


End Module
