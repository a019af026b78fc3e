Imports System.Drawing.Drawing2D
Imports System.IO
Imports System.Security.Cryptography
Imports System.Net
Imports System.Threading
Imports System.ComponentModel
Imports IC = ICSharpCode.SharpZipLib.Zip
''' <summary>
''' Plans radio links and coverage areas. Settings are kept as text in Parameters and persisted to
''' an ini file and to semicolon-separated site and study files. Elevation and landcover tiles are
''' downloaded on demand and sampled into a terrain profile or a square grid. The ITM model runs
''' over that data, and the results become PNG images and an HTML page shown in Form1's browser.
''' Module fields carry state between steps, so ExtractMap must list tiles before it fills the
''' grids, and LoadAnt must fill the pattern tables before AntGain reads them. ProcessState is
''' shared with the UI and worker threads, and setting it to zero stops every loop that polls it.
''' </summary>
Module Module1
    ''' <summary>
    ''' Folders searched for .hgt and .lcv tiles; Elevation and LandCover append the path separator
    ''' when it is missing, and GetTile creates the folder only inside the application folder.
    ''' </summary>
    Public SrtmPath As String
    Public LcvPath As String
    ''' <summary>
    ''' Base address for tile downloads; GetTile skips any download while it is empty.
    ''' </summary>
    Public DownSite As String
    ''' <summary>
    ''' Holds every setting as text. Slots 1 to 7 form a site record in Places.csv column order, and
    ''' slots 9 to 95 form a study record in Studies.csv column order. Study column k is slot k+9:
    ''' column 42 is the file prefix in slot 51, and column 55 is the study type in slot 64 (1 for a
    ''' link, 2 for coverage).
    ''' </summary>
    Public Parameters(95) As String
    ''' <summary>
    ''' Localized strings, one per line of the language resource, filled by InitLanguage; this
    ''' module reads entries up to 189.
    ''' </summary>
    Public Lanc() As String
    ''' <summary>
    ''' Zero means idle or cancelled; one means working; two means GetTile is waiting for a
    ''' download. DoCoverage sets it to the thread count plus one, and each worker decrements it
    ''' when done.
    ''' </summary>
    Public ProcessState As Integer
    Public Languages() As String
    Public LanguagesAb() As String
    ''' <summary>
    ''' Multiplies degrees into radians; dividing by it converts back.
    ''' </summary>
    Private Const DGR As Double = Math.PI / 180
    Const ra As Double = 6378137 ' WGS-84 semimajor axis (m)
    Const rb As Double = 6356752.314 ' WGS-84 semiminor axis (m)

    ''' <summary>
    ''' Site 1 and site 2 state for the current study: coordinates, antenna type, azimuth, tilt and
    ''' ground elevation, filled by RmStudy with clamped copies of the matching Parameters slots.
    ''' </summary>
    Dim lat1 As Double, lon1 As Double, ant1 As String, azt1 As Double, elv1 As Double, alt1 As Double
    Dim lat2 As Double, lon2 As Double, ant2 As String, azt2 As Double, elv2 As Double, alt2 As Double
    ''' <summary>
    ''' Coverage range in km, strong-signal margin in dB, link margin in dB, and the link budget
    ''' before antenna patterns and path loss.
    ''' </summary>
    Dim range As Double, Smargin As Double, RxMargin As Double, SystemGain As Double
    Dim TxPwrdBm As Double, RxThrdBm As Double
    Dim RelAntGain1 As Double, RelAntGain2 As Double
    Dim col1 As Color, col2 As Color
    ''' <summary>
    ''' Bounding box of the coverage grid in degrees, set by ExtractMap and copied into slots 60 to
    ''' 63.
    ''' </summary>
    Dim latmin As Double, latmax As Double, lonmin As Double, lonmax As Double
    Public MapSizeKm As Double
    ''' <summary>
    ''' Coverage grids indexed (column, row), with the column growing east and the row growing
    ''' north. They hold terrain height in meters, landcover class, and a signal level from 0 (not
    ''' computed) to 3 (strong).
    ''' </summary>
    Dim Sol(,) As Double, Clutter(,) As Byte, Signal(,) As Byte
    Dim UseLandcover As Boolean
    Dim VscaleMin As Double, VscaleMax As Double, Vscale As Double
    Dim HscaleMin As Double, HscaleMax As Double, Hscale As Double
    ''' <summary>
    ''' Path length in meters and both azimuths from GAC, the profile height range, and the
    ''' elevation angles from GetPflTilt.
    ''' </summary>
    Dim Distance As Double, hmin As Double, hmax As Double, az1 As Double, az2 As Double, el1 As Double, el2 As Double
    ''' <summary>
    ''' Download bookkeeping shared between GetTile and the WebClient callbacks; mper is the
    ''' progress-bar share given to each of the download and extraction phases.
    ''' </summary>
    Dim DownloadedFile As String, DownloadedTile As String, DownloadedDir As String, mper As Integer
    ''' <summary>
    ''' One WebClient is shared by every tile download, so GetTile waits for each transfer before
    ''' starting the next.
    ''' </summary>
    Dim client As New WebClient
    Public DocFile As String, RmTemp As String, FilePrefix
    ''' <summary>
    ''' lrp is the ITM parameter block. pfl holds the link profile: point count at index 1, spacing
    ''' in meters at index 2 and heights from index 3. Sig and pflct hold the per-point loss and
    ''' landcover class, and covprog accumulates the angle swept by the coverage threads.
    ''' </summary>
    Private lrp As LRparms, pfl() As Double, Sig() As Double, pflct() As Byte, covprog As Double
    Public CpuToUse As Integer
    Public iconW As Integer, iconH As Integer
    ''' <summary>
    ''' Path separator inserted between every folder and file name built in this module.
    ''' </summary>
    Public PdS As String
    ''' <summary>
    ''' Antenna pattern in dB by whole degree; index 360 repeats index 0 so interpolation between
    ''' 359 and 360 has a right-hand neighbour.
    ''' </summary>
    Private AntGainH(360) As Double, AntGainV(360) As Double
    ''' <summary>
    ''' Sixteen semi-transparent class colors, with fifteen clutter heights and densities indexed by
    ''' landcover class; class 15 marks missing data and keeps height 0.
    ''' </summary>
    Public LandcoverColor(15) As Color
    Dim LandCoverHeight(15) As Double, LandCoverDensity(15) As Double

    ''' <summary>
    ''' Reads the browser emulation value stored for this executable's file name under the current
    ''' user. It writes value as a DWORD only when value is non-zero and differs from the stored
    ''' text. Returns the value read before any write, which is empty when none existed.
    ''' </summary>
    Function SetWebKey(Optional value As Integer = Nothing) As String
        Dim webkey As Microsoft.Win32.RegistryKey
        Dim rm_value As String
        Dim prog As String
        webkey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("SOFTWARE" + PdS + "Microsoft" + PdS + "Internet Explorer" + PdS + "Main" + PdS + "FeatureControl" + PdS + "FEATURE_BROWSER_EMULATION")
        prog = IO.Path.GetFileName(Reflection.Assembly.GetExecutingAssembly.Location)
        rm_value = Convert.ToString(webkey.GetValue(prog))
        If value <> Nothing And rm_value <> value.ToString Then
            webkey.SetValue(prog, value, Microsoft.Win32.RegistryValueKind.DWord)
        End If
        Return rm_value
    End Function

    ''' <summary>
    ''' Starts a new study by bumping the stored study counter, deriving the file prefix and default
    ''' title from it, and filling defaults when the frequency slot is zero. Example: a stored
    ''' StudyNum of 41 gives 42, the file prefix RM000042, and a title of localized string 81
    ''' followed by 42.
    ''' </summary>
    Public Sub InitPrm()
        Parameters(9) = CDbl(GetRmSetting("StudyNum", 0)) + 1
        Parameters(51) = "RM" + Format(Val(Parameters(9)), "000000")
        SetRmSetting("StudyNum", Parameters(9))
        Parameters(9) = Lanc(81) + " " + Parameters(9)
        ' A zero frequency means no study has been set up yet, so site 1 takes the stored home
        ' view and site 2 starts as a copy of it.
        If Parameters(36) = 0 Then
            Parameters(5) = ""
            Parameters(6) = ""
            Parameters(7) = "0"
            Parameters(11) = "1"
            Parameters(12) = GetRmSetting("HomeLat", "40")
            Parameters(13) = GetRmSetting("HomeLon", "-100")
            Parameters(14) = GetRmSetting("HomeZoom", "3")
            Parameters(15) = GetRmSetting("HomeType", "0")
            Parameters(17) = 0
            Parameters(18) = 0
            Parameters(19) = 10
            Parameters(20) = "Omni"
            Parameters(21) = 0
            Parameters(22) = 0
            Parameters(23) = ""
            ' Copies the twelve site 1 slots (12 to 23) onto the site 2 slots (24 to 35); the
            ' following line then sets the site 2 antenna height to 2.
            For i = 0 To 11
                Parameters(24 + i) = Parameters(12 + i)
            Next
            Parameters(31) = 2
            InitFx()
            InitTx()
        End If
        ' Slots 57 to 59 are the panel states; AddStudy sets them to 0 before a study is stored.
        Parameters(57) = 1
        Parameters(58) = 1
        Parameters(59) = 1
    End Sub

    ''' <summary>
    ''' Default propagation settings: frequency 146, polarization 1, and reliability as
    ''' mdvar+time+location+situation text. Also sets refractivity 301, conductivity 0.005,
    ''' permittivity 15, climate 5, and two-ray off. A 0 in slot 44 means landcover is used.
    ''' </summary>
    Public Sub InitFx()
        Parameters(36) = 146
        Parameters(37) = 1
        Parameters(38) = "0+50+50+70"
        Parameters(39) = 301
        Parameters(40) = 0.005
        Parameters(41) = 15
        Parameters(42) = 5
        Parameters(43) = 0
        Parameters(44) = 0
        InitLandcover()
    End Sub
    ''' <summary>
    ''' Rebuilds the built-in landcover tables (the -1 argument forces it) and copies them into
    ''' slots 66 to 80 as meters and slots 81 to 95 as percent; for example, density 0.6 is stored
    ''' as 60.
    ''' </summary>
    Public Sub InitLandcover()
        LandCoverH(-1)
        For i = 0 To 14
            Parameters(66 + i) = LandCoverHeight(i)
            Parameters(81 + i) = LandCoverDensity(i) * 100
        Next
    End Sub

    ''' <summary>
    ''' Default budget: 10 W transmitter, 3 dB line loss, 8.15 and 2.15 dB antenna gains, 1 dB
    ''' receive loss and a threshold of 1. It also sets image quality 2, range 50 km, strong margin
    ''' 20 dB, and the strong and weak colors as A,R,G,B text.
    ''' </summary>
    Public Sub InitTx()
        Parameters(45) = 10
        Parameters(46) = 3
        Parameters(47) = 8.15
        Parameters(48) = 2.15
        Parameters(49) = 1
        Parameters(50) = 1
        Parameters(52) = 2
        Parameters(53) = 50
        Parameters(54) = 20
        Parameters(55) = "128,0,255,0"
        Parameters(56) = "128,255,255,0"
    End Sub

    ''' <summary>
    ''' Overwrites the HTML document the browser shows. The first call fixes DocFile in the temp
    ''' folder and also sets RmTemp, which RmStudy and SaveStudy use for temporary study files.
    ''' </summary>
    Public Sub WriteToDoc(ByVal txt As String)
        If DocFile = "" Then
            RmTemp = System.IO.Path.GetTempPath()
            DocFile = RmTemp + "RmWebDoc.html"
        End If
        IO.File.WriteAllText(DocFile, txt)
    End Sub

    ''' <summary>
    ''' Returns the trimmed serial number of the first disk reported by WMI that has a non-empty
    ''' one, or an empty string when the query fails or finds none.
    ''' </summary>
    Private Function getHDD() As String
        Dim hd As String = ""
        On Error Resume Next
        Dim objhdds As New System.Management.ManagementObjectSearcher("select * from Win32_DiskDrive")
        For Each objdisk As System.Management.ManagementBaseObject In objhdds.Get
            If hd = "" Then hd = Trim(objdisk("SerialNumber").ToString)
        Next
        Return hd
    End Function

    ''' <summary>
    ''' Recomputes the key as the lowercase hex MD5 of the stored user name joined to the disk
    ''' serial and reports whether it equals the stored key. A different user or disk makes the
    ''' comparison fail.
    ''' </summary>
    Function CheckKey() As Boolean
        Dim hash() As Byte
        Dim i As Integer
        Dim newkey As String = ""
        On Error Resume Next
        Using md5Hash As MD5 = MD5.Create()
            hash = md5Hash.ComputeHash(System.Text.Encoding.UTF8.GetBytes(GetRmSetting("user", "") + getHDD()))
        End Using
        For i = 0 To hash.Length - 1
            newkey = newkey + hash(i).ToString("x2")
        Next
        CheckKey = GetRmSetting("key", "") = newkey
    End Function

    Public Sub RequestKey(ByVal user As String, ByVal pwd As String)
        Dim txt As String
        Dim lic() As String
        Dim i As Integer
        On Error Resume Next
        Dim cl As New System.Net.WebClient
        txt = cl.DownloadString("http://license.example/rmonline/rmweb.asp?user=" + user + "&pwd=" + pwd + "&id=" + getHDD() + "&set=1")
        If txt <> "" Then
            lic = Split(txt, vbCrLf)
            ' A UBound above 7 means at least nine lines, so index 8 exists.
            If UBound(lic) > 7 Then
                SetRmSetting("user", user)
                SetRmSetting("key", lic(0))
                SetRmSetting("Freq", Encrypt(user + vbTab + lic(4)))
                SetRmSetting("HomeLat", lic(6))
                SetRmSetting("HomeLon", lic(7))
                SetRmSetting("HomeZoom", lic(8))
            End If
            If UBound(lic) > 8 Then
                If LoadSites() = "" Then
                    txt = ""
                    For i = 9 To UBound(lic)
                        If lic(i) <> "" Then
                            Dim t() As String = Split(lic(i), vbTab)
                            If txt <> "" Then txt += vbCrLf
                            ' Reorders the reply fields into the Places.csv columns: latitude,
                            ' longitude, zoom, map type fixed at 0, name, description and
                            ' elevation. Name and description pass through AnsiToUtf8.
                            txt = txt + t(1) + vbTab + t(2) + vbTab + t(3) + vbTab + CStr(0) + vbTab + AnsiToUtf8(t(0)) + vbTab + AnsiToUtf8(t(5)) + vbTab + t(4)
                        End If
                    Next
                    SaveSites(txt)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Repairs two-byte UTF-8 sequences led by code 195 that were read as two single-byte
    ''' characters: the lead is dropped and 64 is added to the next code. Example: 195 then 169
    ''' becomes ChrW(233), an e with acute accent. Other lead bytes pass through unchanged.
    ''' </summary>
    Public Function AnsiToUtf8(ByVal t As String) As String
        Dim c, r As String
        On Error Resume Next
        r = ""
        For i = 1 To Len(t)
            c = Mid(t, i, 1)
            If Asc(c) = 195 Then
                i = i + 1
                c = ChrW(Asc(Mid(t, i, 1)) + 64)
            End If
            r = r + c
        Next
        Return r
    End Function

    ''' <summary>
    ''' The saved-from comment makes the browser control treat the local page as coming from the
    ''' address given, whose length 16 precedes it, so its script runs without the local-file
    ''' prompt. IE=10 selects that document mode, UTF-8 matches the text written by WriteAllText,
    ''' and the title is localized string 42.
    ''' </summary>
    Function HtmlHeader() As String
        Return "<!-- saved from url=(0016)http://localhost --><!DOCTYPE html><html><head>" + vbCrLf + "<meta http-equiv=" + Chr(34) + "X-UA-Compatible" + Chr(34) + " content=" + Chr(34) + "IE=10" + Chr(34) + " /><meta http-equiv=" + Chr(34) + "Content-Type" + Chr(34) + " content=" + Chr(34) + "text/html;charset=utf-8" + """ />" + "<title>" + Lanc(42) + "</title>" + vbCrLf
    End Function

    ''' <summary>
    ''' Looks up key in RmWeb.Ini beside the executable, where each line is key=value and keys
    ''' compare case-insensitively. Returns def when the file or key is missing. The last matching
    ''' line wins because the loop does not stop, and only the text between the first and second
    ''' equals sign is returned.
    ''' </summary>
    Function GetRmSetting(ByVal key As String, ByVal def As String) As String
        Dim txt As String
        Dim i As UInteger
        Dim fn As String
        On Error Resume Next
        fn = Application.StartupPath + Module1.PdS + "RmWeb.Ini"
        GetRmSetting = def
        If IO.File.Exists(fn) Then
            txt = IO.File.ReadAllText(fn)
            key = LCase(key)
            If txt <> "" Then
                Dim lines() As String = Split(txt, vbCrLf)
                For i = LBound(lines) To UBound(lines)
                    If lines(i) <> "" Then
                        Dim f() As String = Split(lines(i), "=")
                        If UBound(f) > 0 Then
                            If LCase(f(0)) = key Then
                                GetRmSetting = f(1)
                            End If
                        End If
                    End If
                Next
            End If
        End If
    End Function

    ''' <summary>
    ''' Rewrites RmWeb.Ini with value v for key. Every matching line gets the new value, and the
    ''' pair is appended when nothing matched. Empty lines and lines without an equals sign are
    ''' dropped during the rewrite, and a missing file is created holding just this pair.
    ''' </summary>
    Public Sub SetRmSetting(ByVal key As String, ByVal v As String)
        Dim txt As String
        Dim i As UInteger
        Dim fn As String
        Dim replaced As Boolean
        On Error Resume Next
        fn = Application.StartupPath + Module1.PdS + "RmWeb.Ini"
        If IO.File.Exists(fn) Then
            txt = IO.File.ReadAllText(fn)
            key = LCase(key)
            If txt <> "" Then
                Dim lines() As String = Split(txt, vbCrLf)
                txt = ""
                For i = LBound(lines) To UBound(lines)
                    If lines(i) <> "" Then
                        Dim f() As String = Split(lines(i), "=")
                        If UBound(f) > 0 Then
                            If LCase(f(0)) = key Then
                                f(1) = v
                                replaced = True
                            End If
                            txt = txt + Join(f, "=") + vbCrLf
                        End If
                    End If
                Next
            End If
        Else
            txt = ""
        End If
        If Not replaced Then txt = txt + key + "=" + v + vbCrLf
        IO.File.WriteAllText(fn, txt)
    End Sub

    ''' <summary>
    ''' Reads FilePrefix + Places.csv and returns its rows as tab-separated lines, each ending in
    ''' CRLF. Rows whose first two fields both parse as zero are skipped, which also drops the
    ''' header because Val of plain text is zero.
    ''' </summary>
    Public Function LoadSites() As String
        Dim fn, txt As String
        Dim i As Integer
        Dim f() As String, f2() As String
        Dim t As String = ""
        Dim sep As String = ";"
        On Error Resume Next
        fn = Application.StartupPath & Module1.PdS & FilePrefix & "Places.csv"
        If IO.File.Exists(fn) Then
            txt = IO.File.ReadAllText(fn)
            If txt <> "" Then
                ' A file with no semicolon at all is taken as the quoted comma format and split on
                ' the quote-comma-quote sequence, so the outer quotes of each row are trimmed
                ' afterwards.
                If InStr(txt, sep) = 0 Then sep = """,""" 'csv is inverted
                f = Split(txt, vbCrLf)
                For i = LBound(f) To UBound(f)
                    txt = f(i)
                    If txt <> "" Then
                        f2 = Split(txt, sep)
                        If Val(f2(0)) <> 0 Or Val(f2(1)) <> 0 Then
                            txt = Join(f2, vbTab)
                            ' Removes the quote left at the start of the first field and at the
                            ' end of the last one; for example, "a","b" splits into "a and b" and
                            ' becomes a, tab, b.
                            If sep <> ";" Then txt = Mid(txt, 2, Len(txt) - 2)
                            ' CleanQuote turns quotes, apostrophes, pipes, carets and semicolons
                            ' into '!', so a value cannot add columns when it is saved again with
                            ' ';'.
                            t = t + CleanQuote(txt) + vbCrLf
                        End If
                    End If
                Next
            End If
        End If
        LoadSites = t
    End Function

    ''' <summary>
    ''' Parses FilePrefix + Studies.csv the same way as LoadSites, but keeps a row only when column
    ''' 55 (study type, slot 64) is 1 or 2; the header holds text there and is skipped.
    ''' </summary>
    Public Function LoadStudies() As String
        Dim fn, txt As String
        Dim i As Integer
        Dim f() As String, f2() As String
        Dim t As String = ""
        Dim sep As String = ";"
        On Error Resume Next
        fn = Application.StartupPath & Module1.PdS & FilePrefix & "Studies.csv"
        If IO.File.Exists(fn) Then
            txt = IO.File.ReadAllText(fn)
            If txt <> "" Then
                If InStr(txt, sep) = 0 Then sep = """,""" 'csv is inverted
                f = Split(txt, vbCrLf)
                For i = LBound(f) To UBound(f)
                    txt = f(i)
                    If txt <> "" Then
                        f2 = Split(txt, sep)
                        If f2(55) = "1" Or f2(55) = "2" Then
                            txt = Join(f2, vbTab)
                            If sep <> ";" Then txt = Mid(txt, 2, Len(txt) - 2)
                            t = t + CleanQuote(txt) + vbCrLf
                        End If
                    End If
                Next
            End If
        End If
        LoadStudies = t
    End Function

    ''' <summary>
    ''' Downloads an image and re-encodes it as PNG. Given a file name, it saves there and returns
    ''' the quoted bare name for an img src relative to the page; otherwise it returns a quoted data
    ''' URI. No handler is set here, so failures reach the caller.
    ''' </summary>
    Private Function UrlToImage(ByVal url As String, Optional ByVal file As String = "") As String
        Using WC As WebClient = New WebClient
            Dim bytes As Byte() = WC.DownloadData(url)
            Using ms As MemoryStream = New MemoryStream(bytes), bmp As Bitmap = New Bitmap(ms)
                If file <> "" Then
                    bmp.Save(file, System.Drawing.Imaging.ImageFormat.Png)
                    Return Chr(34) + System.IO.Path.GetFileName(file) + Chr(34)
                End If
                Return ImageToBase64String(bmp)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Replaces FilePrefix + Places.csv with the given tab-separated rows behind a fixed header.
    ''' Fields are joined with ';' by default, or with quote-comma-quote and an outer quote per row
    ''' when comma is set.
    ''' </summary>
    Public Sub SaveSites(ByVal txt As String, Optional ByVal comma As Boolean = False)
        Dim sep As String = ";", f() As String, f2() As String, q As String = "", fn As String, i As Integer
        On Error Resume Next
        If comma Then
            sep = """,""" 'Comma separated values
            q = Chr(34)
        End If
        f = Split(txt, vbCrLf)
        For i = LBound(f) To UBound(f)
            txt = f(i)
            If txt <> "" Then
                f2 = Split(txt, vbTab)
                txt = Join(f2, sep)
                f(i) = q + txt + q
            End If
        Next
        txt = "Latitude" + sep + "Longitude" + sep + "Zoom" + sep + "Map Type" + sep + "Name" + sep + "Description" + sep + "Elevation(m)"
        txt = q + txt + vbCrLf + Join(f, vbCrLf) + q
        fn = Application.StartupPath & Module1.PdS & FilePrefix & "Places.csv"
        IO.File.WriteAllText(fn, txt)
    End Sub

    ''' <summary>
    ''' Writes study rows the way SaveSites does. The header names 87 columns, column k matching
    ''' Parameters slot k+9, and ends with 15 landcover heights and 15 densities.
    ''' </summary>
    Public Sub SaveStudies(ByVal txt As String, Optional ByVal comma As Boolean = False)
        Dim sep As String = ";", f() As String, f2() As String, q As String = "", fn As String, i As Integer
        On Error Resume Next
        If comma Then
            sep = """,""" 'Comma separated values
            q = Chr(34)
        End If
        f = Split(txt, vbCrLf)
        For i = LBound(f) To UBound(f)
            txt = f(i)
            If txt <> "" Then
                f2 = Split(txt, vbTab)
                txt = Join(f2, sep)
                f(i) = q + txt + q
            End If
        Next
        txt = "Name" + sep + "Description" + sep + "Index" + sep + "Site1 lat" + sep + "Site1 lon" + sep + "Site1 zoom" + sep
        txt = txt + "Site1 maptype" + sep + "Site1 name" + sep + "Site1 description" + sep + "Site1 elevation" + sep
        txt = txt + "Site1 antenna height" + sep + "Site1 antenna type" + sep + "Site1 antenna azimuth" + sep + "Site1 antenna tilt"
        txt = txt + sep + "Site1 spare" + sep + "Site2 lat" + sep + "Site2 lon" + sep + "Site2 zoom" + sep + "Site2 maptype"
        txt = txt + sep + "Site2 name" + sep + "Site2 description" + sep + "Site2 elevation" + sep + "Site2 antenna height"
        txt = txt + sep + "Site2 antenna type" + sep + "Site2 antenna azimuth" + sep + "Site2 antenna tilt" + sep + "Site2 spare"
        txt = txt + sep + "Frequency" + sep + "Polarization" + sep + "Reliability" + sep + "Refractivity" + sep + "Conductivity"
        txt = txt + sep + "Permittivity" + sep + "Climate" + sep + "Use two rays" + sep + "Use landcover" + sep + "Tx power"
        txt = txt + sep + "Tx line loss" + sep + "Tx antenna gain" + sep + "Rx antenna gain" + sep + "Rx line loss" + sep
        txt = txt + "Rx Threshold" + sep + "File prefix" + sep + "Image size" + sep + "Range" + sep + "Strong signal margin"
        txt = txt + sep + "Strong signal color" + sep + "Weak signal color" + sep + "Panel 1 status" + sep + "Panel 2 status"
        txt = txt + sep + "Panel 3 status" + sep + "Lat min" + sep + "Lat max" + sep + "Lon min" + sep + "Lon Max"
        txt = txt + sep + "Study type" + sep + "Path color"
        ' Names LandH(0) to LandH(14) cover slots 66 to 80, and LandD(0) to LandD(14) cover slots
        ' 81 to 95.
        For i = 0 To 14
            txt = txt + sep + "LandH(" + CStr(i) + ")"
        Next
        For i = 0 To 14
            txt = txt + sep + "LandD(" + CStr(i) + ")"
        Next
        txt = q + txt + vbCrLf + Join(f, vbCrLf) + q
        fn = Application.StartupPath & Module1.PdS & FilePrefix & "Studies.csv"
        IO.File.WriteAllText(fn, txt)
    End Sub

    ''' <summary>
    ''' Moves the finished study's files from the temp folder RmTemp into the Studies folder,
    ''' creating it if needed. The base name RmWeb plus the prefix in slot 51 is kept, and the files
    ''' moved are exactly those RmStudy wrote for the study type.
    ''' </summary>
    Private Sub SaveStudy()
        Dim folder, fn, t As String
        On Error Resume Next
        folder = Application.StartupPath + Module1.PdS + "Studies"
        If IO.Directory.Exists(folder) = False Then
            IO.Directory.CreateDirectory(folder)
        End If
        folder = folder + Module1.PdS + "RmWeb" + Parameters(51)
        fn = RmTemp + "RmWeb" + Parameters(51)
        IO.File.Move(fn + ".html", folder + ".html")
        If Parameters(64) = 2 Then
            ' The .dat file starts with a line holding 2, then the image corners as
            ' longitude,latitude in the order north-west, north-east, south-east, south-west, then
            ' the title. Str writes '.' decimals and a leading space for non-negative values.
            t = "2" + vbCrLf + Str(lonmin) + "," + Str(latmax) + vbCrLf
            t = t + Str(lonmax) + "," + Str(latmax) + vbCrLf
            t = t + Str(lonmax) + "," + Str(latmin) + vbCrLf
            t = t + Str(lonmin) + "," + Str(latmin) + vbCrLf
            t = t + Parameters(9)
            IO.File.WriteAllText(folder + "Cov.dat", t)
            IO.File.Move(fn + "Cov.png", folder + "Cov.png")
            IO.File.Move(fn + "Map.png", folder + "Map.png")
            IO.File.Move(fn + "Land.png", folder + "Land.png")
            IO.File.Move(fn + "Ant.png", folder + "Ant.png")
        Else
            IO.File.Move(fn + "Path.png", folder + "Path.png")
            IO.File.Move(fn + "Static.png", folder + "Static.png")
        End If
    End Sub

    ''' <summary>
    ''' Appends the site in slots 1 to 7 to the stored list, keeping only rows with at least five
    ''' fields, and returns the zero-based index of the new row. Example: with two stored rows the
    ''' text holds three rows ending in CRLF, Split gives four parts, UBound is 3, and the function
    ''' returns 2.
    ''' </summary>
    Public Function AddSite()
        Dim list() As String, p() As String, i As UInteger, t As String
        On Error Resume Next
        t = LoadSites()
        If t <> "" Then
            list = Split(t, vbCrLf)
            t = ""
            For i = LBound(list) To UBound(list)
                If list(i) <> "" Then
                    p = Split(list(i), vbTab)
                    If UBound(p) > 3 Then
                        t = t + Join(p, vbTab) + vbCrLf
                    End If
                End If
            Next
        End If
        For i = 1 To 7
            t = t + Trim(Parameters(i))
            If i < 7 Then
                t = t + vbTab
            Else
                t = t + vbCrLf
            End If
        Next
        SaveSites(t)
        AddSite = UBound(Split(t, vbCrLf)) - 1
    End Function

    ''' <summary>
    ''' Appends the current study (slots 9 to 95) to the stored list and returns its zero-based
    ''' index as AddSite does. Before writing, it makes the title unique and moves the study's files
    ''' out of the temp folder.
    ''' </summary>
    Public Function AddStudy()
        Dim list() As String, p() As String, i As UInteger, t As String, b As Boolean = False
        On Error Resume Next
        t = LoadStudies()
        If t <> "" Then
            list = Split(t, vbCrLf)
            t = ""
            For i = LBound(list) To UBound(list)
                If list(i) <> "" Then
                    p = Split(list(i), vbTab)
                    If UBound(p) > 55 Then
                        t = t + Join(p, vbTab) + vbCrLf
                    End If
                End If
            Next
            list = Split(t, vbCrLf)
            b = True
            ' Appends '*' until no stored study has the same title ignoring case; for example,
            ' with 'Study 7' and 'Study 7*' already stored, the title becomes 'Study 7**'.
            Do While b
                b = False
                For i = LBound(list) To UBound(list)
                    If list(i) <> "" Then
                        p = Split(list(i), vbTab)
                        If UBound(p) > 55 Then
                            If LCase(p(0)) = LCase(Parameters(9)) Then
                                b = True
                                Exit For
                            End If
                        End If
                    End If
                Next
                If b Then Parameters(9) = Parameters(9) + "*"
            Loop
        End If
        Parameters(57) = 0
        Parameters(58) = 0
        Parameters(59) = 0
        ' SaveStudy must run first; it moves the files named after slot 51, which this record then
        ' keeps as its file prefix.
        SaveStudy()
        For i = 9 To UBound(Parameters)
            t = t + Trim(Parameters(i))
            If i < UBound(Parameters) Then
                t = t + vbTab
            Else
                t = t + vbCrLf
            End If
        Next
        SaveStudies(t)
        AddStudy = UBound(Split(t, vbCrLf)) - 1
    End Function

    ''' <summary>
    ''' Removes the site at a zero-based index counted over non-empty rows in LoadSites order, and
    ''' writes the file only when that index exists. Rows without a tab still count toward the index
    ''' but are dropped.
    ''' </summary>
    Public Sub DelSite(ByVal index As Integer)
        Dim i As Integer, list() As String, p() As String, j As UInteger, t As String, b As Boolean = False
        On Error Resume Next
        t = LoadSites()
        If t <> "" Then
            list = Split(t, vbCrLf)
            t = ""
            For j = LBound(list) To UBound(list)
                If list(j) <> "" Then
                    p = Split(list(j), vbTab)
                    If UBound(p) > 0 Then
                        If i = index Then
                            b = True
                        Else
                            t = t + Join(p, vbTab) + vbCrLf
                        End If
                    End If
                    i = i + 1
                End If
            Next
        End If
        If b Then SaveSites(t)
    End Sub

    ''' <summary>
    ''' Removes the study at a zero-based index and deletes its files from the Studies folder.
    ''' Column 42 of the row is the file prefix (slot 51) and column 55 the study type (slot 64),
    ''' and the names mirror those SaveStudy moves. A pattern that matches nothing raises an error,
    ''' which the handler skips.
    ''' </summary>
    Public Sub DelStudy(ByVal index As Integer)
        Dim i As Integer, list() As String, p() As String, j As UInteger, t As String, b As Boolean = False, fn As String
        On Error Resume Next
        t = LoadStudies()
        If t <> "" Then
            list = Split(t, vbCrLf)
            t = ""
            For j = LBound(list) To UBound(list)
                If list(j) <> "" Then
                    p = Split(list(j), vbTab)
                    If UBound(p) > 50 Then
                        If i = index Then
                            b = True
                            fn = Application.StartupPath + Module1.PdS + "Studies" + Module1.PdS + "RmWeb" + p(42)
                            If p(55) = 1 Then
                                Kill(fn + ".html*")
                                Kill(fn + "Path.png*")
                                Kill(fn + "Static.png*")
                            Else
                                Kill(fn + ".html*")
                                Kill(fn + "Cov.png*")
                                Kill(fn + "Map.png*")
                                Kill(fn + "Ant.png*")
                                Kill(fn + "Land.png*")
                                Kill(fn + "Cov.dat*")
                            End If
                        Else
                            t = t + Join(p, vbTab) + vbCrLf
                        End If
                    End If
                    i = i + 1
                End If
            Next
        End If
        If b Then SaveStudies(t)
    End Sub

    ''' <summary>
    ''' Replaces the site at a zero-based index with slots 1 to 7 and keeps the other rows in order;
    ''' nothing is written when the index is past the end.
    ''' </summary>
    Public Sub ModSite(ByVal index As Integer)
        Dim i As Integer, list() As String, p() As String, j As UInteger, k As Integer, t As String, b As Boolean = False
        On Error Resume Next
        t = LoadSites()
        If t <> "" Then
            list = Split(t, vbCrLf)
            t = ""
            For j = LBound(list) To UBound(list)
                If list(j) <> "" Then
                    p = Split(list(j), vbTab)
                    If UBound(p) > 0 Then
                        If i = index Then
                            b = True
                            For k = 1 To 7
                                t = t + Trim(Parameters(k))
                                If k < 7 Then
                                    t = t + vbTab
                                Else
                                    t = t + vbCrLf
                                End If
                            Next
                        Else
                            t = t + Join(p, vbTab) + vbCrLf
                        End If
                    End If
                    i = i + 1
                End If
            Next
        End If
        If b Then SaveSites(t)
    End Sub

    Public Sub InitLanguage(ByVal lan As String)
        Static cur As String = ""
        Dim txt As String, f() As String, f2() As String, i As Integer, index As Integer
        On Error Resume Next
        If cur <> lan Then
            cur = lan
            txt = My.Resources.TextLang
            If txt <> "" Then
                f = Split(txt, vbCrLf)
                ' A table of 81 lines or fewer is ignored, and Lanc keeps its previous content.
                If UBound(f) > 80 Then
                    ReDim Lanc(UBound(f))
                    lan = LCase(lan)
                    Languages = Split(f(0), vbTab)
                    LanguagesAb = Split(LCase(f(1)), vbTab)
                    For i = 1 To UBound(LanguagesAb)
                        If LCase(LanguagesAb(i)) = lan Then index = i
                    Next
                    If index = 0 Then index = 1
                    For i = 0 To UBound(f)
                        If f(i) <> "" Then
                            ' Three spare tabs give lines with missing translations empty fields
                            ' instead of an index error; for example, a line with only columns 0
                            ' and 1 still yields empty text for columns 2 to 4.
                            f2 = Split(f(i) + vbTab + vbTab + vbTab, vbTab)
                            Lanc(i) = f2(index)
                        End If
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the clutter height in meters for landcover class c, clamped to classes 0 to 15. The
    ''' first call, or any call with c = -1, rebuilds colors, heights and densities from built-in
    ''' values, then from landheight.dat, whose line i reads height,percent for class i. Heights are
    ''' clamped to 0..500 m and densities to 0..10 after dividing by 100; for example, 20,150 gives
    ''' 20 m and 1.5.
    ''' </summary>
    Public Function LandCoverH(ByVal c As Integer) As Double
        Static v As Boolean
        Dim fn As String
        Dim u() As String
        Dim num() As String
        Dim i As Integer
        On Error Resume Next
        If Not v Or c = -1 Then
            LandcoverColor(0) = Color.FromArgb(128, 0, 30, 70)
            LandcoverColor(1) = Color.FromArgb(128, 1, 100, 0)
            LandcoverColor(2) = Color.FromArgb(128, 1, 130, 0)
            LandcoverColor(3) = Color.FromArgb(128, 151, 191, 71)
            LandcoverColor(4) = Color.FromArgb(128, 2, 220, 0)
            LandcoverColor(5) = Color.FromArgb(128, 0, 255, 0)
            LandcoverColor(6) = Color.FromArgb(128, 146, 174, 47)
            LandcoverColor(7) = Color.FromArgb(128, 220, 206, 0)
            LandcoverColor(8) = Color.FromArgb(128, 255, 173, 0)
            LandcoverColor(9) = Color.FromArgb(128, 255, 251, 195)
            LandcoverColor(10) = Color.FromArgb(128, 140, 72, 9)
            LandcoverColor(11) = Color.FromArgb(128, 247, 165, 255)
            LandcoverColor(12) = Color.FromArgb(128, 255, 199, 174)
            LandcoverColor(13) = Color.FromArgb(128, 0, 255, 255)
            LandcoverColor(14) = Color.FromArgb(128, 255, 0, 0)
            LandcoverColor(15) = Color.FromArgb(128, 255, 255, 255)

            LandCoverHeight(0) = 0
            LandCoverHeight(1) = 15
            LandCoverHeight(2) = 25
            LandCoverHeight(3) = 15
            LandCoverHeight(4) = 15
            LandCoverHeight(5) = 15
            LandCoverHeight(6) = 10
            LandCoverHeight(7) = 5
            LandCoverHeight(8) = 1
            LandCoverHeight(9) = 1
            LandCoverHeight(10) = 1
            LandCoverHeight(11) = 1
            LandCoverHeight(12) = 0
            LandCoverHeight(13) = 10
            LandCoverHeight(14) = 30

            LandCoverDensity(0) = 0
            LandCoverDensity(1) = 1
            LandCoverDensity(2) = 0.6
            LandCoverDensity(3) = 1
            LandCoverDensity(4) = 0.6
            LandCoverDensity(5) = 0.7
            LandCoverDensity(6) = 0.7
            LandCoverDensity(7) = 0.1
            LandCoverDensity(8) = 0.1
            LandCoverDensity(9) = 0.1
            LandCoverDensity(10) = 0.05
            LandCoverDensity(11) = 0
            LandCoverDensity(12) = 0
            LandCoverDensity(13) = 1
            LandCoverDensity(14) = 2
            fn = Application.StartupPath + Module1.PdS + "landheight.dat"
            If IO.File.Exists(fn) Then
                fn = IO.File.ReadAllText(fn)
                If fn <> "" Then
                    u = Split(fn, vbCrLf)
                    For i = 0 To 14
                        If i <= UBound(u) Then
                            fn = u(i)
                            If fn <> "" Then
                                num = Split(fn, ",")
                                LandCoverHeight(i) = Math.Max(0, Math.Min(500, ToNumber(num(0))))
                                LandCoverDensity(i) = Math.Max(0, Math.Min(10, ToNumber(num(1)) / 100))
                            End If
                        End If
                    Next
                End If
            End If
            v = True
        End If
        ' c = -1 clamps to class 0, so the rebuild call returns class 0's height.
        LandCoverH = LandCoverHeight(Math.Max(LBound(LandCoverHeight), Math.Min(UBound(LandCoverHeight), c)))
    End Function

    ''' <summary>
    ''' Runs a whole study from Parameters and shows the result. Outside the multi-study modes, an
    ''' existing saved page for the file prefix is shown directly. Otherwise it clamps every input
    ''' and writes it back, so the stored record matches what was computed, then proceeds through
    ''' downloads, computation, images and page. It finally resets ProcessState to 0; a 0 set
    ''' elsewhere skips the remaining steps.
    ''' </summary>
    Public Sub RmStudy()
        Dim fn, t, c, lnk As String, a() As String, CpuAvail As Integer
        Dim b As Integer, i As Integer, st As String, nt As Integer
        Dim saveAndShow As Boolean = False
        Dim multip As Boolean
        On Error Resume Next
        ' The multi-study modes always recompute and show the temp document instead of a saved
        ' page.
        multip = (Parameters(0) = "studies" And Val(Parameters(8)) < 0) Or Parameters(0) = "nlink" Or Parameters(0) = "ncov"
        If Not multip Then
            fn = Application.StartupPath + Module1.PdS + "Studies" + Module1.PdS + "RmWeb" + Parameters(51) + ".html"
            If System.IO.File.Exists(fn) Then
                Form1.WebBrowser1.Navigate(fn)
                Exit Sub
            Else
                saveAndShow = True
            End If
        End If
        ProcessState = 1
        CpuAvail = Environment.ProcessorCount
        ' Worker thread count from the ini file, defaulting to the processor count and kept
        ' between 1 and that count.
        CpuToUse = GetRmSetting("CpuToUse", CpuAvail)
        If CpuToUse < 1 Then CpuToUse = 1
        If CpuToUse > CpuAvail Then CpuToUse = CpuAvail
        ' The prefix becomes part of file names, so only ASCII letters and digits are kept.
        Parameters(51) = CleanFilename(Parameters(51))
        lat1 = ToNumber(Parameters(12)) : Parameters(12) = lat1
        lon1 = ToNumber(Parameters(13)) : Parameters(13) = lon1
        alt1 = ToNumber(Parameters(18)) : Parameters(18) = alt1
        ' Antenna heights are kept at 0.5 m or more, azimuths within 0..359.99999 and tilts within
        ' ±90; each clamped value is written back to its slot.
        lrp.HeightGain1 = Math.Max(0.5, Math.Min(100000.0!, ToNumber(Parameters(19)))) : Parameters(19) = lrp.HeightGain1
        azt1 = Math.Max(0, Math.Min(359.99999, ToNumber(Parameters(21)))) : Parameters(21) = azt1
        elv1 = Math.Max(-90, Math.Min(90, ToNumber(Parameters(22)))) : Parameters(22) = elv1
        lrp.HeightGain2 = Math.Max(0.5, Math.Min(100000.0!, ToNumber(Parameters(31)))) : Parameters(31) = lrp.HeightGain2
        If Parameters(64) = 1 Then ' Link study
            lat2 = ToNumber(Parameters(24)) : Parameters(24) = lat2
            lon2 = ToNumber(Parameters(25)) : Parameters(25) = lon2
            alt2 = ToNumber(Parameters(30)) : Parameters(30) = alt2
            azt2 = Math.Max(0, Math.Min(359.99999, ToNumber(Parameters(33)))) : Parameters(33) = azt2
            elv2 = Math.Max(-90, Math.Min(90, ToNumber(Parameters(34)))) : Parameters(34) = elv2
        Else ' Coverage Study
            ' Coverage inputs: range 1..500 km and strong margin 1..50 dB. Colors are A,R,G,B
            ' text, with a fallback when there are not exactly four parts, and are rewritten in
            ' canonical form.
            range = Math.Max(1, Math.Min(500.0!, ToNumber(Parameters(53)))) : Parameters(53) = range
            Smargin = Math.Max(1, Math.Min(50.0!, ToNumber(Parameters(54)))) : Parameters(54) = Smargin
            a = Split(Parameters(55), ",")
            If UBound(a) = 3 Then col2 = Color.FromArgb(Val(a(0)), Val(a(1)), Val(a(2)), Val(a(3))) Else col2 = Color.FromArgb(128, 0, 255, 0)
            Parameters(55) = CStr(col2.A) + "," + CStr(col2.R) + "," + CStr(col2.G) + "," + CStr(col2.B)
            a = Split(Parameters(56), ",")
            If UBound(a) = 3 Then col1 = Color.FromArgb(Val(a(0)), Val(a(1)), Val(a(2)), Val(a(3))) Else col1 = Color.FromArgb(128, 255, 255, 0)
            Parameters(56) = CStr(col1.A) + "," + CStr(col1.R) + "," + CStr(col1.G) + "," + CStr(col1.B)
        End If
        ' Frequency is clamped to 10..30000, the same unit TestFx checks.
        lrp.freq = Math.Max(10.0!, Math.Min(30000.0!, ToNumber(Parameters(36)))) : Parameters(36) = lrp.freq
        lrp.polarization = CInt(Parameters(37))
        lrp.mdvar = 0
        lrp.time = 50
        lrp.location = 50.0!
        lrp.situation = 70
        ' Reliability text is mdvar+time+location+situation; for example, '0+50+50+70' gives mdvar
        ' 0 and percentages 50, 50 and 70, each percentage kept within 0.001..99.999.
        a = Split(Parameters(38), "+")
        If UBound(a) = 3 Then
            lrp.mdvar = Math.Max(0, Math.Min(3, ToNumber(a(0))))
            lrp.time = Math.Max(0.001, Math.Min(99.999, ToNumber(a(1))))
            lrp.location = Math.Max(0.001, Math.Min(99.999, ToNumber(a(2))))
            lrp.situation = Math.Max(0.001, Math.Min(99.999, ToNumber(a(3))))
        Else
            lrp.situation = Math.Max(0.001, Math.Min(99.999, ToNumber(a(3))))
        End If
        Parameters(38) = CStr(lrp.mdvar) + "+" + CStr(lrp.time) + "+" + CStr(lrp.location) + "+" + CStr(lrp.situation)
        lrp.SurfaceRefractivity = Math.Max(250, Math.Min(400, ToNumber(Parameters(39)))) : Parameters(39) = lrp.SurfaceRefractivity
        lrp.sigma = Math.Max(0.0001, Math.Min(10000, ToNumber(Parameters(40)))) : Parameters(40) = lrp.sigma
        lrp.epsilon = Math.Max(0.0001, Math.Min(10000, ToNumber(Parameters(41)))) : Parameters(41) = lrp.epsilon
        lrp.climate = CInt(Parameters(42))
        lrp.minrange = 0
        ' Any non-zero two-ray setting selects IFmode 2.
        If Val(Parameters(43)) = 0 Then lrp.IFmode = 0 Else lrp.IFmode = 2
        ' A zero in slot 44 turns landcover on.
        UseLandcover = Val(Parameters(44)) = 0
        ' The study's own landcover tables replace those from LandCoverH: heights 0..500 m, and
        ' densities from percent clamped to 0..500 and divided by 100.
        For i = 0 To 14
            LandCoverHeight(i) = Math.Max(0, Math.Min(500, ToNumber(Parameters(i + 66))))
            Parameters(i + 66) = LandCoverHeight(i)
            LandCoverDensity(i) = Math.Max(0, Math.Min(500, ToNumber(Parameters(i + 81)))) / 100
            Parameters(i + 81) = LandCoverDensity(i) * 100
        Next
        Parameters(45) = Math.Max(0.0000001, Math.Min(10000000.0!, ToNumber(Parameters(45))))
        Parameters(46) = Math.Max(0, Math.Min(1000, ToNumber(Parameters(46))))
        Parameters(47) = Math.Max(-100, Math.Min(100, ToNumber(Parameters(47))))
        Parameters(48) = Math.Max(-100, Math.Min(100, ToNumber(Parameters(48))))
        Parameters(49) = Math.Max(0, Math.Min(1000.0!, ToNumber(Parameters(49))))
        Parameters(50) = Math.Max(0.001, Math.Min(1000000.0!, ToNumber(Parameters(50))))
        ' Converts transmit power from watts to dBm and the threshold from microvolts to dBm, with
        ' 1 µV as -107 dBm. With the InitTx defaults, SystemGain is 40 - 3 + 8.15 + 2.15 - 1 + 107
        ' = 153.3 dB.
        TxPwrdBm = 10 * Math.Log10(Parameters(45)) + 30
        RxThrdBm = 20 * Math.Log10(Parameters(50)) - 107
        SystemGain = TxPwrdBm - Parameters(46) + Parameters(47) + Parameters(48) - Parameters(49) - RxThrdBm
        Form1.WebBrowser1.Visible = False
        Form1.Button1.Text = Lanc(35)
        Form1.Label1.Text = Lanc(63)
        Form1.Button1.Visible = True
        Form1.ProgressBar1.Value = 0
        Form1.ProgressBar1.Visible = True
        Form1.Label1.Visible = True
        ' A frequency outside the allowed bands sets ProcessState to 0, which skips the download,
        ' computation and page steps below.
        If Not TestFx(lrp.freq) Then 'You must specify a frequency within the allowed spectrum
            MsgBox(Lanc(150), MsgBoxStyle.Exclamation)
            Form1.Studies()
            ProcessState = 0
        End If
        ' The first pass only lists the tiles needed. Coverage gives 20% of the progress bar to
        ' downloads and 20% to terrain extraction, while a link gives 50% to each.
        If Parameters(64) = 2 Then 'Coverage
            mper = 20
            c = ExtractMap(lat1, lon1, range, ToNumber(Parameters(2)), True)
            ' Grid bounds go into slots 60 to 63 so the saved study can place its overlay.
            Parameters(60) = latmin
            Parameters(61) = latmax
            Parameters(62) = lonmin
            Parameters(63) = lonmax
        Else
            mper = 50
            c = GAC(lat1, lon1, lat2, lon2, True)
            ' Paths shorter than 10 m or longer than 1000 km cancel the study after a message.
            If Distance < 10 Then
                MsgBox(Lanc(96), MsgBoxStyle.Exclamation)
                Form1.Studies()
                ProcessState = 0
            End If
            If Distance > 1000000.0! Then
                MsgBox(Lanc(99), MsgBoxStyle.Exclamation)
                Form1.Studies()
                ProcessState = 0
            End If
        End If
        If ProcessState > 0 Then 'Downloading data
            If c <> "" Then
                ' The tile list ends in CRLF, so UBound equals the tile count. Each tile takes two
                ' label steps; for example, two tiles show 1/4 through 4/4.
                a = Split(c, vbCrLf)
                For i = LBound(a) To UBound(a)
                    If a(i) <> "" Then
                        Form1.Label1.Text = Lanc(63) + " " + CStr(2 * i + 1) + "/" + CStr(Math.Max(1, UBound(a)) * 2)
                        Form1.Refresh()
                        If GetTile(a(i), 2) = "" Then GetTile(a(i), 1) 'Download srtm3 if srtm1 is not found
                        Form1.ProgressBar1.Value = i / (UBound(a) + 1) * mper
                        Form1.Label1.Text = Lanc(63) + " " + CStr(2 * (i + 1)) + "/" + CStr(Math.Max(1, UBound(a)) * 2)
                        Form1.Refresh()
                        If UseLandcover Then
                            GetTile(a(i), 0)
                            Form1.ProgressBar1.Value = (i + 0.5) / (UBound(a) + 1) * mper
                        End If
                        Form1.Refresh()
                    End If
                Next
            End If
        End If
        Form1.ProgressBar1.Value = mper
        Form1.Label1.Text = Lanc(36)
        Form1.ProgressBar2.Visible = False
        Form1.Label2.Visible = False
        Form1.Refresh()
        ' Second pass: with the tiles on disk, the same extraction now fills the grids or the
        ' profile.
        If ProcessState > 0 Then
            If Parameters(64) = 2 Then 'Coverage
                Form1.Refresh()
                ' Slot 52 picks the grid quality; this call relies on the tile count saved by the
                ' listing pass to drive the progress bar.
                ExtractMap(lat1, lon1, range, ToNumber(Parameters(52)), False)
                ' The cell size is the map width in meters over the grid columns; for example,
                ' range 50 km at quality 0 gives a 200-cell grid over 100 km, or 500 m per cell.
                c = Lanc(37) + vbCrLf + Lanc(121) + " " + CStr(range) + vbCrLf + Lanc(120) + " " + CStr(UBound(Sol)) + " x " + CStr(UBound(Sol, 2)) + vbCrLf
                c = c + CStr(Math.Round(MapSizeKm * 1000 / UBound(Sol, 2), 3)) + " " + Lanc(149) + vbCrLf + CStr(CpuToUse) + " CPU"
                If CpuToUse > 1 Then c = c + "s"
                Form1.Label1.Text = c
                Form1.ProgressBar1.Value = 2 * mper
                Form1.Refresh()
                ' The transmitter pattern must be loaded before DoCoverage, since every CovThread
                ' reads it through AntGain.
                LoadAnt(Parameters(20))
                If ProcessState > 0 Then DoCoverage()
                If ProcessState > 0 Then CovClean()
            Else
                Form1.Refresh()
                GAC(lat1, lon1, lat2, lon2) 'Extract the ground profile
                el1 = GetPflTilt(pfl, False)
                el2 = GetPflTilt(pfl, True)
                ' Loads the pattern in slot 32 and takes its gain toward az2 and el2 with site 2's
                ' pointing, then does the same with slot 20 for site 1. Swapping patterns needs no
                ' reset, since AntGain caches only pointing angles.
                LoadAnt(Parameters(32))
                RelAntGain1 = AntGain(az2, azt2, el2, elv2)
                LoadAnt(Parameters(20))
                RelAntGain2 = AntGain(az1, azt1, el1, elv1)
                Form1.ProgressBar1.Value = 100
                Form1.Refresh()
                Dim model As New ITM
                ' The ITM call fills lrp's loss fields and the per-point losses in Sig; the margin
                ' is the budget plus both pattern gains minus the path loss.
                b = model.LR(lrp, pfl, LandCoverHeight, LandCoverDensity, pflct, Sig)
                RxMargin = SystemGain + RelAntGain1 + RelAntGain2 - lrp.pathloss
            End If
        End If
        Form1.Label1.Text = Lanc(38) 'Creating page
        Form1.Refresh()
        If ProcessState > 0 Then
            st = Application.StartupPath + Module1.PdS + "Studies"
            If IO.Directory.Exists(st) = False Then
                IO.Directory.CreateDirectory(st)
            End If
            st = st + Module1.PdS + "RmWeb" + Parameters(51)
            ' Appends '_' to the prefix until no saved page uses it, so no earlier study is
            ' overwritten; the new prefix goes back into slot 51 for SaveStudy.
            While System.IO.File.Exists(st + ".html")
                st = st + "_"
                Parameters(51) = Parameters(51) + "_"
            End While
            fn = RmTemp + "RmWeb" + Parameters(51)
            b = Form1.WebBrowser1.Width - 40 'Margin of 20 pixels around contents on each side
            t = HtmlHeader()
            If Parameters(64) = 2 Then
                t = t + My.Resources.TextJs1 + vbCrLf
                t = t + "<script language=" + Chr(34) + "javascript" + Chr(34) + " type=" + Chr(34) + "text/javascript" + Chr(34) + ">" + vbCrLf
                t = t + "mapkey='YOUR_BING_MAPS_KEY';"
                t = t + vbCrLf + "ti=" + Chr(34) + Parameters(16) + Chr(34) + ";" + vbCrLf
                t = t + "function do_overlays(){" + vbCrLf
                ' Each overlay is written as a PNG next to the temp page and referenced by its
                ' quoted file name, and all four overlays share the grid bounds.
                t = t + "var im1=" + CovImage(fn + "Cov.png") + ";" + vbCrLf
                t = t + "var im2=" + MapImage(fn + "Map.png") + ";" + vbCrLf
                t = t + "var im3=" + LandImage(fn + "Land.png") + ";" + vbCrLf
                t = t + "var im4=" + AntImage("", azt1, elv1, False, fn + "Ant.png") + ";" + vbCrLf
                st = Str(latmin) + "," + Str(lonmin) + "," + Str(latmax) + "," + Str(lonmax)
                t = t + "rmap1=addimage(map,im1," + st + ");" + vbCrLf
                t = t + "rmap2=addimage(map,im2," + st + ");" + vbCrLf
                t = t + "rmap3=addimage(map,im3," + st + ");" + vbCrLf
                t = t + "rmap4=addimage(map,im4," + st + ");" + vbCrLf
                t = t + "marker=addmarker(map,4,mlat,mlon);" + vbCrLf
                t = t + "rmap1.setVisible(ck1.checked);rmap2.setVisible(ck2.checked);rmap3.setVisible(ck3.checked);rmap4.setVisible(ck5.checked);marker.setVisible(ck4.checked);" + vbCrLf
                t = t + "}" + vbCrLf
                t = t + "function showcov(m, v){m.setVisible(v.checked);}" + vbCrLf
                t = t + "</script>" + vbCrLf
            End If
            t = t + "</head>" + vbCrLf
            If Parameters(64) = 2 Then
                t = t + "<body onload=" + Chr(34) + "initialize(" + Str(lat1) + "," + Str(lon1) + ",9,1," + GetRmSetting("HomeType", "0") + ")" + Chr(34) + ">" + vbCrLf
            Else
                t = t + "<body>" + vbCrLf
            End If
            t = t + "<form name=" + Chr(34) + "form1" + Chr(34) + "><table width=" + Chr(34) + "100%" + Chr(34) + ">" + vbCrLf
            t = t + "<tr><td align=" + Chr(34) + "left" + Chr(34) + "><input type=" + Chr(34) + "button" + Chr(34) + " value=" + Chr(34) + Lanc(98) + Chr(34) + " Onclick=" + Chr(34) + "document.title='studiesback';" + Chr(34) + "/>" + vbCrLf
            If Parameters(64) = 2 Then
                t = t + "</td><td><select onchange=" + Chr(34) + "javascript:switchtiles(parseInt(this.value));" + Chr(34) + ">"
                ' Permissions containing 'all' add three more map choices, indexes 7 to 9.
                If InStr(LCase(Decrypt(GetRmSetting("freq", ""))), "all") > 0 Then
                    nt = 9
                Else
                    nt = 6
                End If
                For i = 0 To nt
                    t = t + "<Option value=" + Chr(34) + CStr(i) + Chr(34) + " "
                    If i = Val(GetRmSetting("HomeType", "0")) Then t = t + "selected"
                    t = t + ">"
                    If i = 3 Then
                        t = t + "USGS Topo"
                    ElseIf i = 4 Then
                        t = t + "USGS Sat"
                    ElseIf i = 5 Then
                        t = t + "OpenTopoMap"
                    ElseIf i = 6 Then
                        t = t + Lanc(55)
                    ElseIf i = 7 Then
                        t = t + Lanc(55) + " (midebex)"
                    ElseIf i = 8 Then
                        t = t + "Google Road"
                    ElseIf i = 9 Then
                        t = t + "Google Sat"
                    Else
                        t = t + Lanc(52 + i)
                    End If
                    t = t + "</Option>"
                Next
                t = t + "</Select>"
                t = t + "</td><td><input type=" + Chr(34) + "checkbox" + Chr(34) + " name=" + Chr(34) + "ck1" + Chr(34) + " checked onclick=" + Chr(34) + "showcov(rmap1,ck1);" + Chr(34) + ">" + Lanc(153) + "</input>"
                t = t + "<input type=" + Chr(34) + "checkbox" + Chr(34) + " name=" + Chr(34) + "ck2" + Chr(34) + " unchecked onclick=" + Chr(34) + "showcov(rmap2,ck2);" + Chr(34) + ">" + Lanc(154) + "</input>"
                t = t + "<input type=" + Chr(34) + "checkbox" + Chr(34) + " name=" + Chr(34) + "ck3" + Chr(34) + " unchecked onclick=" + Chr(34) + "showcov(rmap3,ck3);" + Chr(34) + ">" + Lanc(155) + "</input>"
                t = t + "<input type=" + Chr(34) + "checkbox" + Chr(34) + " name=" + Chr(34) + "ck4" + Chr(34) + " checked onclick=" + Chr(34) + "showcov(marker,ck4);" + Chr(34) + ">" + Lanc(156) + "</input>"
                t = t + "<input type=" + Chr(34) + "checkbox" + Chr(34) + " name=" + Chr(34) + "ck5" + Chr(34) + " unchecked onclick=" + Chr(34) + "showcov(rmap4,ck5);" + Chr(34) + ">" + Lanc(157) + "</input>"
            End If
            t = t + "</td><td><input type=" + Chr(34) + "button" + Chr(34) + " onclick=" + Chr(34) + "document.title='print'" + Chr(34) + " value=" + Chr(34) + Lanc(189) + Chr(34) + "/>" + vbCrLf
            t = t + "</td><td align=" + Chr(34) + "right" + Chr(34) + ">"
            ' c keeps the page head and toolbar up to the right-hand cell, so the multi-study
            ' button can be inserted between c and t in the displayed copy only.
            c = t
            If Parameters(64) = 2 Then
                t = "</td></tr></table><div id=" + Chr(34) + "map_canvas" + Chr(34) + " style=" + Chr(34) + "width:100%;height:90vh" + Chr(34) + ">" + "</div>" + vbCrLf
            Else
                ' Margin colors are green at 3 dB or more, yellow above -3 dB, and red otherwise;
                ' for example, 1.5 dB is yellow. The color is also stored in slot 65.
                Select Case RxMargin
                    Case Is >= 3
                        st = "00FF00"
                    Case Is > -3
                        st = "FFFF00"
                    Case Else
                        st = "FF0000"
                End Select
                Parameters(65) = st
                ' The profile image is the page width minus margins by a third of that width;
                ' PathImage raises these to at least 600 by 200.
                t = "</td></tr></table><table width=" + Chr(34) + "100%" + Chr(34) + "><tr><td align=" + Chr(34) + "center" + Chr(34) + " colspan=3></form><img src=" + PathImage(b, Int(b / 3), fn + "Path.png") + "/></td></tr>"
                t = t + "<tr><td colspan=3><table width=" + Chr(34) + "100%" + Chr(34) + " bgcolor=" + Chr(34) + "C0C0C0" + Chr(34) + "><td align=" + Chr(34) + "left" + Chr(34) + "><img src=" & ImageToBase64String(My.Resources.b14.ToBitmap) & "> " & Parameters(9) & "</td><td align=" & Chr(34) & "right" & Chr(34) & ">"
                t = t + Lanc(170) + " " + CStr(Math.Round(RxMargin, 2)) + "</td><td bgcolor=" + Chr(34) + st + Chr(34) + " width=" + Chr(34) + "16" + Chr(34) + "></td></tr></table></td></tr>" + vbCrLf
                t = t + "<tr><td align=" + Chr(34) + "left" + Chr(34) + " valign=" + Chr(34) + "top" + Chr(34) + ">" + PathInfo(1) + "</td><td align=" + Chr(34) + "center" + Chr(34) + " valign=" + Chr(34) + "top" + Chr(34) + ">" + PathInfo(0) + "</td><td align=" + Chr(34) + "right" + Chr(34) + " valign=" + Chr(34) + "top" + Chr(34) + ">" + PathInfo(2) + "</td></tr>"
                t = t + "<tr><td align=" + Chr(34) + "center" + Chr(34) + " colspan=3><img src="
                ' Fetches a static map of both sites and saves it beside the page; the request
                ' carries a check number computed from the coordinates and image size.
                lnk = "http://maps.example/rmonline/RMstatic.aspx?w=" + CStr(b) + "&h=" + CStr(Int(b / 3)) + "&la1=" + CleanComma(Format(lat1, "0.00000")) + "&lo1=" + CleanComma(Format(lon1, "0.00000"))
                lnk = lnk + "&la2=" + CleanComma(Format(lat2, "0.00000")) + "&lo2=" + CleanComma(Format(lon2, "0.00000")) + "&n1=" + Parameters(16) + "&n2=" + Parameters(28) + "&key="
                lnk = lnk + Str(Int(Math.Abs(lat1 + lat2 + lon1 + lon2 + b + Int(b / 3)) * 100))
                lnk = UrlToImage(lnk, fn + "Static.png")
                t = t + lnk + Chr(34) + "></td></tr></table></form>" + vbCrLf
            End If
            t = t + "</body></html>" + vbCrLf
            If multip Then
                lnk = "<input type=" + Chr(34) + "button" + Chr(34) + " value=" + Chr(34) + Lanc(97) + Chr(34) + " Onclick=" + Chr(34) + "document.title='studyadd';" + Chr(34) + "/>" + vbCrLf
            Else
                lnk = ""
            End If
            ' The stored page never holds the add button; only the displayed copy gets lnk.
            System.IO.File.WriteAllText(fn + ".html", c + t)
            ' A single study has its files moved out of the temp folder, and the stored page is
            ' shown; the multi-study modes show the temp document instead.
            If saveAndShow Then
                SaveStudy()
                Form1.WebBrowser1.Navigate(Application.StartupPath + Module1.PdS + "Studies" + Module1.PdS + "RmWeb" + Parameters(51) + ".html")
            Else
                WriteToDoc(c + lnk + t)
                Form1.WebBrowser1.Navigate(Module1.DocFile)
            End If
            Form1.WebBrowser1.Visible = True
        Else
            Form1.Studies()
        End If
        ' The progress controls are hidden and ProcessState is released on both success and
        ' cancel.
        Form1.ProgressBar1.Visible = False
        Form1.Label1.Visible = False
        Form1.Button1.Visible = False
        ProcessState = 0
    End Sub

    ''' <summary>
    ''' Splits the full circle into CpuToUse equal sectors and starts one CovThread for each; for
    ''' example, four threads get 0..π/2, π/2..π and so on. It then pumps the UI, moving the bar
    ''' from 40% to 85% when mper is 20. It returns once every thread has decremented ProcessState
    ''' to 1, or once a cancel sets it to 0.
    ''' </summary>
    Public Sub DoCoverage()
        Dim v As Double = 2 * Math.PI, thmin As Double, thmax As Double
        On Error Resume Next
        covprog = 0
        ProcessState = CpuToUse + 1 'Will decrease to 1 when last thread finishes
        Dim DoThread As Threading.Thread
        For i = 0 To CpuToUse - 1
            thmin = i / CpuToUse * v
            thmax = (i + 1) / CpuToUse * v
            DoThread = New Threading.Thread(AddressOf CovThread)
            DoThread.Start(New Double() {thmin, thmax})
            ' Threads start 200 ms apart while the UI keeps responding.
            Thread.Sleep(200)
            Application.DoEvents()
        Next
        While ProcessState > 1
            Thread.Sleep(200)
            Application.DoEvents()
            Form1.ProgressBar1.Value = 2 * mper + covprog / v * (85 - 2 * mper)
        End While
    End Sub

    ''' <summary>
    ''' Fills cells no ray reached (value 0) with the value of the neighbour one step farther from
    ''' the middle along the second index. The sweep runs from each edge toward the middle, so one
    ''' value carries across several gaps; for example, 3, 0, 0 along that index becomes 3, 3, 3.
    ''' </summary>
    Public Sub CovClean()
        Dim t As Integer, r As Integer, i As Integer, j As Integer
        t = UBound(Sol) / 2
        For r = 1 To t 'Clean up the left side of screen
            j = UBound(Signal)
            For i = 0 To j
                If Signal(i, r) = 0 And Signal(i, r - 1) > 0 Then Signal(i, r) = Signal(i, r - 1)
            Next
        Next
        For r = UBound(Signal, 2) - 1 To t Step -1 'Clean up the right side
            j = UBound(Signal)
            For i = 0 To j
                If Signal(i, r) = 0 And Signal(i, r + 1) > 0 Then Signal(i, r) = Signal(i, r + 1)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Worker for the sector from thr(0) to thr(1) radians, measured anticlockwise from east. For
    ''' each ray from the grid centre, it builds a profile in the pfl layout, runs ITM on its own
    ''' copy of lrp, and stores a signal level of 1 to 3 in the cells from the first uncomputed one
    ''' outward. It stops at once when ProcessState becomes 0 and otherwise decrements ProcessState
    ''' when finished.
    ''' </summary>
    Sub CovThread(ByVal thr As Object)
        Dim th1 As Double = thr(0), th2 As Double = thr(1), i As Integer, j As Integer, d0 As Integer, el2 As Double
        Dim cth As Double, sth As Double, x0 As Integer, y0 As Integer
        Dim v As Integer, w As Integer, pf1() As Double, tmp() As Double, t1() As Byte, az As Double
        Dim signallevel As Byte, SigReceived As Double, xreso As Double
        Dim model As New ITM, tlrp As LRparms = lrp 'This thread's own copy of the parameters
        On Error Resume Next
        ' d0 is half the grid side, so each ray runs from the centre cell to the grid edge.
        d0 = UBound(Sol) / 2
        x0 = d0
        y0 = d0
        ' The angular step spans about one cell at the grid edge; for example, d0 = 100 gives 0.01
        ' rad, or about 628 rays around the circle.
        xreso = 1 / d0 'Semi-view
        ' Profile arrays follow the pfl layout: three header slots, then d0 + 1 samples, plus
        ' spare room.
        ReDim pf1(d0 + 5), t1(d0 + 5), tmp(d0 + 5)
        pf1(0) = 0
        pf1(1) = d0
        ' Spacing in meters is half the map width in meters over d0 cells; for example, a 100 km
        ' map with d0 = 100 gives 500 m.
        pf1(2) = MapSizeKm * 500 / d0
        ' The start height is the higher of the grid height at the centre and the site elevation.
        pf1(3) = Math.Max(Sol(x0, y0), alt1)
        For th = th1 To th2 Step xreso
            cth = Math.Cos(th)
            sth = Math.Sin(th)
            j = 0
            For i = 1 To d0
                v = x0 + i * cth
                w = y0 + i * sth
                pf1(i + 3) = Sol(v, w)
                t1(i + 3) = Clutter(v, w)
                ' j marks the first cell past index 1 that earlier rays left at 0; cells before it
                ' keep their values. When every cell is already set, j stays 0 and the whole ray
                ' is recomputed.
                If j = 0 And i > 1 And Signal(v, w) = 0 Then j = i
            Next i
            tlrp.minrange = j
            model.LR(tlrp, pf1, LandCoverHeight, LandCoverDensity, t1, tmp)
            ' Turns the mathematical angle into a compass azimuth: th = 0 (east) gives 90, and th
            ' = π/2 (north, since the grid row grows northward) gives 0.
            az = 90 - th / DGR
            For i = j To d0
                el2 = GetPflTilt(pf1, i <> 0)
                v = x0 + i * cth
                w = y0 + i * sth
                ' Level above threshold in dB: the budget minus the path loss at this cell plus
                ' the pattern gain toward it. For example, 153.3 - 140 + 0 = 13.3, which is level
                ' 2 with a 20 dB strong margin.
                SigReceived = SystemGain - tmp(i + 3) + AntGain(az, azt1, el2, elv1)
                If SigReceived >= 0 Then
                    If SigReceived >= Smargin Then
                        signallevel = 3
                    Else
                        signallevel = 2
                    End If
                Else
                    signallevel = 1
                End If
                Signal(v, w) = signallevel
            Next
            covprog += xreso
            ' A cancel leaves ProcessState at 0 and skips the decrement, which also ends
            ' DoCoverage's wait loop.
            If ProcessState = 0 Then Exit Sub
        Next
        Interlocked.Decrement(ProcessState) 'This thread finished its job
    End Sub

    ''' <summary>
    ''' Returns the ground height at one point, fetching the srtm1 tile or, failing that, the srtm3
    ''' tile, with the download shown in the status controls. A missing tile or a void gives 0.
    ''' </summary>
    Public Function GetElevation(ByVal lat As Double, ByVal lon As Double) As Double
        Dim t As String
        Dim e As Double = 0
        On Error Resume Next
        ProcessState = 1
        Form1.WebBrowser1.Visible = False
        Form1.Button1.Text = Lanc(35)
        Form1.Button1.Visible = True
        Form1.Label1.Text = Lanc(63) + " - " + Lanc(73)
        Form1.Label1.Visible = True
        t = GetTile(TileName(lat, lon), 2)
        If t = "" Then t = GetTile(TileName(lat, lon), 1)
        If t <> "" Then e = Elevation(lat, lon)
        If e < -1000.0! Then e = 0
        ProcessState = 0
        Form1.ProgressBar2.Visible = False
        Form1.Label2.Visible = False
        Form1.Button1.Visible = False
        Form1.Label1.Visible = False
        Return e
    End Function

    ''' <summary>
    ''' Builds a tile name from the floor of each coordinate after wrapping longitude into
    ''' -180..180; for example, 45.5, -73.6 gives N45W074. With third set, a T suffix adds the
    ''' ninth-of-a-degree cell, with the row from latitude and column from longitude, each 1..9, so
    ''' the same point gives N45W074T54. Latitudes outside -90..89 give an empty name.
    ''' </summary>
    Private Function TileName(ByVal lat As Double, ByVal lon As Double, Optional ByVal third As Boolean = False) As String
        Dim a1, a2 As Integer, t As String
        Dim c As Integer, d As Integer
        t = ""
        While lon < -180
            lon += 360
        End While
        While lon >= 180
            lon -= 360
        End While
        a1 = Int(lat)
        a2 = Int(lon)
        If a1 >= -90 And a1 < 90 Then
            If a1 < 0 Then t = "S" Else t = "N"
            t += Format(Math.Abs(a1), "00")
            If a2 < 0 Then t += "W" Else t += "E"
            t += Format(Math.Abs(a2), "000")
            If third Then
                c = Int((lat - a1) * 9) + 1
                d = Int((lon - a2) * 9) + 1
                t = t + "T" + Format(c, "0") + Format(d, "0")
            End If
        End If
        Return t
    End Function

    ''' <summary>
    ''' Returns the bilinear height in meters at a point, rounded to 0.1, or -5000 when no tile or a
    ''' void sample is involved. Static fields cache one loaded tile, replaced when the integer
    ''' degree changes or, for a ninth-of-a-degree tile, when that cell changes. Lookup order is the
    ''' ninth tile, the whole tile, then the whole tile inside a folder named after the latitude
    ''' part, such as N45.
    ''' </summary>
    Private Function Elevation(ByVal lat As Double, ByVal lon As Double) As Double
        Dim tilefile As String, fpath As String, fsub As String, thirdsuffix As String, found As Boolean
        Static Lx As Integer, Ly As Integer, LatSrtm As Integer, LonSrtm As Integer, Side1Srtm As Long, ThirdSrtm As Boolean, LoadedTile() As Byte
        Dim s1 As Long, Lat1Srtm As Integer, Lon1Srtm As Integer, ThirdY As Integer, ThirdX As Integer
        Dim a, a2, b, b2, c, d, e As Long, i As Double, j As Double, k As Double, l As Double
        On Error Resume Next
        Elevation = -5000
        Lat1Srtm = Int(lat)
        Lon1Srtm = Int(lon)
        While lon < -180
            lon += 360
        End While
        While lon >= 180
            lon -= 360
        End While
        ThirdY = Int((lat - Lat1Srtm) * 9) + 1
        ThirdX = Int((lon - Lon1Srtm) * 9) + 1
        If LatSrtm <> Lat1Srtm Or LonSrtm <> Lon1Srtm Or (ThirdSrtm And (ThirdX <> Lx Or ThirdY <> Ly)) Then
            ThirdSrtm = False
            Side1Srtm = 0
            LatSrtm = Lat1Srtm : LonSrtm = Lon1Srtm
            Lx = ThirdX : Ly = ThirdY
            If Right(SrtmPath, 1) <> PdS Then SrtmPath = SrtmPath + PdS
            fpath = SrtmPath
            If Lat1Srtm < 0 Then tilefile = "S" Else tilefile = "N"
            tilefile = tilefile + Format(Math.Abs(Lat1Srtm), "00")
            fsub = fpath + tilefile + PdS
            If Lon1Srtm < 0 Then tilefile = tilefile + "W" Else tilefile = tilefile + "E"
            tilefile = tilefile + Format(Math.Abs(Lon1Srtm), "000")
            fpath = fpath + tilefile
            fsub = fsub + tilefile
            thirdsuffix = "T" + Format(ThirdY, "0") + Format(ThirdX, "0")
            found = False
            If Lat1Srtm >= -90 And Lat1Srtm < 90 Then
                If Dir(fpath + thirdsuffix + ".hgt") <> "" Then
                    tilefile = fpath + thirdsuffix + ".hgt"
                    ThirdSrtm = True
                    found = True
                ElseIf Dir(fpath + ".hgt") <> "" Then
                    tilefile = fpath + ".hgt"
                    found = True
                ElseIf Dir(fsub + ".hgt") <> "" Then
                    tilefile = fsub + ".hgt"
                    found = True
                End If
            End If
            If found Then
                found = False
                s1 = FileLen(tilefile)
                ' The sample grid side comes from the file size: 1201 × 1201 × 2 bytes is about
                ' 2.9 MB, and 3601 × 3601 × 2 about 25.9 MB. Any other size leaves Side1Srtm at 0,
                ' so the point has no data.
                If s1 > 2500000 And s1 < 3000000 Then Side1Srtm = 1201
                If s1 > 25000000 And s1 < 30000000 Then Side1Srtm = 3601
                If Side1Srtm > 0 Then LoadedTile = System.IO.File.ReadAllBytes(tilefile)
            End If
        End If
        If Side1Srtm > 0 Then
            s1 = Side1Srtm - 1
            If ThirdSrtm Then
                ' Fractional column from the west edge and row from the north edge, scaled to the
                ' grid and kept below the last sample so the right and lower neighbours exist.
                i = Math.Min(0.999999, Math.Max(0, 9 * (lon - Lon1Srtm) - (ThirdX - 1))) * s1
                j = Math.Min(0.999999, Math.Max(0, 1 - (9 * (lat - Lat1Srtm) - (ThirdY - 1)))) * s1
            Else
                i = Math.Min(0.999999, Math.Max(0, lon - Lon1Srtm)) * s1
                j = Math.Min(0.999999, Math.Max(0, (Lat1Srtm + 1) - lat)) * s1
            End If
            c = Int(i)
            d = Int(j)
            k = i - c
            l = j - d
            ' Byte offset of the upper-left sample. Samples are big-endian signed 16-bit values,
            ' so a high byte above 127 marks a negative value.
            e = (c + d * Side1Srtm) * 2

            a = LoadedTile(e) * 256 + LoadedTile(e + 1)
            If LoadedTile(e) > 127 Then a = a - 65536
            e = e + 2
            a2 = LoadedTile(e) * 256 + LoadedTile(e + 1)
            If LoadedTile(e) > 127 Then a2 = a2 - 65536

            e = e + Side1Srtm * 2 - 2
            b = LoadedTile(e) * 256 + LoadedTile(e + 1)
            If LoadedTile(e) > 127 Then b = b - 65536
            e = e + 2
            b2 = LoadedTile(e) * 256 + LoadedTile(e + 1)
            If LoadedTile(e) > 127 Then b2 = b2 - 65536
            ' Voids, stored as -32768, fail this test, so the result stays -5000. Example: corners
            ' 100, 110, 120 and 130 with k = l = 0.5 give 115.
            If a > -5000 And a2 > -5000 And b > -5000 And b2 > -5000 Then
                Elevation = Math.Round((((a * (1 - k)) + (a2 * k)) * (1 - l)) + (((b * (1 - k)) + (b2 * k)) * l), 1)
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the landcover class at a point from a one-byte-per-sample .lcv tile, or 15 when no
    ''' tile is found. One tile is cached in static fields and reloaded when the integer degree
    ''' changes, with the grid side guessed from the file size (121, 361, 1201 or 3601). The sample
    ''' is picked by assigning the scaled offsets to Long, which rounds to the nearest sample.
    ''' </summary>
    Private Function LandCover(ByVal lat As Single, ByVal lon As Single) As Byte
        Static LatLcv As Integer, LonLcv As Integer, SideLcv As Integer, LcvValue As Byte, LoadedTile() As Byte
        Dim s1 As Long, e As Long, f As Long
        Dim ilat As Integer, ilon As Integer
        LcvValue = 15
        While lon < -180
            lon += 360
        End While
        While lon >= 180
            lon -= 360
        End While
        On Error Resume Next
        ilat = Int(lat)
        ilon = Int(lon)
        If LatLcv <> ilat Or LonLcv <> ilon Then
            Dim ns, tilefile As String
            If ilat < 0 Then ns = "s" Else ns = "n"
            If ilon < 0 Then tilefile = "w" Else tilefile = "e"
            tilefile = UCase(ns + Format(Math.Abs(ilat), "00") + tilefile + Format(Math.Abs(ilon), "000")) + ".lcv"
            LatLcv = ilat
            LonLcv = ilon
            SideLcv = 0
            If Right(LcvPath, 1) <> PdS Then LcvPath = LcvPath + PdS
            ns = LcvPath
            Dim found As Boolean = False
            If ilat >= -90 And ilat < 90 Then
                If IO.File.Exists(ns + tilefile) Then
                    found = True
                    ns = ns + tilefile
                Else
                    ' Falls back to a subfolder named by the first three characters of the tile
                    ' name.
                    ns = ns + Left(tilefile, 3) + PdS
                    If IO.File.Exists(ns + tilefile) Then
                        found = True
                        ns = ns + tilefile
                    End If
                End If
            End If
            If found Then
                s1 = FileLen(ns)
                If s1 > 3000000 Then
                    SideLcv = 3601
                ElseIf s1 < 20000 Then
                    SideLcv = 121
                ElseIf s1 < 300000 Then
                    SideLcv = 361
                Else
                    SideLcv = 1201
                End If
                If SideLcv > 0 Then LoadedTile = System.IO.File.ReadAllBytes(ns)
            End If
        End If
        If SideLcv > 0 Then
            s1 = SideLcv - 1
            f = (lon - ilon) * s1
            e = (ilat + 1 - lat) * s1
            If f >= 0 And e >= 0 And f < SideLcv And e < SideLcv Then
                LcvValue = LoadedTile(f + e * SideLcv)
            End If
        End If
        Return LcvValue
    End Function

    ''' <summary>
    ''' Draws the link profile from pfl, pflct, Sig and lrp: earth bulge, terrain, clutter, foliage
    ''' marks, the first three Fresnel zones, antenna masts, and the line of sight colored by
    ''' margin. A path without line of sight also gets its two horizon rays. Saves a PNG and returns
    ''' the quoted file name, or returns a data URI. fnx and fny use the scale fields set here.
    ''' </summary>
    Private Function PathImage(ByVal bw As Integer, ByVal bh As Integer, Optional ByVal file As String = "") As String
        Dim LdTck As New System.Drawing.Pen(Color.FromArgb(233, 233, 233), 1)
        Dim pws As New System.Drawing.SolidBrush(Color.FromArgb(130, 80, 50))
        Dim bk1 As New System.Drawing.SolidBrush(Color.FromArgb(200, 140, 70))
        Dim edf As New System.Drawing.SolidBrush(Color.FromArgb(120, 120, 120))
        Dim ptri(3) As Point
        Dim plo(3) As Point
        Dim Pxy(3) As Point
        Dim J As Integer, M As Integer
        Dim fmy As Double, zmy As Double
        Dim vmin As Single, th1 As Single
        Dim lastfresnel(3) As Single, fresnel(3) As Single
        Dim g0 As Double, g1 As Double, th2 As Double, ad As Double, aa As Double, hd As Double
        Dim prn(2005) As Double, pkm As Double, lc As Double, pt As Double
        Dim tstr As String = ""
        On Error Resume Next
        If bw < 600 Then bw = 600
        If bh < 200 Then bh = 200

        Dim obm As New System.Drawing.Bitmap(bw, bh)
        Dim oGr As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(obm)

        hd = 1000000000000.0 'infinity
        oGr.Clear(System.Drawing.Color.FromArgb(160, 190, 205))
        M = pfl(1)
        If M > 1 Then

            ' Antenna tops at both ends: ground height plus antenna height.
            fmy = pfl(3) + lrp.HeightGain1
            zmy = pfl(M + 3) + lrp.HeightGain2
            pkm = pfl(1) * pfl(2) / 1000
            Vscale = obm.Size.Height
            Hscale = obm.Size.Width
            HscaleMin = 0
            HscaleMax = M
            VscaleMin = Math.Min(hmin, Math.Min(fmy, zmy))
            VscaleMax = Math.Max(hmax, Math.Max(fmy, zmy))
            If hmax - hmin < 50 Then VscaleMax = VscaleMax + 50
            ' Bulge factor from surface refractivity: a point at fraction a of the path is raised
            ' by a(1-a)·pt, so the midpoint bulge is pt/4. Example: refractivity 301 over 50 km
            ' gives pt ≈ 147 and a midpoint bulge of about 37 m.
            pt = (1 - 0.04665 * Math.Exp(lrp.SurfaceRefractivity / 179.3)) / 12.75 ' Earth curvature
            pt = pkm * pkm * pt
            VscaleMax = VscaleMax + pt / 4
            ' The height span is stretched by half so the Fresnel zones fit above the terrain.
            VscaleMax = (VscaleMax - VscaleMin) * 1.5 + VscaleMin 'Expand vertically
            ptri(0).X = fnx(0)
            ptri(1).X = ptri(0).X
            ptri(0).Y = fny(VscaleMin) 'bottom of representation area
            ptri(1).Y = ptri(0).Y
            ptri(3).Y = ptri(0).Y
            plo(0).X = ptri(0).X
            plo(1).X = ptri(0).X
            plo(0).Y = fny(VscaleMin)
            plo(1).Y = fny(pfl(3))
            plo(3).Y = ptri(0).Y
            Pxy(0).X = ptri(0).X
            Pxy(1).X = ptri(0).X
            Pxy(0).Y = plo(1).Y
            Pxy(1).Y = plo(1).Y
            prn(3) = pfl(3) 'Apply earth curvature and prepare Fresnel zone
            ' Each step fills three quadrilaterals from the previous point to this one: the bulge
            ' band above the bottom, terrain on top of the bulge, and clutter height on top of the
            ' terrain. Each step's right edges become the next step's left edges.
            For J = 1 To M
                aa = J / M
                th2 = 1 - aa
                ad = aa * th2 * pt
                ptri(2).X = fnx(J)
                ptri(3).X = ptri(2).X
                plo(2).X = ptri(2).X
                plo(3).X = ptri(2).X
                ptri(2).Y = fny(ad + VscaleMin)
                plo(3).Y = ptri(2).Y
                Pxy(2).X = ptri(2).X
                Pxy(3).X = ptri(2).X
                ad = pfl(J + 3) + ad
                prn(J + 3) = ad 'store radio horizon
                plo(2).Y = fny(ad)
                Pxy(3).Y = plo(2).Y
                ' The last point gets no clutter, so the far antenna stands on bare ground.
                If J < M Then ad = ad + LandCoverH((pflct(J + 3)))
                Pxy(2).Y = fny(ad)

                oGr.FillPolygon(pws, ptri) 'Display ground profile
                oGr.FillPolygon(bk1, plo)
                oGr.FillPolygon(edf, Pxy)
                ptri(0) = ptri(3)
                ptri(1) = ptri(2)
                plo(0) = plo(3)
                plo(1) = plo(2)
                Pxy(0) = Pxy(3)
                Pxy(1) = Pxy(2)
            Next J
            ' Foliage marks are a diamond per point, as tall as the class clutter height. The
            ' half-width is half the smaller of the step width and a third of that height, but at
            ' least 2 pixels.
            For J = 1 To M - 1 'Display foliage
                lc = pflct(J + 3)
                aa = prn(J + 3)
                th2 = aa + LandCoverH(lc)
                If th2 > aa Then
                    ptri(0).X = fnx(J)
                    ptri(2).X = ptri(0).X
                    ptri(0).Y = fny(aa)
                    ptri(1).Y = fny((aa + th2) * 0.5)
                    ptri(2).Y = fny(th2)
                    ptri(3).Y = ptri(1).Y
                    aa = Math.Max(2, Math.Min(fnx(J + 0.5) - fnx(J - 0.5), (ptri(0).Y - ptri(2).Y) / 3) / 2)
                    ptri(1).X = ptri(0).X - aa
                    ptri(3).X = ptri(0).X + aa
                    pws.Color = LandcoverColor(lc)
                    oGr.FillPolygon(pws, ptri)
                End If
            Next J

            vmin = fmy
            For J = 1 To 3 'Initialize vertical drawing step
                lastfresnel(J) = 0
            Next J
            For J = 1 To M
                ' The first Fresnel radius in meters is 547.07·√(d1·d2/(f·D)), with distances in
                ' km and f in MHz; zones 2 and 3 scale it by √2 and √3. Example: 146 MHz at the
                ' middle of a 50 km path gives about 160 m.
                aa = J / M 'Progress along path
                th2 = 1 - aa
                'reference for tangent point at Fresnel zone 1
                fresnel(1) = CSng(Math.Sqrt(th2 * aa * pkm / lrp.freq) / 0.001827906)
                fresnel(2) = CSng(fresnel(1) * Math.Sqrt(2))
                fresnel(3) = CSng(fresnel(1) * Math.Sqrt(3))
                ' Line-of-sight height at this point, interpolated between the two antenna tops.
                th1 = CSng(fmy * th2 + zmy * aa)
                For J1 = 1 To 3 'Display first 3 Fresnel zones
                    ptri(0).X = fnx(J - 1)
                    ptri(0).Y = fny(vmin - lastfresnel(J1))
                    ptri(1).X = fnx(J)
                    ptri(1).Y = fny(th1 - fresnel(J1))
                    plo(0).X = ptri(0).X
                    plo(0).Y = fny(vmin + lastfresnel(J1))
                    plo(1).X = ptri(1).X
                    plo(1).Y = fny(th1 + fresnel(J1))
                    oGr.DrawLine(LdTck, ptri(0), ptri(1))
                    oGr.DrawLine(LdTck, plo(0), plo(1))
                    lastfresnel(J1) = fresnel(J1)
                Next J1
                vmin = th1
                If th2 > 0 And aa > 0 Then
                    th1 = th1 - prn(J + 3)
                    th1 = th1 / fresnel(1)
                    If th1 < hd Then hd = th1
                End If
            Next J
        End If
        LdTck.Width = 2
        LdTck.Color = Color.Blue
        ptri(0).X = fnx(M)
        ptri(0).Y = fny(pfl(M + 3))
        ptri(1).X = ptri(0).X
        ptri(1).Y = fny(zmy)
        oGr.DrawLine(LdTck, ptri(0), ptri(1))
        ptri(0).X = fnx(0)
        ptri(0).Y = fny(pfl(3))
        ptri(1).X = ptri(0).X
        ptri(1).Y = fny(fmy)
        oGr.DrawLine(LdTck, ptri(0), ptri(1))
        ' Each segment of the line of sight takes the margin color of its end point: the budget
        ' plus both antenna gains minus the loss there, with the same 3 and -3 dB limits used on
        ' the page.
        For J = 1 To M
            Select Case SystemGain + RelAntGain1 + RelAntGain2 - Sig(J + 3)
                Case Is >= 3
                    LdTck.Color = Color.FromArgb(0, 255, 0)
                Case Is > -3
                    LdTck.Color = Color.FromArgb(255, 255, 0)
                Case Else
                    LdTck.Color = Color.FromArgb(255, 0, 0)
            End Select
            ptri(1).X = fnx(J)
            ptri(1).Y = fny(prn(J + 3))
            oGr.DrawLine(LdTck, ptri(0), ptri(1))
            ptri(0) = ptri(1)
        Next J

        LdTck.Width = 2 'Draw boundary for terrain
        ptri(0).Y = fny(zmy)
        ptri(1).X = fnx(0)
        ptri(1).Y = fny(fmy)
        oGr.DrawLine(LdTck, ptri(0), ptri(1))
        g0 = pfl(1) * pfl(2)
        g1 = lrp.HorizonAngle1 + 0.5 * lrp.EarthCurvature * g0
        th2 = lrp.HorizonAngle2 + 0.5 * lrp.EarthCurvature * g0
        ' Without line of sight, each horizon angle is raised by half the curvature term over the
        ' path, and the two rays are drawn to the distance where they cross; g0 is that distance,
        ' converted to km for fnx.
        If lrp.los = 0 And Math.Abs(g1 + th2) > 0 Then 'Draw wave path

            g0 = (pfl(CInt(pfl(1) + 3)) - pfl(3) + lrp.HeightGain2 - lrp.HeightGain1 + th2 * g0) / (g1 + th2)
            g0 = g0 / 1000
            ptri(0).X = fnx(0)
            ptri(0).Y = fny(fmy)
            ptri(1).X = fnx(M * g0 / pkm)
            ptri(1).Y = fny(fmy + g1 * g0 * 1000)
            ptri(2).X = fnx(M)
            ptri(2).Y = fny(zmy)
            oGr.DrawLine(LdTck, ptri(0), ptri(1))
            oGr.DrawLine(LdTck, ptri(1), ptri(2))
        End If

        oGr.Dispose()
        If file <> "" Then
            obm.Save(file, System.Drawing.Imaging.ImageFormat.Png)
            tstr = Chr(34) + System.IO.Path.GetFileName(file) + Chr(34)
        Else
            tstr = ImageToBase64String(obm)
        End If
        obm.Dispose()
        Return tstr
    End Function
    ''' <summary>
    ''' Maps a height to a pixel row, inverted so higher values go up: VscaleMin lands at 98% of the
    ''' image height and VscaleMax at about 1.8%.
    ''' </summary>
    Private Function fny(ByVal y As Double) As Double
        On Error Resume Next
        fny = Vscale * (0.98 - ((y - VscaleMin) / (VscaleMax - VscaleMin) / 1.04))
    End Function
    ''' <summary>
    ''' Maps a profile index to a pixel column from 0.5% to 99.5% of the width; for example, on a
    ''' 600-pixel image index 0 falls at x 3 and the last index at x 597.
    ''' </summary>
    Private Function fnx(ByVal x As Double) As Double
        On Error Resume Next
        fnx = Hscale * (0.005 + ((x - HscaleMin) / (HscaleMax - HscaleMin) / 1.01))
    End Function
    ''' <summary>
    ''' Sizes the square coverage grid around a centre, then lists the tiles it touches (Tiles set)
    ''' or fills Sol and Clutter from them. The grid side le is twice the range over 0.03 km,
    ''' clamped between 200 and the quality cap; for example, 50 km at quality 3 gives min(800,
    ''' 3333) = 800 cells. Call it with Tiles first, because the static tilecount saved then scales
    ''' the progress bar in the filling pass.
    ''' </summary>
    Private Function ExtractMap(ByVal lat As Double, ByVal lon As Double, ByVal RangeKm As Double, ByVal Qual As Integer, Optional ByVal Tiles As Boolean = False) As String
        Dim p3, p4 As Double, ilat, ilon As Integer, x0, y0, dsx, dsy As Single, pe As Double, dscale As Double
        Dim le As Integer
        Static tilecount As Integer = Nothing
        Dim a As String = ""
        Dim c As Integer = 0
        On Error Resume Next
        RangeKm = Math.Max(1, Math.Min(500, RangeKm))
        dscale = 0.03
        Select Case Qual
            Case 6
                pe = 4000
            Case 5
                pe = 2000
            Case 4
                pe = 1000
            Case 3
                pe = 800
            Case 2
                pe = 600
            Case 1
                pe = 400
            Case Else
                pe = 200
        End Select
        MapSizeKm = RangeKm * 2
        le = Math.Max(200, Math.Min(pe, (RangeKm / dscale) * 2))
        ' ReDim clears all three grids, so cells no tile reaches keep height 0, class 0 and signal
        ' 0.
        ReDim Sol(le, le), Clutter(le, le), Signal(le, le)

        ' Local earth radius in km from the WGS-84 ellipse at this latitude, about 6378 at the
        ' equator. At that radius, a 50 km range spans about 0.449 degrees of latitude each way,
        ' widened in longitude by 1/cos(latitude).
        Dim pr As Double = 0.001 / Math.Sqrt((Math.Cos(lat * DGR) / ra) ^ 2 + (Math.Sin(lat * DGR) / rb) ^ 2)
        p4 = RangeKm / pr / DGR
        p3 = p4 / Math.Cos(lat * DGR)
        latmin = lat - p4 : latmax = lat + p4 : lonmin = lon - p3 : lonmax = lon + p3
        ' Tile samples per grid cell at 1200 samples per degree: the box spans 2·p4 degrees over
        ' le cells, which gives p4·2400/le.
        dsy = CSng(p4 * 2400 / le)
        dsx = CSng(p3 * 2400 / le)

        For ilat = Math.Max(-90, Int(latmin)) To Math.Min(89, Int(latmax))
            For ilon = Int(lonmin) To Int(lonmax)
                c = c + 1
                If Tiles Then
                    a += TileName(ilat, ilon) + vbCrLf 'Extract tilenames for download
                Else
                    Form1.ProgressBar1.Value = mper + c / tilecount * mper
                    Form1.Refresh()
                    Application.DoEvents()
                    If ProcessState = 0 Then Exit For
                    ' Grid position of the tile's north-west corner, in cells; it is negative when
                    ' the tile starts outside the box.
                    x0 = CSng(Int(((ilon - lonmin) / p3) * le / 2))
                    y0 = CSng(Int(((latmax - ilat - 1) / p4) * le / 2))
                    GetSrtmLcv(ilat, ilon, x0, y0, dsx, dsy) 'Extract srtm and Lcv data
                End If
            Next
            If ProcessState = 0 Then Exit For
        Next
        tilecount = c
        Return a
    End Function

    ''' <summary>
    ''' Finds the great-circle distance and both azimuths between two sites. With Tiles set, it
    ''' lists the integer-degree tiles along the path; otherwise it fills pfl, pflct, hmin and hmax
    ''' with samples along the path.
    ''' </summary>
    Private Function GAC(ByVal lat1 As Double, ByVal lon1 As Double, ByVal lat2 As Double, ByVal lon2 As Double, Optional ByVal Tiles As Boolean = False) As String
        'Calculate geodesic distance between two sites
        'Returns distance and azimuths between sites
        Dim r1, r2, br, cd As Double, ta As Double, ang2 As Double, tb As Double, tc As Double, tn As Double, tz As Double
        Dim xab As Double, yab As Double, zab As Double, xac As Double, yac As Double, zac As Double, Zpa As Double, Zpb As Double
        Dim i As Integer, h As Double, h1 As Integer, k As Integer, m As Integer
        Dim a As String = ""
        On Error Resume Next
        Distance = 0
        ' Central angle from the haversine formula; exactly antipodal points are skipped and leave
        ' cd at 0, so no profile is built.
        If lat1 + lat2 <> 0 Or Math.Abs(lon1 - lon2) <> 180 Then cd = 2 * Math.Asin(Math.Sqrt(Math.Pow(Math.Sin((lat1 - lat2) * DGR / 2), 2) + Math.Cos(lat1 * DGR) * Math.Cos(lat2 * DGR) * Math.Pow(Math.Sin((lon1 - lon2) * DGR / 2), 2)))
        If cd > 0 Then 'Prepare to extract the ground profile and errors
            If Not Tiles Then
                ' Points the static tile caches at other tiles, so the next lookups reload from
                ' disk and see tiles downloaded meanwhile.
                Elevation(90, 0) 'Preload data
                LandCover(0, 0)
            End If
            ' Local radii of the WGS-84 ellipse at each end; their mean times the central angle
            ' gives Distance in meters.
            r1 = 1 / Math.Sqrt((Math.Cos(lat1 * DGR) / ra) ^ 2 + (Math.Sin(lat1 * DGR) / rb) ^ 2)
            r2 = 1 / Math.Sqrt((Math.Cos(lat2 * DGR) / ra) ^ 2 + (Math.Sin(lat2 * DGR) / rb) ^ 2)
            Distance = (r1 + r2) / 2 * cd 'Average radius * path angle
            ' Calculate parameters for great circle paths
            br = 1 / Math.Sin(cd)
            xab = Math.Cos(lat1 * DGR) * Math.Cos(lon1 * DGR) ' Cartesian equivalent
            xac = Math.Cos(lat2 * DGR) * Math.Cos(lon2 * DGR) '  of the latitude,
            yab = Math.Cos(lat1 * DGR) * Math.Sin(lon1 * DGR) '  longitude coordinates (at the end of the
            yac = Math.Cos(lat2 * DGR) * Math.Sin(lon2 * DGR)  ' path profile) of points A and B
            zab = Math.Sin(lat1 * DGR)
            zac = Math.Sin(lat2 * DGR)
            Zpa = (90 - lat2) * DGR
            Zpb = (90 - lat1) * DGR
            'Calculate azimuth (in degrees) of path from point A to point B
            az1 = Math.Atan2(Math.Sin(Zpa) / Math.Sin(cd) * Math.Sin((lon2 - lon1) * DGR), (Math.Cos(Zpa) - Math.Cos(Zpb) * Math.Cos(cd)) / Math.Sin(Zpb) / Math.Sin(cd)) / DGR
            'Calculate azimuth (in degrees) of path from point B to point A
            az2 = -Math.Atan2(Math.Sin(Zpb) / Math.Sin(cd) * Math.Sin((lon2 - lon1) * DGR), (Math.Cos(Zpb) - Math.Cos(Zpa) * Math.Cos(cd)) / Math.Sin(Zpa) / Math.Sin(cd)) / DGR
            While az1 < 0
                az1 = az1 + 360
            End While
            While az2 < 0
                az2 = az2 + 360
            End While
            While az1 >= 360
                az1 = az1 - 360
            End While
            While az2 >= 360
                az2 = az2 - 360
            End While
            ' Uses about one point per 10 m, between 3 and 1999 points; for example, 5 km gives
            ' 500 points and 100 km gives 1999 points about 50 m apart.
            h1 = Math.Max(3, Math.Min(1999, Distance / 10))
            ReDim pfl(h1 + 5), Sig(h1 + 5), pflct(h1 + 5)
            pfl(1) = h1  'Profile point count
            pfl(2) = Distance / h1 'Profile point interval (in meters)

            hmin = 100000
            hmax = -5000
            For i = 0 To h1 'Done every point
                h = i / h1 'Path progress ratio
                ' Sine weights place point h on the arc between the two unit vectors, keeping it
                ' on the great circle: h = 0 gives site 1 and h = 1 gives site 2.
                ta = Math.Sin((1 - h) * cd) * br
                tb = Math.Sin(h * cd) * br
                tc = ta * xab + tb * xac
                tn = ta * yab + tb * yac
                tz = ta * zab + tb * zac
                ang2 = Math.Atan2(tz, Math.Sqrt(Math.Pow(tc, 2) + Math.Pow(tn, 2))) / DGR  'Lat calc
                tc = Math.Atan2(tn, tc) / DGR ' Lon calc
                If Tiles Then
                    ang2 = Int(ang2)
                    tc = Int(tc)
                    ' A name is added only when the integer degree changes, so consecutive samples
                    ' in one tile give one entry.
                    If ang2 <> k Or tc <> m Then
                        k = ang2
                        m = tc
                        a += TileName(k, m) + vbCrLf
                    End If
                Else
                    ta = Elevation(ang2, tc) 'Get elevation
                    pfl(i + 3) = ta
                    If UseLandcover Then pflct(i + 3) = LandCover(ang2, tc) 'Get Landcover
                    If ta > -1000 Then
                        If ta < hmin Then hmin = ta
                        If ta > hmax Then hmax = ta
                    End If
                    Form1.ProgressBar1.Value = mper + (h * mper)
                    Form1.ProgressBar1.Refresh()
                End If
                Application.DoEvents()
                If ProcessState = 0 Then Exit For
            Next

            If Tiles Then
                GAC = a
            Else

                ' When no valid height was read, the range collapses to 0; voids below -1000 are
                ' then replaced by the lowest valid height.
                If hmin > hmax Then
                    hmin = 0
                    hmax = 0
                End If
                For i = 0 To pfl(1)
                    If pfl(3 + i) < -1000.0! Then pfl(3 + i) = hmin
                Next
            End If
        End If
    End Function

    ''' <summary>
    ''' Encodes an image as a PNG data URI wrapped in single quotes, ready to drop into a script or
    ''' an attribute value.
    ''' </summary>
    Public Function ImageToBase64String(ByVal image As Image)
        'Convert image to base64 string
        On Error Resume Next
        Using m As New IO.MemoryStream
            image.Save(m, System.Drawing.Imaging.ImageFormat.Png)
            ImageToBase64String = "'data:image/PNG;base64," + Convert.ToBase64String(m.ToArray) + "'"
            m.Close()
        End Using
    End Function

    ''' <summary>
    ''' Turns the last comma into a period so Val, which reads only '.', can parse decimal-comma
    ''' text; for example, '45,25' becomes '45.25'.
    ''' </summary>
    Public Function CleanComma(ByVal num As String) As String
        Dim i As Integer
        On Error Resume Next
        For i = Len(num) To 1 Step -1
            If Mid(num, i, 1) = "," Then
                Mid(num, i, 1) = "."
                Exit For
            End If
        Next
        CleanComma = num
    End Function
    ''' <summary>
    ''' Keeps only ASCII digits and letters; for example, 'RM 12-b' becomes 'RM12b'.
    ''' </summary>
    Private Function CleanFilename(ByVal f As String) As String
        On Error Resume Next
        Dim i As Integer, t As String, c As String
        t = ""
        For i = 1 To Len(f)
            c = Mid(f, i, 1)
            If (c >= "0" And c <= "9") Or (LCase(c) >= "a" And LCase(c) <= "z") Then
                t = t + c
            End If
        Next
        CleanFilename = t
    End Function
    ''' <summary>
    ''' Replaces each double quote, apostrophe, pipe, caret or semicolon with '!', one for one, so
    ''' the text length stays the same.
    ''' </summary>
    Public Function CleanQuote(ByVal t As String) As String
        Dim i As Integer, r As String = "", c As String
        On Error Resume Next
        For i = 1 To Len(t)
            c = Mid(t, i, 1)
            If c = Chr(34) Or c = "'" Or c = "|" Or c = "^" Or c = ";" Then
                r = r + "!"
            Else
                r = r + c
            End If
        Next
        CleanQuote = r
    End Function

    ''' <summary>
    ''' Returns a download base address. s picks a mirror, 4 and 5 give an empty address, and s = 0
    ''' or omitted picks 1 to 3 at random, seeded with the seconds since midnight.
    ''' </summary>
    Public Function InitDownSite(Optional ByVal s As Integer = Nothing)
        On Error Resume Next
        Randomize(DateDiff(DateInterval.Second, Today, Now))
        If s = Nothing Then s = Int(Rnd() * 3) + 1
        Select Case s
            Case 5
                InitDownSite = ""
            Case 4
                InitDownSite = ""
            Case 3
                InitDownSite = "http://mirror3.example"
            Case 2
                InitDownSite = "http://mirror2.example/geodata"
            Case Else
                InitDownSite = "http://mirror1.example"
        End Select
    End Function
    ''' <summary>
    ''' Makes sure a tile exists locally and returns its expected path. It returns an empty string
    ''' when cancelled or when a download leaves no file. type 0 is landcover (.lcv), 1 srtm3, 2
    ''' srtm1, and 3 the ninth-of-a-degree srtm (.hgt). Any file starting with the tile name counts
    ''' as present, either in the folder or in a subfolder named by the tile's first three
    ''' characters. With DownSite empty, nothing is fetched and the expected path is still returned.
    ''' </summary>
    Public Function GetTile(ByVal tile As String, ByVal type As Integer) As String
        Dim url As String = "", found As Boolean = False
        Dim ext As String
        On Error Resume Next
        DownloadedDir = ""
        DownloadedTile = ""
        If ProcessState > 0 Then
            If type > 0 Then
                DownloadedDir = SrtmPath
                ext = ".hgt"
            Else
                DownloadedDir = LcvPath
                ext = ".lcv"
            End If
            ' Landcover uses the elevation folder when its own folder is not set.
            If Trim(DownloadedDir) = "" Then DownloadedDir = SrtmPath
            If DownloadedDir <> "" Then
                If Right(DownloadedDir, 1) <> PdS Then DownloadedDir = DownloadedDir + PdS
                If IO.Directory.Exists(DownloadedDir) = False Then
                    ' Only folders inside the application folder are created.
                    If LCase(Left(DownloadedDir, Len(Application.StartupPath))) = LCase(Application.StartupPath) Then
                        'Create directory if unavailable
                        IO.Directory.CreateDirectory(DownloadedDir)
                    End If
                End If
                If IO.Directory.Exists(DownloadedDir) Then
                    found = Dir(DownloadedDir + tile + "*" + ext) <> ""
                    If Not found Then
                        If IO.Directory.Exists(DownloadedDir + Left(tile, 3) + PdS) Then
                            found = Dir(DownloadedDir + Left(tile, 3) + PdS + tile + "*" + ext) <> ""
                        End If
                    End If
                End If
                tile = tile + ext
                Select Case type
                    Case 3 'srtm third
                        url = "/srtmthird/"
                    Case 2
                        url = "/srtm1/"  'New srtm1 (from nasa)
                    Case 1
                        url = "/srtm3/"
                    Case Else
                        url = "/landcover/"
                End Select
                url = DownSite + url + tile + ".zip"
            End If
            DownloadedTile = DownloadedDir + tile
            If Not found And DownSite <> "" Then
                ' ProcessState 2 marks the pending download; the completion handler resets it to
                ' 1, and a cancel sets it to 0. The loop keeps the UI responsive until either
                ' happens.
                ProcessState = 2
                Form1.Label2.Text = url
                Form1.ProgressBar2.Value = 0
                Form1.ProgressBar2.Visible = True
                Form1.Label2.Visible = True
                ' Each download goes into a randomly named zip in the temp folder.
                DownloadedFile = IO.Path.GetTempPath() + "Tile_" + Hex(Rnd() * 100000) + ".zip"
                DownloadFile(url, client) 'Get tile from HTTP server
                While ProcessState > 1
                    Application.DoEvents()
                End While
                If ProcessState = 0 Then
                    If DownloadedTile <> "" Then
                        ' On cancel, the transfer is aborted and no path is returned.
                        client.CancelAsync()
                        DownloadedTile = ""
                    End If
                Else
                    If IO.File.Exists(DownloadedTile) = False Then DownloadedTile = ""
                End If
            End If
        End If
        Return DownloadedTile
    End Function
    ''' <summary>
    ''' Resamples one integer-degree tile into the part of Sol and Clutter it covers. px and py give
    ''' the tile's north-west corner in grid cells; dscx and dscy give samples per cell at 1200 per
    ''' degree, tripled for a 3601-sample tile. Heights blend four samples bilinearly and skip voids
    ''' below -1000, and landcover takes the sample under each cell. Tile rows count southward and
    ''' are flipped by sj - jmap, so the grid row grows northward.
    ''' </summary>
    Private Sub GetSrtmLcv(ByVal lat As Integer, ByVal lon As Integer, ByVal px As Double, ByVal py As Double, ByVal dscx As Double, ByVal dscy As Double)
        On Error Resume Next
        Dim a1, a2, b1, b2, x, y, w As Long, b As Double, c As Double
        Dim imap, jmap As Long, rowlen As Long, xmax As Long, ymax As Long
        Dim si As Double = UBound(Sol)
        Dim sj As Double = UBound(Sol, 2)
        While lon < -180
            lon += 360
        End While
        While lon >= 180
            lon -= 360
        End While
        Dim slon1 As Double, slat1 As Double
        Dim tile As String = TileName(lat, lon)
        Dim lcvfile As String = LcvPath + PdS + tile + ".lcv"
        Dim lcvsub As String = LcvPath + PdS + Left(tile, 3) + PdS + tile + ".lcv"
        Dim hgtsub As String = SrtmPath + PdS + Left(tile, 3) + PdS + tile + ".hgt"
        Dim hgtfile As String = SrtmPath + PdS + tile + ".hgt"
        If System.IO.File.Exists(hgtsub) Then hgtfile = hgtsub Else If Not System.IO.File.Exists(hgtfile) Then hgtfile = ""
        If UseLandcover Then
            If System.IO.File.Exists(lcvsub) Then lcvfile = lcvsub Else If Not System.IO.File.Exists(lcvfile) Then lcvfile = ""
        Else
            lcvfile = ""
        End If
        Dim tilesize As Long, tiledata() As Byte
        If hgtfile <> "" Then
            tilesize = FileLen(hgtfile)
            ' 3601 × 3601 samples take 7202 bytes per row, and the 1201 layout takes 2402; smaller
            ' files are skipped.
            If tilesize > 25000000 Then
                slon1 = dscx * 3 : slat1 = dscy * 3 : rowlen = 7202 : xmax = 3600 : ymax = 3600
            ElseIf tilesize > 2500000 Then
                slon1 = dscx : slat1 = dscy : rowlen = 2402 : xmax = 1200 : ymax = 1200
            Else
                rowlen = 0
            End If
            If rowlen > 0 Then
                tiledata = System.IO.File.ReadAllBytes(hgtfile)
                jmap = Math.Max(0, py)
                Do
                    b = (jmap - py) * slat1
                    y = Int(b) : b = b - y
                    imap = Math.Max(0, px)
                    If y >= 0 And y < ymax Then
                        Do
                            c = (imap - px) * slon1
                            x = Int(c) : c = c - x
                            If x >= 0 And x < xmax Then
                                w = x * 2 + y * rowlen
                                a1 = tiledata(w) * 256 + tiledata(w + 1)
                                If tiledata(w) > 127 Then a1 = a1 - 65536
                                w = w + 2
                                a2 = tiledata(w) * 256 + tiledata(w + 1)
                                If tiledata(w) > 127 Then a2 = a2 - 65536
                                w = w + rowlen - 2
                                b1 = tiledata(w) * 256 + tiledata(w + 1)
                                If tiledata(w) > 127 Then b1 = b1 - 65536
                                w = w + 2
                                b2 = tiledata(w) * 256 + tiledata(w + 1)
                                If tiledata(w) > 127 Then b2 = b2 - 65536
                                If a1 > -1000 And a2 > -1000 And b1 > -1000 And b2 > -1000 Then
                                    Sol(imap, sj - jmap) = CInt(
                                        (((a1 * (1 - c)) + (a2 * c)) * (1 - b)) +
                                        (((b1 * (1 - c)) + (b2 * c)) * b))
                                End If
                            End If
                            ' The inner loop ends after the grid's last column or once the sample
                            ' column passes the tile edge; the outer loop does the same for rows.
                            imap = imap + 1
                        Loop Until imap > si Or x > xmax
                    End If
                    jmap = jmap + 1
                    Application.DoEvents()
                    If ProcessState = 0 Then Exit Sub
                Loop Until jmap > sj Or y > ymax
            End If
        End If
        If lcvfile <> "" Then
            tilesize = FileLen(lcvfile)
            ' Landcover sides by file size are 3601, 121, 361 or 1201 samples, scaling the step by
            ' 3, 0.1, 0.3 or 1.
            If tilesize > 3000000 Then
                slon1 = dscx * 3 : slat1 = dscy * 3 : rowlen = 3601 : xmax = 3600 : ymax = 3600
            ElseIf tilesize < 20000 Then
                slon1 = dscx * 0.1 : slat1 = dscy * 0.1 : rowlen = 121 : xmax = 120 : ymax = 120
            ElseIf tilesize < 300000 Then
                slon1 = dscx * 0.3 : slat1 = dscy * 0.3 : rowlen = 361 : xmax = 360 : ymax = 360
            Else
                slon1 = dscx : slat1 = dscy : rowlen = 1201 : xmax = 1200 : ymax = 1200
            End If
            tiledata = System.IO.File.ReadAllBytes(lcvfile)
            jmap = Math.Max(0, py)
            Do
                b = (jmap - py) * slat1
                y = Int(b) : b = b - y
                imap = Math.Max(0, px)
                If y >= 0 And y < ymax Then
                    Do
                        c = (imap - px) * slon1
                        x = Int(c) : c = c - x
                        If x >= 0 And x < xmax Then
                            w = x + y * rowlen
                            Clutter(imap, sj - jmap) = tiledata(w)
                        End If
                        imap = imap + 1
                    Loop Until imap > si Or x > xmax
                End If
                jmap = jmap + 1
                Application.DoEvents()
                If ProcessState = 0 Then Exit Sub
            Loop Until jmap > sj Or y > ymax
        End If
    End Sub

    ''' <summary>
    ''' Shades the terrain grid in semi-transparent grey: 150 plus the rise from the western
    ''' neighbour times 500/MapSizeKm, clamped to 0..255. For example, on a 100 km map a 10 m rise
    ''' gives 200. Rows are flipped so north is at the top, the bar runs from 90% to 95%, and a
    ''' cancel returns an empty string.
    ''' </summary>
    Private Function MapImage(Optional ByVal file As String = "") As String
        Dim w, h, i, j As Integer
        Dim c2 As Single, c1 As Single, g As Single, k As Single
        Dim obm As Bitmap, y As Integer
        Dim a As String = ""
        On Error Resume Next
        k = 500 / MapSizeKm
        w = UBound(Sol)
        h = UBound(Sol, 2)
        obm = New Bitmap(w + 1, h + 1)
        For j = 0 To h
            y = h - j
            c1 = CSng(Sol(0, y))
            For i = 0 To w
                c2 = CSng(Sol(i, y))
                g = Math.Max(0, Math.Min(255, 150 + ((c2 - c1) * k)))
                obm.SetPixel(i, j, Color.FromArgb(128, g, g, g))
                c1 = c2
            Next
            If j Mod 10 = 0 Then
                Application.DoEvents()
                If ProcessState = 0 Then Exit For
                Form1.ProgressBar1.Value = 90 + (j / h * 5)
            End If
        Next
        If ProcessState > 0 Then
            If file <> "" Then
                obm.Save(file, System.Drawing.Imaging.ImageFormat.Png)
                a = Chr(34) + System.IO.Path.GetFileName(file) + Chr(34)
            Else
                a = ImageToBase64String(obm)
            End If
        End If
        obm.Dispose()
        Return a
    End Function

    ''' <summary>
    ''' Draws each cell in its landcover class color, leaving codes 16 and above transparent. Rows
    ''' are flipped as in MapImage, and the bar runs from 95% to 100%.
    ''' </summary>
    Function LandImage(Optional ByVal file As String = "") As String
        Dim w, h, i, j As Integer
        Dim b As Byte
        Dim obm As Bitmap, y As Integer
        Dim a As String = ""
        On Error Resume Next
        w = UBound(Clutter)
        h = UBound(Clutter, 2)
        obm = New Bitmap(w + 1, h + 1)
        For j = 0 To h
            y = h - j
            For i = 0 To w
                b = Clutter(i, y)
                If b < 16 Then obm.SetPixel(i, j, LandcoverColor(b))
            Next
            If j Mod 10 = 0 Then
                Application.DoEvents()
                If ProcessState = 0 Then Exit For
                Form1.ProgressBar1.Value = 95 + (j / h * 5)
            End If
        Next
        If ProcessState > 0 Then
            If file <> "" Then
                obm.Save(file, System.Drawing.Imaging.ImageFormat.Png)
                a = Chr(34) + System.IO.Path.GetFileName(file) + Chr(34)
            Else
                a = ImageToBase64String(obm)
            End If
        End If
        obm.Dispose()
        Return a
    End Function
    ''' <summary>
    ''' Draws level 2 cells in the weak color col1 and level 3 cells in the strong color col2;
    ''' levels 0 and 1 stay transparent. Rows are flipped so north is up, and the bar runs from 85%
    ''' to 90%.
    ''' </summary>
    Private Function CovImage(Optional ByVal file As String = "") As String
        Dim w, h, i, j As Integer
        Dim b As Byte, lc As Color = Color.FromArgb(0, 255, 255, 255), obm As Bitmap, y As Integer
        Dim a As String = ""
        On Error Resume Next
        w = UBound(Signal)
        h = UBound(Signal, 2)
        obm = New Bitmap(w + 1, h + 1)
        For j = 0 To h
            y = h - j
            For i = 0 To w
                b = Signal(i, y)
                If b > 1 Then
                    If b = 2 Then
                        obm.SetPixel(i, j, col1)
                    Else
                        obm.SetPixel(i, j, col2)
                    End If
                Else
                    obm.SetPixel(i, j, lc)
                End If
            Next
            If j Mod 10 = 0 Then
                Application.DoEvents()
                If ProcessState = 0 Then Exit For
                Form1.ProgressBar1.Value = 85 + (j / h * 5)
            End If
        Next
        If ProcessState > 0 Then
            If file <> "" Then
                obm.Save(file, System.Drawing.Imaging.ImageFormat.Png)
                a = Chr(34) + System.IO.Path.GetFileName(file) + Chr(34)
            Else
                a = ImageToBase64String(obm)
            End If
        End If
        obm.Dispose()
        Return a
    End Function


    ''' <summary>
    ''' Starts an asynchronous download into DownloadedFile with the shared client. Handlers are
    ''' removed before being added, so repeated calls leave one of each attached; removing a handler
    ''' that is not attached does nothing.
    ''' </summary>
    Private Sub DownloadFile(ByVal source As String, ByRef client As WebClient) 'Download tile from web server 
        On Error Resume Next
        RemoveHandler client.DownloadProgressChanged, AddressOf client_ProgressChanged
        RemoveHandler client.DownloadFileCompleted, AddressOf client_DownloadCompleted
        AddHandler client.DownloadProgressChanged, AddressOf client_ProgressChanged
        AddHandler client.DownloadFileCompleted, AddressOf client_DownloadCompleted
        client.DownloadFileAsync(New Uri(source), Module1.DownloadedFile)
    End Sub

    ''' <summary>
    ''' Shows progress in 5% steps; for example, 43% received gives CInt(8.6)·5 = 45.
    ''' </summary>
    Private Sub client_ProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)
        On Error Resume Next
        Dim bytesIn As Double = e.BytesReceived
        Dim totalBytes As Double = e.TotalBytesToReceive
        Form1.ProgressBar2.Value = CInt(bytesIn / totalBytes * 20) * 5
    End Sub

    ''' <summary>
    ''' Unpacks the zip unless the transfer was cancelled or the file is 200 bytes or smaller, then
    ''' deletes the file. It changes ProcessState from 2 to 1 so GetTile's wait ends, leaving a 0
    ''' set by a cancel unchanged.
    ''' </summary>
    Private Sub client_DownloadCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        On Error Resume Next
        If Not e.Cancelled Then
            Form1.ProgressBar2.Value = 100
            Application.DoEvents()
            If IO.File.Exists(Module1.DownloadedFile) Then
                If FileLen(Module1.DownloadedFile) > 200 Then
                    Decompress(Module1.DownloadedFile, Module1.DownloadedDir) 'Decompress downloaded file
                End If
            End If
        End If
        If IO.File.Exists(Module1.DownloadedFile) Then Kill(Module1.DownloadedFile)
        If ProcessState = 2 Then ProcessState = 1
    End Sub

    ''' <summary>
    ''' Unpacks with ExtractArchive; when that writes nothing, the Windows shell copies the zip
    ''' content into des, using flag 4 (no progress window) plus 16 (yes to all).
    ''' </summary>
    Private Sub Decompress(ByVal source As String, ByVal des As String)
        Dim ok As Boolean = False
        On Error Resume Next
        ok = ExtractArchive(source, des)
        If Not ok Then
            Dim sa As New Shell32.Shell
            Dim sd As Shell32.Folder, ss As Shell32.Folder
            sd = sa.NameSpace(des)
            ss = sa.NameSpace(source)
            Dim files As Shell32.FolderItems = ss.Items
            sd.CopyHere(files, 20)
        End If
    End Sub

    ''' <summary>
    ''' Parses text with Val after the comma fix. Val ignores the locale and stops at the first
    ''' character it cannot read, so empty or non-numeric text gives 0.
    ''' </summary>
    Public Function ToNumber(ByVal v As String) As Double
        On Error Resume Next
        Return Val(CleanComma(v))
    End Function

    ''' <summary>
    ''' Returns the elevation angle in degrees from the antenna at one end of the profile toward the
    ''' antenna at point n (default: the last point); invdir measures from the far end instead. The
    ''' triangle of earth centre and both antenna tops, with radius 6367444.657 m and central angle
    ''' n·spacing/radius, gives their distance by the law of cosines and the angle at the site.
    ''' Subtracting 90 turns that angle into one above the local horizontal; equal heights 50 km
    ''' apart give about -0.225 degrees.
    ''' </summary>
    Private Function GetPflTilt(ByRef pfl() As Double, ByVal invdir As Boolean, Optional ByVal n As Integer = Nothing) As Double
        ' Given an array of terrain heights (pfl()),
        ' with Length = n, Returns the tilt between 1st and nth point of a profile (in degrees).
        Dim dfm, xms, zms, xd As Double
        On Error Resume Next
        If n = 0 Then n = pfl(1)
        dfm = n * pfl(2) / 6367444.657
        xms = 6367444.657 + pfl(3) + lrp.HeightGain1 ' Initialize variables
        zms = 6367444.657 + pfl(n + 3) + lrp.HeightGain2
        ' Reverse direction if invdir is true
        If invdir Then
            xd = xms
            xms = zms
            zms = xd
        End If
        xd = Math.Sqrt(xms * xms + zms * zms - 2 * xms * zms * Math.Cos(dfm))
        ' Result
        Return Math.Atan2(Math.Sin(dfm) / xd * zms, (xms * xms + xd * xd - zms * zms) / 2 / xms / xd) / DGR - 90
    End Function
    ''' <summary>
    ''' Returns the five built-in pattern names followed by the base name of every .ant file in the
    ''' antenna folder, separated by '|'.
    ''' </summary>
    Public Function AntennaList() As String
        Dim antlist As String = "Omni|Cardio|Corner|Ellipse|Yagi"
        Dim nfa As String = Application.StartupPath + Module1.PdS + "antenna"
        On Error Resume Next
        If IO.Directory.Exists(nfa) Then
            nfa = Dir(nfa + PdS + "*.ant")
            While nfa <> ""
                antlist = antlist + "|" + Left(nfa, Len(nfa) - 4)
                nfa = Dir()
            End While
        End If
        Return antlist
    End Function
    ''' <summary>
    ''' Rotates the beam direction into the antenna's frame to get a relative azimuth and elevation,
    ''' then blends the two patterns. On the horizon it returns the horizontal pattern at that
    ''' azimuth, and straight up it returns the vertical value at 0. In between, the horizontal term
    ''' fades linearly with elevation, while the vertical values at 90 - elevation (front) and 270 +
    ''' elevation (back) take over. The result is rounded to 0.01 dB.
    ''' </summary>
    Private Function AntGain(ByVal BeamAzt As Single, ByVal AntAzt As Single, Optional ByVal BeamElv As Single = Nothing, Optional ByVal AntElv As Single = Nothing) As Single
        ' RETURNs the gain with regard to an isotropic radiator of an antenna, given the direction to a
        ' point (specified by the Beam arguments) and the direction of maximum radiation of the antenna (as
        ' Specified by the antenna arguments), by selecting the top or bottom of the radiation envelope.
        ' This FUNCTION incorporates automatic elevation pattern selection.
        ' All arguments are in degrees.
        Static cop, sip, sinl, cot, sir, ocy, ocz, cor As Double
        Static aamax, aemax As Single
        Static cached As Boolean
        Dim czen, elvr, yz, yx, xb, xh, xa, temp, relelv, relazt, Azt, sjh, sjl As Double
        On Error Resume Next
        If Not cached Or AntAzt <> aamax Or AntElv <> aemax Then
            aamax = AntAzt
            aemax = AntElv
            cached = True 'Since AntGain can be slow when called by the Longley-Rice routines, we
            'avoid recomputing this data unless the antenna pointing angles are changed
            czen = (90 - AntAzt) * DGR
            elvr = AntElv * DGR
            cop = Math.Cos(czen)
            sip = Math.Sin(czen)
            sinl = -Math.Cos(elvr) * Math.Sin(czen)
            cot = Math.Cos(elvr) * Math.Cos(czen)
            sir = Math.Sin(elvr)
            ocy = Math.Sin(elvr) * Math.Sin(czen)
            ocz = -Math.Sin(elvr) * Math.Cos(czen)
            cor = Math.Cos(elvr)
        End If

        czen = (90 - BeamAzt) * DGR
        elvr = BeamElv * DGR
        yz = -Math.Sin(czen) * Math.Cos(elvr)
        yx = Math.Cos(czen) * Math.Cos(elvr)
        xb = Math.Sin(elvr)
        xh = cop * yz + sip * yx
        xa = sinl * yz + cot * yx + sir * xb
        temp = ocy * yz + ocz * yx + cor * xb
        relazt = Math.Round(90 - Math.Atan2(xa, xh) / DGR, 1)
        relelv = Math.Round(Math.Atan2(temp, Math.Sqrt(xh * xh + xa * xa)) / DGR, 1)
        While relazt < 0
            relazt = relazt + 360
        End While
        While relazt >= 360
            relazt = relazt - 360
        End While
        If relelv > 180 Then relelv = relelv - 360
        If relelv = 90 Then
            AntGain = CSng(AntGV(0))
        Else
            ' Front and back weights: azimuth 0 uses only the front half of the vertical pattern
            ' and 180 only the back half; for example, 45 gives 0.75 and 0.25.
            If relazt > 180 Then Azt = 360 - relazt Else Azt = relazt
            sjh = Azt / 180
            sjl = 1 - sjh
            ' At elevation 0 the vertical terms cancel, leaving exactly AntGH(relazt); at ±90 only
            ' the vertical terms remain.
            AntGain = CSng((AntGH(relazt) - AntGV(90) * sjl - AntGV(270) * sjh) * (1 - Math.Abs(relelv) / 90))
            AntGain = CSng(AntGain + AntGV(90 - relelv) * sjl + AntGV(270 + relelv) * sjh)
        End If
        AntGain = Math.Round(AntGain, 2)
    End Function
    ''' <summary>
    ''' Linear interpolation between whole degrees; for example, 10.25 gives 0.75 of entry 10 plus
    ''' 0.25 of entry 11.
    ''' </summary>
    Private Function AntGH(ByVal an As Double) As Double
        Dim p As Integer, q As Double
        On Error Resume Next 'Return Interpolated value of horizontal pattern for azimuth of an
        p = Int(an)
        q = an - p
        AntGH = AntGainH(p) * (1 - q) + AntGainH(p + 1) * q
    End Function

    ''' <summary>
    ''' Same interpolation over the vertical pattern, where 0 is straight up and 90 is the horizon
    ''' in front.
    ''' </summary>
    Private Function AntGV(ByVal el As Double) As Double
        Dim p As Integer, q As Double
        On Error Resume Next 'Return Interpolated value of vertical pattern elevation of el
        p = Int(el)
        q = el - p
        AntGV = AntGainV(p) * (1 - q) + AntGainV(p + 1) * q
    End Function

    ''' <summary>
    ''' Fills the pattern tables from a built-in name or an .ant file in the antenna folder; 'omni'
    ''' and unknown names leave every gain at 0 dB. The text holds 360 horizontal values, then
    ''' vertical values for 0 to 180 degrees, then optionally 181 to 359. Any missing entry in that
    ''' last part mirrors the value at 360 minus its angle. Values are clamped to ±100 dB, and plain
    ''' LF splitting is used when CRLF gives fewer than 301 lines.
    ''' </summary>
    Private Sub LoadAnt(ByVal ant As String)
        Dim fa As String = ""
        Dim t() As String, c As Integer, d As Integer
        On Error Resume Next
        ReDim AntGainH(360), AntGainV(360)
        ant = LCase(ant)
        Select Case ant
            Case "omni"
            Case "cardio"
                fa = My.Resources.cardio
            Case "corner"
                fa = My.Resources.corner
            Case "ellipse"
                fa = My.Resources.ellipse
            Case "yagi"
                fa = My.Resources.yagi
            Case Else
                If fa = "" Then
                    fa = Application.StartupPath + Module1.PdS + "antenna" + Module1.PdS + ant + ".ant"
                    If IO.File.Exists(fa) Then
                        fa = IO.File.ReadAllText(fa)
                    Else
                        fa = ""
                    End If
                End If
        End Select
        If fa <> "" Then
            t = Split(fa, vbCrLf)
            If UBound(t) < 300 Then t = Split(fa, vbLf)
            For c = 0 To 359
                If c <= UBound(t) Then AntGainH(c) = Math.Max(-100, Math.Min(100, ToNumber(t(c))))
            Next
            For c = 0 To 180
                If c <= UBound(t) Then AntGainV(c) = Math.Max(-100, Math.Min(100, ToNumber(t(c + 360))))
            Next
            For c = 181 To 359
                AntGainV(c) = AntGainV(360 - c)
                d = c + 360
                If d <= UBound(t) Then
                    If t(d) <> "" Then AntGainV(c) = Math.Max(-100, Math.Min(100, ToNumber(t(d))))
                End If
            Next
            AntGainH(360) = AntGainH(0)
            AntGainV(360) = AntGainV(0)
        End If
    End Sub

    ''' <summary>
    ''' Renders text in the icon title font on a salmon background, sized to the measured text, and
    ''' returns it as a data URI; iconW and iconH keep the size for the caller.
    ''' </summary>
    Public Function ImageLabel(ByVal txt As String) As String
        Dim obm As New System.Drawing.Bitmap(200, 100)
        Dim oGr As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(obm)
        Dim lch As New System.Drawing.SolidBrush(Color.FromArgb(255, 0, 0, 0))
        Dim lcp As New Point
        iconW = oGr.MeasureString(txt, SystemFonts.IconTitleFont).Width
        iconH = oGr.MeasureString(txt, SystemFonts.IconTitleFont).Height
        oGr.Dispose()
        obm.Dispose()
        obm = New System.Drawing.Bitmap(iconW, iconH)
        oGr = System.Drawing.Graphics.FromImage(obm)
        oGr.Clear(Color.FromArgb(255, 190, 160))
        oGr.DrawString(txt, SystemFonts.IconTitleFont, lch, lcp)
        oGr.Dispose()
        lch.Dispose()
        ImageLabel = ImageToBase64String(obm)
        obm.Dispose()
    End Function

    ''' <summary>
    ''' Draws an 800 × 800 polar plot of the loaded pattern, or of ant when given, at the given
    ''' pointing. v false plots the horizontal pattern; v true plots the vertical one, reading the
    ''' angle as 90 minus elevation. Eleven rings run from the floor up to 0 dB, with angle ticks
    ''' every 10 degrees. Returns a quoted file name or a data URI, like the other image builders.
    ''' </summary>
    Public Function AntImage(ByVal ant As String, ByVal azt As Double, ByVal elv As Double, ByVal v As Boolean, Optional ByVal file As String = "") As String
        Dim mi As Double = 1000, ma As Double = -1000, g As Double
        Dim p, c0 As Integer, a0 As String = ""
        Dim pen1 As Pen = New Pen(Color.FromArgb(255, 0, 0, 0), 3)
        Dim pen2 As Pen = New Pen(Color.FromArgb(255, 128, 128, 128), 1)
        Dim txcol As New System.Drawing.SolidBrush(Color.FromArgb(255, 0, 0, 0))
        Dim fscol As New System.Drawing.SolidBrush(Color.FromArgb(128, 180, 130, 100))
        Dim ri, ra, pp, qq As Double
        Dim s As Single, p1 As Integer
        Dim p2, p3 As Double
        Dim tpts(359) As Point
        Dim lbl As String
        p1 = 400
        Dim obm As New System.Drawing.Bitmap(2 * p1, 2 * p1)
        obm.MakeTransparent()
        Dim oGr As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(obm)
        If ant <> "" Then LoadAnt(ant)
        tpts(0).X = p1
        tpts(0).Y = p1
        ri = 0.1 * p1
        ra = 0.05 * p1
        pp = 0.91 * p1
        qq = 0.95 * p1

        For c0 = 0 To 359
            s = c0 * DGR
            If v Then g = AntGain(0, azt, 90 - c0, elv) Else g = AntGain(c0, azt, , elv)
            If g > ma Then ma = g
            If g < mi Then mi = g
            If c0 Mod 10 = 0 Then
                p2 = Math.Sin(s)
                p3 = Math.Cos(s)
                If v Then
                    ' Vertical labels read as elevation: 90 at the top, 0 at the right, -90 at the
                    ' bottom and 180 at the left.
                    If c0 < 270 Then lbl = CStr(90 - c0) + "°" Else lbl = CStr(450 - c0) + "°"
                Else
                    lbl = CStr(c0) + "°"
                End If
                tpts(0).X = CInt(p1 + (p2 * ri))
                tpts(0).Y = CInt(p1 - (p3 * ri))
                tpts(1).X = CInt(p1 + (p2 * pp))
                tpts(1).Y = CInt(p1 - (p3 * pp))
                oGr.DrawLine(pen2, tpts(0), tpts(1))
                tpts(2).X = CInt(p1 + (p2 * qq) - (oGr.MeasureString(lbl, SystemFonts.IconTitleFont).Width / 2))
                tpts(2).Y = CInt(p1 - (p3 * qq) - (oGr.MeasureString(lbl, SystemFonts.IconTitleFont).Height / 2))
                oGr.DrawString(lbl, SystemFonts.IconTitleFont, txcol, tpts(2))
            End If
        Next
        ' The scale tops out at 0 dB, and the floor is the minimum rounded down to a multiple of
        ' 10; for example, -23.4 gives -30, so the rings sit 3 dB apart.
        ma = 0
        If mi >= ma Then mi = ma - 1
        g = Int(mi / 10)
        If mi - g > 0 Then g = g - 1
        mi = g * 10
        ra = p1 * 0.8
        For c0 = 1 To 11
            pp = (c0 - 1) / 10
            qq = ra * pp + ri
            For p = 0 To 359
                s = p * DGR
                tpts(p).X = CInt(p1 + (Math.Sin(s) * qq))
                tpts(p).Y = CInt(p1 - (Math.Cos(s) * qq))
            Next
            oGr.DrawPolygon(pen2, tpts)
            lbl = CStr(Math.Round(mi + (pp * (ma - mi)), 1)) + "dB"
            tpts(0).X = CInt(p1 - (oGr.MeasureString(lbl, SystemFonts.IconTitleFont).Width / 2))
            tpts(0).Y = CInt(p1 - qq - (oGr.MeasureString(lbl, SystemFonts.IconTitleFont).Height / 2))
            oGr.DrawString(lbl, SystemFonts.IconTitleFont, txcol, tpts(0))
        Next
        ' Pixels per dB. Each gain is drawn at (gain - floor)·ra plus the inner radius ri, so the
        ' floor falls on the innermost ring.
        ra = (p1 * 0.8) / (ma - mi)
        For p = 0 To 359
            If v Then g = (AntGain(0, azt, 90 - p, elv) - mi) * ra + ri Else g = (AntGain(p, azt, , elv) - mi) * ra + ri
            s = p * DGR
            tpts(p).X = CInt(p1 + (Math.Sin(s) * g))
            tpts(p).Y = CInt(p1 - (Math.Cos(s) * g))
        Next
        oGr.FillPolygon(fscol, tpts)
        oGr.DrawPolygon(pen1, tpts)
        oGr.Dispose()
        If file <> "" Then
            obm.Save(file, System.Drawing.Imaging.ImageFormat.Png)
            a0 = Chr(34) + System.IO.Path.GetFileName(file) + Chr(34)
        Else
            a0 = ImageToBase64String(obm)
        End If
        obm.Dispose()
        Return a0

    End Function
    ''' <summary>
    ''' Builds the HTML table for one column of the link page. Mode 1 or 2 lists site 1 or 2: name,
    ''' coordinates, elevation, the antenna height, type, azimuth and tilt slots, then azimuth and
    ''' elevation toward the other site. Mode 0 lists the path: distance in km, slots 36 to 50, and
    ''' the loss and budget figures from lrp. Rows alternate two grey backgrounds.
    ''' </summary>
    Private Function PathInfo(ByVal mode As Integer) As String
        Dim label() As String
        Dim data() As String
        Dim i As Integer
        Select Case mode
            Case 0 : i = 29
            Case Else : i = 9
        End Select
        ReDim label(i), data(i)
        If mode > 0 Then 'Tx1 or Tx2
            label(1) = Lanc(88)
            label(2) = Lanc(89)
            label(3) = Lanc(91)
            For c0 = 0 To 3
                label(c0 + 4) = Lanc(c0 + 100)
                If mode = 1 Then data(c0 + 4) = Parameters(c0 + 19) Else data(c0 + 4) = Parameters(c0 + 31)
            Next
            label(8) = Lanc(130)
            label(9) = Lanc(131)
        Else
            label(0) = Lanc(160)
            data(0) = Math.Round((Distance / 1000), 3)
            For c0 = 0 To 14
                label(c0 + 1) = Lanc(c0 + 104)
                data(c0 + 1) = Parameters(c0 + 36)
            Next
            ' Coded settings appear as localized text: polarization, climate, and the two-ray and
            ' landcover flags each index into Lanc.
            data(2) = Lanc(134 + Val(data(2)))
            data(7) = Lanc(135 + Val(data(7)))
            data(8) = Lanc(143 + Val(data(8)))
            data(9) = Lanc(143 + Val(data(9)))
            For c0 = 0 To 13
                label(c0 + 16) = Lanc(c0 + 161) 'Loss
            Next
            data(16) = Math.Round(lrp.fspace, 2)
            data(17) = Math.Round(lrp.aref, 2)
            data(18) = Math.Round(lrp.urban, 2)
            data(19) = Math.Round(lrp.forest, 2)
            ' Other losses are what remains of the total after free space, reference, urban and
            ' forest.
            data(20) = Math.Round(lrp.pathloss - lrp.fspace - lrp.aref - lrp.forest - lrp.urban, 2)
            data(21) = Math.Round(lrp.pathloss, 2)
            If lrp.WeatherFlag > 0 Then data(21) = data(21) + " (" + CStr(lrp.WeatherFlag) + ")" : label(21) = label(21) + " (!!!)"
            data(22) = Math.Round(SystemGain, 2)
            data(23) = Math.Round(RelAntGain1, 2)
            data(24) = Math.Round(RelAntGain2, 2)
            data(25) = Math.Round((RxMargin), 2)
            ' Received level in microvolts is the threshold times 10^(margin/20); for example, 1
            ' µV with a 20 dB margin gives 10.
            data(26) = Math.Round(Parameters(50) * 10 ^ (RxMargin / 20), 3)
            data(27) = Math.Round(TxPwrdBm, 2)
            data(28) = Math.Round(RxThrdBm, 2)
            data(29) = Math.Round(RxThrdBm + RxMargin, 2)
        End If
        Select Case mode
            Case 1
                label(0) = Parameters(16)
                data(0) = "(1)"
                data(1) = lat1
                data(2) = lon1
                data(3) = alt1
                data(8) = Math.Round(az1, 4)
                data(9) = Math.Round(el1, 4)
            Case 2
                label(0) = Parameters(28)
                data(0) = "(2)"
                data(1) = lat2
                data(2) = lon2
                data(3) = alt2
                data(8) = Math.Round(az2, 4)
                data(9) = Math.Round(el2, 4)
        End Select
        PathInfo = "<table>"
        For c0 = 0 To i
            PathInfo = PathInfo + "<tr bgcolor=" + Chr(34)
            If c0 Mod 2 = 0 Then
                PathInfo = PathInfo + "C0C0C0"
            Else
                PathInfo = PathInfo + "E0E0E0"
            End If
            PathInfo = PathInfo + Chr(34) + "><td>" + label(c0) + "</td><td align=""right"">" + data(c0) + "</td></tr>" + vbCrLf
        Next
        PathInfo = PathInfo + "</table>"
    End Function
    ''' <summary>
    ''' Extracts only the first entry of the zip into ExtractDir with SharpZipLib, copying 4096
    ''' bytes at a time. Returns True only when at least one block was written.
    ''' </summary>
    Public Function ExtractArchive(ByVal zipFilename As String, ByVal ExtractDir As String) As Boolean
        Dim sOut As IO.FileStream
        'Extract Archive here using #ziplib
        'We're going to extract from the top folder of the archive
        ExtractArchive = False
        On Error Resume Next
        Dim zis As New IC.ZipInputStream(New IO.FileStream(zipFilename, IO.FileMode.Open, IO.FileAccess.Read))
        If zis IsNot Nothing Then
            Dim de As IC.ZipEntry
            Dim nRead As Integer
            Dim Data(4096) As Byte
            de = zis.GetNextEntry()
            Dim baseDir As String = IO.Path.GetFullPath(ExtractDir)
            If Not baseDir.EndsWith(IO.Path.DirectorySeparatorChar.ToString) Then baseDir = baseDir + IO.Path.DirectorySeparatorChar
            Dim target As String = IO.Path.GetFullPath(ExtractDir + Module1.PdS + de.Name)
            ' GetFullPath resolves '..' parts, so an entry name that leads outside the folder
            ' fails this prefix test, and the archive is closed without writing.
            If Not target.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase) Then
                zis.Close()
                Exit Function
            End If
            sOut = New IO.FileStream(target, IO.FileMode.OpenOrCreate, IO.FileAccess.Write)
            If sOut IsNot Nothing Then
                nRead = zis.Read(Data, 0, 4096)
                Do While (nRead > 0)
                    sOut.Write(Data, 0, nRead)
                    nRead = zis.Read(Data, 0, 4096)
                    ExtractArchive = True
                Loop
                sOut.Close()
            End If
            zis.Close()
        End If
    End Function

    ''' <summary>
    ''' Checks a frequency in MHz against fixed band ranges. When the decrypted permission text
    ''' belongs to the stored user, tokens in it ('fm', 'dab', 'air', 'pu', 'cell', 'mw', 'all')
    ''' unlock more ranges. That text must hold exactly two tab-separated fields, user and tokens,
    ''' and each token is matched as a substring.
    ''' </summary>
    Public Function TestFx(ByVal fx As Double) As Boolean
        Dim u As String
        TestFx = False
        TestFx = fx >= 10 And fx <= 30
        TestFx = TestFx Or (fx >= 50 And fx <= 54)
        TestFx = TestFx Or (fx >= 70 And fx <= 70.5) '4m Amateur band
        TestFx = TestFx Or (fx >= 144 And fx <= 148) '2m Amateur band
        TestFx = TestFx Or (fx >= 222 And fx <= 225) '1.25 Amateur band
        TestFx = TestFx Or (fx >= 420 And fx <= 450) '70cm Amateur band
        TestFx = TestFx Or (fx >= 462.5625 And fx <= 462.7125) 'FRS
        TestFx = TestFx Or (fx >= 467.5625 And fx <= 467.7125) 'FRS
        TestFx = TestFx Or (fx >= 863 And fx <= 870) 'Europe IOT
        TestFx = TestFx Or (fx >= 902 And fx <= 928) 'NA cell IOT
        TestFx = TestFx Or (fx >= 1240 And fx <= 1300) '23cm amateur band
        TestFx = TestFx Or (fx >= 2300 And fx <= 2310)
        TestFx = TestFx Or (fx >= 3300 And fx <= 3500) '9 cm amateur band
        TestFx = TestFx Or (fx >= 5650 And fx <= 5725) '5cm amateur band
        TestFx = TestFx Or (fx >= 5825 And fx <= 5925) '5cm amateur band
        TestFx = TestFx Or (fx >= 10000 And fx <= 10500) '3cm amateur band
        TestFx = TestFx Or (fx >= 24000 And fx <= 250000) 'Invalid freq for groundwave
        u = LCase(Module1.Decrypt(GetRmSetting("freq", "")))
        If u <> "" Then
            Dim t() As String
            t = Split(u, vbTab)
            If t(0) = GetRmSetting("user", "") And UBound(t) = 1 Then
                u = t(1)
                If InStr(u, "fm") > 0 Then TestFx = TestFx Or (fx >= 88 And fx <= 108) 'fm
                If InStr(u, "dab") > 0 Then 'dab/hdtv
                    TestFx = TestFx Or (fx >= 172 And fx <= 240)
                    TestFx = TestFx Or (fx >= 1452 And fx <= 1492)
                End If
                If InStr(u, "air") > 0 Then
                    TestFx = TestFx Or (fx >= 108 And fx <= 137) 'VHF aircraft navigation and communication
                End If
                If InStr(u, "pu") > 0 Then 'pu_us
                    TestFx = TestFx Or (fx >= 30 And fx <= 88)
                    TestFx = TestFx Or (fx >= 130 And fx <= 175)
                    TestFx = TestFx Or (fx >= 420 And fx <= 480)
                    TestFx = TestFx Or (fx >= 851 And fx <= 862)
                End If
                If InStr(u, "cell") > 0 Then 'cellular
                    TestFx = TestFx Or (fx >= 698 And fx <= 806)
                    TestFx = TestFx Or (fx >= 824 And fx <= 924)
                    TestFx = TestFx Or (fx >= 1700 And fx <= 2155)
                    TestFx = TestFx Or (fx >= 2496 And fx <= 2690)
                End If
                If InStr(u, "mw") > 0 Then
                    TestFx = TestFx Or (fx >= 6000 And fx <= 24000)
                End If
                If InStr(u, "all") > 0 Then
                    TestFx = TestFx Or (fx >= 10 And fx <= 250000)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Encodes each character as its code plus 2718 plus its 1-based position, in hex, joined by
    ''' 'H'; for example, 'A' at position 1 gives 2784, written AE0.
    ''' </summary>
    Public Function Encrypt(ByVal txt As String) As String
        Dim h As String = "", i As Integer, c As Integer
        Dim k As Integer
        k = 2718
        For i = 1 To Len(txt)
            c = Asc(Mid(txt, i, 1)) + k + i
            If i > 1 Then h = h + "H"
            h = h + Hex(c)
        Next
        Return h
    End Function
    ''' <summary>
    ''' Reverses Encrypt: it lowercases the text, splits on 'h', reads each part as hex, and
    ''' subtracts 2718 and the zero-based index plus 1; for example, 'ae0' gives 65, which is 'A'.
    ''' Codes of 0 or less are dropped, and empty input gives empty text.
    ''' </summary>
    Public Function Decrypt(ByVal txt As String) As String
        Dim h() As String, i As Integer, c As Integer, t As String = ""
        Dim k As Integer
        k = 2718
        If txt <> "" Then
            h = Split(LCase(txt), "h")
            For i = LBound(h) To UBound(h)
                c = CLng("&h" + h(i)) - k - i - 1
                If c > 0 Then t = t + Chr(c)
            Next
        End If
        Return t
    End Function
End Module
