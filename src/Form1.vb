' Runs a single-window application whose whole interface is HTML built in code and shown in
' WebBrowser1. Each screen method, such as MainMenu, Preferences, Position, MySites, Studies,
' Multiple, Antennae, StatisticSet and LandcoverSet, concatenates a page, writes it out and
' navigates to it. A page talks back only by setting document.title to a command word followed by
' values joined with "|^", which fires WebBrowser1_DocumentTitleChanged. That handler copies the
' values into the shared Parameters array from index 1 upward and picks the next screen from the
' command word. Parameters(0) is not taken from the title; it holds the current mode ("home",
' "nsite", "site", "nlink", "ncov", "studies"), which tells shared screens such as Position where
' to return, and most field ids follow the pattern v_N so that v_N round-trips into Parameters(N).
Imports System.IO

''' <summary>
''' Form1 owns the browser control, the login flag and the title dispatcher; every screen method
''' renders into the same WebBrowser1 and relies on the shared Parameters array being filled before
''' it is called.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' Becomes True once CheckKey succeeds in MainMenu and, in this form, is cleared only by the
    ''' logout command; while it is False, MainMenu shows the login form instead of the menu
    ''' buttons.
    ''' </summary>
    Public Logged As Boolean
    ''' <summary>
    ''' Builds the start page: a login form when CheckKey fails, otherwise the prefix line and the
    ''' menu buttons whose clicks send the titles Main_0 to Main_9.
    ''' </summary>
    Sub MainMenu()
        Static bFirst As Boolean = True
        Dim html$
        Dim colors$(9)
        ' With On Error Resume Next a failing step, such as a resource image that cannot be found,
        ' is skipped and the page is still written and shown.
        On Error Resume Next
        html = HtmlHeader()
        html &= "</head>" & vbCrLf
        html &= "<body style=" & Chr(34) & "margin: 1px;" & Chr(34) & " bgcolor=silver>" & vbCrLf
        html &= "<div style=" & Chr(34) & "width:100%;height:30%;" & Chr(34) & "><form name=" & Chr(34) & "form1" & Chr(34) & "><table>" & vbCrLf
        If Logged = False Then
            ' CheckKey is consulted only while not logged in; once it succeeds Logged is latched
            ' to True and the check is not repeated on later calls.
            If CheckKey() = False Then
                ' Parameters(3) carries the chosen language on this page: it preselects the
                ' dropdown below and is what the login title sends back as its third value.
                Parameters(3) = GetRmSetting("Homelanguage", "eng")
                html &= "<tr><th bgcolor=" & Chr(34) & "A0A0A0" & Chr(34) & " colspan=2 width=500><img src="
                html &= ImageToBase64String(My.Resources.rmicon.ToBitmap) & "> " & Lanc(179) & "</th></tr>" & vbCrLf
                html &= "<tr><td width=50% >" & Lanc(46) & "</td><td width=50% align=" & Chr(34) & "right" & Chr(34) & ">"
                ' Changing the language sends 'login' with empty user and password fields and the
                ' language code as field 3; the handler sees that it differs from the stored
                ' language, saves it, reloads the texts and redraws this form without asking for a
                ' key.
                html &= "<select id=" & Chr(34) & "v_6" & Chr(34) & " style=" & Chr(34) & "width:100%" & Chr(34) & " onchange=" & Chr(34) & "document.title='login|^|^|^'+document.getElementById('v_6').value" & Chr(34) & ">"
                ' Languages and LanguagesAb are parallel arrays read from index 1, so entry 0 is
                ' never offered; LanguagesAb supplies the code that is compared with Parameters(3)
                ' and sent as the option value.
                For i = 1 To UBound(Languages)
                    html &= "<option value=" & Chr(34) & LanguagesAb(i) & Chr(34) & " "
                    If LanguagesAb(i) = Parameters(3) Then html &= "selected"
                    html &= ">" & Languages(i) & "</option>"
                Next
                html &= "</select></td></tr>"
                html &= "<tr><td>" & Lanc(180) & "</td><td align=" & Chr(34) & "right" & Chr(34) & "><input  style=" & Chr(34) & "width:100%" & Chr(34) & " type" & Chr(34) & "text" & Chr(34) & " id=" & Chr(34) & "user" & Chr(34) & "/></td></tr>"
                html &= "<tr><td>" & Lanc(181) & "</td><td align=" & Chr(34) & "right" & Chr(34) & "><input  style=" & Chr(34) & "width:100%" & Chr(34) & " type=" & Chr(34) & "password" & Chr(34) & " id=" & Chr(34) & "pwd" & Chr(34) & "/></td></tr>"
                html &= "<tr><td colspan=2 align=" & Chr(34) & "right" & Chr(34) & "><input type=" & Chr(34) & "button" & Chr(34) & " style=" & Chr(34) & "width: auto !IMPORTANT; width:100px; min-width: 100px;" & Chr(34) & " "
                ' The login button sends user, password and language as fields 1 to 3; when the
                ' language matches the stored one, the handler passes fields 1 and 2 to RequestKey
                ' and then calls MainMenu, which runs CheckKey again.
                html &= "onclick=" & Chr(34) & "document.title='login|^'+document.getElementById('user').value+'|^'+document.getElementById('pwd').value+'|^'+document.getElementById('v_6').value" & Chr(34) & " value=" & Chr(34) & Lanc(182) & Chr(34) & "/</td></tr>"
                html &= "<tr><td colspan=2><a href=" & Chr(34) & "http://www.radiomap.example/rmonline.html" & Chr(34) & " target=" & Chr(34) & "_blank" & Chr(34) & ">Radio Mobile Online/En ligne</a></td></tr>"
            Else
                Logged = True
            End If
        End If

        If Logged Then
            ' Shows the current FilePrefix, which Preferences can edit and which Multiple uses as
            ' the name of its page file.
            html &= "<tr><td align=" & Chr(34) & "left" & Chr(34) & ">" & Lanc(60) & ":</td><th align=" & Chr(34) & "right" & Chr(34) & ">" & FilePrefix & "</th></tr>" & vbCrLf
            ' colors(i) is the background of menu button i; entries are paired (1 and 2, 3 and 4,
            ' 5 and 6, 7 and 8) and 9 reuses the colour of 0, so related buttons share a shade.
            colors(0) = "lightyellow"
            colors(1) = "lightpink"
            colors(2) = colors(1)
            colors(3) = "lightgreen"
            colors(4) = colors(3)
            colors(5) = "lightblue"
            colors(6) = colors(5)
            colors(7) = "lightgrey"
            colors(8) = colors(7)
            colors(9) = colors(0)
            For i = 0 To UBound(colors)
                ' Index 8 gets no button, which matches the dispatcher having no main_8 case; its
                ' colour entry is still filled.
                If i <> 8 Then
                    html &= "<tr><td colspan=" & Chr(34) & "2" & Chr(34) & "><input type=" & Chr(34) & "button" & Chr(34) & " style=" & Chr(34) & "width:250px;height:32px;background-image:url("
                    ' The icon resource name is built from the index, so i = 3 gives "b03", and
                    ' the image is inlined as base64 so the page needs no image files; the label
                    ' is Lanc(i + 4), so i = 3 shows Lanc(7).
                    html &= ImageToBase64String(My.Resources.ResourceManager.GetObject("b" + Format(i, "00")).ToBitmap) & ");background-repeat: no-repeat;background-color:" & colors(i) & ";" & Chr(34) & " "
                    ' The title 'Main_3' is lower-cased by the dispatcher and handled as main_3,
                    ' so the index written here and the Case labels there must stay aligned.
                    html &= "onclick=" & Chr(34) & "document.title='Main_" & i & "';" & Chr(34) & " value=" & Chr(34) & Lanc(i + 4) & Chr(34) & "></input></td></tr>" & vbCrLf
                End If
            Next
        End If

        If bFirst Then
            html &= "<tr><td colspan=" & Chr(34) & "2" & Chr(34) & ">Copyright</td></tr>"
            html &= "<tr><td colspan=" & Chr(34) & "2" & Chr(34) & ">Jean Lefort</td></tr>"
            html &= "<tr><td colspan=" & Chr(34) & "2" & Chr(34) & ">Canada 2005</td></tr>"
            bFirst = False
        End If

        html &= "</table></form></div></body></html>"
        ' WriteToDoc stores the page and navigating to DocFile displays it; every screen method in
        ' this form except Multiple ends with this same three-step sequence.
        WriteToDoc(html)
        WebBrowser1.ScrollBarsEnabled = True
        WebBrowser1.Navigate(DocFile)
        WebBrowser1.Visible = True
    End Sub
    ''' <summary>
    ''' Renders the settings page from Parameters(1) to Parameters(11), which main_0 fills from
    ''' stored settings and which Position and the folder pickers update before returning here;
    ''' SetTitle sends the eleven values back in the order the setsubmit handler stores them.
    ''' </summary>
    Sub Preferences()
        Dim col$, html$, i%, j%, k%
        On Error Resume Next
        ' colcolor is a full-width rule row inserted before rows 0, 1, 7 and 10 of the loop below
        ' to split the table into groups.
        Dim colcolor$ = "<tr><td colspan=3><hr></td></tr>"
        html = HtmlHeader()
        html &= "<script language=" & Chr(34) & "javascript" & Chr(34) & " type=" & Chr(34) & "text/javascript" & Chr(34) & ">"
        ' SetTitle appends v_1 to v_11 in order, so each of those ids must exist on the page or
        ' the lookup fails; after setting the title it marks the form disabled.
        html &= "function SetTitle(arg){var i; for(i=1;i<12;++i) arg=arg+'|^'+document.getElementById('v_'+i).value;document.title=arg;document.form1.disabled=1;}</script>"
        html &= "</head>" & vbCrLf
        html &= "<body style=" & Chr(34) & "margin: 1px;" & Chr(34) & " bgcolor=silver><form name=" & Chr(34) & "form1" & Chr(34) & ">" & vbCrLf
        ' v_5 has no visible field on this page; it is kept as a hidden input so the page title
        ' that main_0 placed in Parameters(5) travels back with the other values.
        html &= "<input type=" & Chr(34) & "hidden" & Chr(34) & " id=" & Chr(34) & "v_5" & Chr(34) & " value=" & Chr(34) & Parameters(5) & Chr(34) & " />"

        html &= "<table><tr><th bgcolor=" & Chr(34) & "A0A0A0" & Chr(34) & " colspan=3><img src="
        html &= ImageToBase64String(My.Resources.b00.ToBitmap) & "> " & Lanc(45) & "</th></tr>" & vbCrLf
        html &= "<tr><td>" & Lanc(180) & "</td><td>" & GetRmSetting("user", "") & "</td></tr>" & vbCrLf
        ' The decrypted "freq" setting is shown under an empty label; the same decrypted value
        ' decides below whether map types 7 to 9 are offered.
        html &= "<tr><td></td><td>" & Decrypt(GetRmSetting("freq", "")) & "</td></tr>" & vbCrLf
        html &= "<tr><td>EXE</td><td>"
        If Environment.Is64BitProcess Then
            html &= "64"
        Else
            html &= "32"
        End If
        html &= " bits Version " & Application.ProductVersion & "</td><td></td></tr><tr><td>OS</td><td>"
        If Environment.Is64BitOperatingSystem Then
            html &= "64"
        Else
            html &= "32"
        End If
        html &= " bits</td><td></td></tr>" & vbCrLf
        html &= "<tr><td>CPU</td><td>" & Environment.ProcessorCount & " </td><td></td></tr>" & vbCrLf
        ' SetWebKey(0) is called here only to display its return value in this row.
        html &= "<tr><td>IE Emulation</td><td>" & SetWebKey(0) & " </td><td></td></tr>" & vbCrLf

        ' k is the base of the label index, so row i shows Lanc(k + i): rows 0 to 6 give Lanc(46)
        ' to Lanc(52), then k becomes 49 and rows 7 to 11 give Lanc(56) to Lanc(60); row 2 gets no
        ' label because it holds the position button.
        k = 46
        For i = 0 To 11
            If i = 0 Or i = 1 Or i = 7 Or i = 10 Then html &= colcolor$
            html &= "<tr><td>"
            If i <> 2 Then html &= Lanc(k + i)
            html &= "</td><td>"
            ' Rows map to fields as follows: 0 language (v_6), 1 empty, 2 position button, 3 to 5
            ' text fields v_1 to v_3, 6 map type (v_4), 7 and 8 folder paths (v_7, v_8), 9
            ' download site (v_9), 10 and 11 text fields v_10 and v_11.
            Select Case i
                Case 0
                    html &= "<select id=" & Chr(34) & "v_6" & Chr(34) & " style=" & Chr(34) & "width:100%" & Chr(34) & ">"
                    For j = 1 To UBound(Languages)
                        html &= "<option value=" & Chr(34) & LanguagesAb(j) & Chr(34) & " "
                        If LanguagesAb(j) = Parameters(6) Then html &= "selected"
                        html &= ">" & Languages(j) & "</option>"
                    Next
                    html &= "</select></td><td>"
                Case 1
                Case 2
                    ' The position button sends 'position' with the current values; since
                    ' Parameters(0) is "home" here, the handler opens Position directly, and both
                    ' its cancel and its submit come back to Preferences.
                    html &= "<input type=" & Chr(34) & "button" & Chr(34) & " style=" & Chr(34) & "width:100%" & Chr(34) & " onclick=" & Chr(34) & "SetTitle('position')" & Chr(34) & " value=" & Chr(34) & Lanc(48) & Chr(34) & " />"
                Case 6
                    html &= "<select id=" & Chr(34) & "v_4" & Chr(34) & " style=" & Chr(34) & "width:100%" & Chr(34) & ">"
                    Dim maxmap%
                    ' Map types 7 to 9 are offered only when the decrypted "freq" setting contains
                    ' "all" in any letter case; otherwise the list stops at 6. Position and
                    ' Multiple build the same list with the same rule and labels, so the three
                    ' must be kept consistent.
                    If InStr(LCase$(Decrypt(GetRmSetting("freq", ""))), "all") > 0 Then
                        maxmap = 9
                    Else
                        maxmap = 6
                    End If
                    For j = 0 To maxmap
                        html &= "<option value=" & Chr(34) & CStr(j) & Chr(34) & " "
                        ' Val turns the stored text into a number, so "4" and "4.0" both preselect
                        ' option 4, and non-numeric text selects option 0.
                        If j = Val(Parameters(4)) Then html &= "selected"
                        html &= ">"
                        If j = 3 Then
                            html &= "USGS Topo"
                        ElseIf j = 4 Then
                            html &= "USGS Sat"
                        ElseIf j = 5 Then
                            html &= "OpenTopoMap"
                        ElseIf j = 6 Then
                            html &= Lanc(55)
                        ElseIf j = 7 Then
                            html &= Lanc(55) & " (midebex)"
                        ElseIf j = 8 Then
                            html &= "Google Road"
                        ElseIf j = 9 Then
                            html &= "Google Sat"
                        Else
                            html &= Lanc(52 + j)
                        End If
                        html &= "</Option>"
                    Next
                    html &= "</select></td><td>"
                    ' Raising k to 49 after row 6 shifts the label base so the following rows skip
                    ' Lanc(53) to Lanc(55), which the map-type options use for their own labels.
                    k = 49
                Case 9
                    html &= "<select id=" & Chr(34) & "v_9" & Chr(34) & " style=" & Chr(34) & "width:100%" & Chr(34) & ">"
                    For j = 1 To 4
                        ' InitDownSite(1) to InitDownSite(4) give the option values; the first
                        ' three are labelled Site 1 to Site 3 and the fourth Lanc(64), and the
                        ' option equal to Parameters(9) is preselected.
                        col = InitDownSite(j)
                        html &= "<option value=" & Chr(34) & col & Chr(34) & " "
                        If col = Parameters(9) Then html &= "selected"
                        If j < 4 Then
                            html &= ">Site " & j & "</option>"
                        Else
                            html &= ">" & Lanc(64) & "</option>"
                        End If
                    Next
                    html &= "</select></td><td>"
                    ' Repeats k = 49, so rows 10 and 11 continue with Lanc(59) and Lanc(60).
                    k = 49
                Case Else
                    ' j is reused as the target field number: it is 1 at row 3 and increments
                    ' after each text row, so rows 3, 4 and 5 become v_1, v_2 and v_3; rows 7 and
                    ' 10 restart it at 7 and 10, giving v_7, v_8 and v_10, v_11.
                    If i = 3 Then j = 1
                    If i = 7 Then j = 7
                    If i = 10 Then j = 10
                    html &= "<input type=" & Chr(34) & "text" & Chr(34) & " id=" & Chr(34) & "v_" & j & Chr(34) & " value=" & Chr(34) & Parameters(j) & Chr(34) & " size=" & Chr(34) & "40" & Chr(34) & " /></td><td>"
                    ' Rows 7 and 8 get a browse button that sends SetPath7 or SetPath8; the
                    ' handler opens a folder dialog seeded from Parameters(7) or Parameters(8),
                    ' which the same title has just refreshed from v_7 or v_8, and then redraws
                    ' this page.
                    If i = 7 Or i = 8 Then html &= "<input type=" & Chr(34) & "button" & Chr(34) & " value=" & Chr(34) & " ... " & Chr(34) & "  style=" & Chr(34) & "width:100%" & Chr(34) & "  onclick=" & Chr(34) & "SetTitle('SetPath" & CStr(i) & "')" & Chr(34) & " />"
                    j = j + 1
            End Select
            html &= "</td></tr>" & vbCrLf
        Next
        ' The bottom row sends 'main' (back without saving), 'SetLogout' and 'SetSubmit'; only
        ' SetSubmit makes the handler store the eleven values.
        html &= colcolor$ & "<tr><td><input type=" & Chr(34) & "button" & Chr(34) & " onclick=" & Chr(34) & "SetTitle('main')" & Chr(34) & " value=" & Chr(34) & Lanc(28) & Chr(34) & "></input></td><td>" & vbCrLf
        html &= "<input type=" & Chr(34) & "button" & Chr(34) & " onclick=" & Chr(34) & "SetTitle('SetLogout')" & Chr(34) & " value=" & Chr(34) & Lanc(61) & Chr(34) & "></input></td>" & vbCrLf
        html &= "<td align=" & Chr(34) & "right" & Chr(34) & "><input type=" & Chr(34) & "button" & Chr(34) & " style=" & Chr(34) & "width: auto !IMPORTANT; width:100px; min-width: 100px;" & Chr(34) & " "
        html &= "onclick=" & Chr(34) & "SetTitle('SetSubmit')" & Chr(34) & " value=" & Chr(34) & Lanc(29) & Chr(34) & "></input></td>" & vbCrLf
        html &= "</tr></table></form></body></html>"

        WriteToDoc(html)
        WebBrowser1.ScrollBarsEnabled = True
        WebBrowser1.Navigate(DocFile)
        WebBrowser1.Visible = True
    End Sub
    ''' <summary>
    ''' Shows the map used to pick a point, centred on Parameters(1) and Parameters(2) at zoom
    ''' Parameters(3) with map type Parameters(4), and headed with Parameters(5); its submit returns
    ''' latitude, longitude, zoom and type through a PosSubmit title and the handler routes back by
    ''' Parameters(0).
    ''' </summary>
    Sub Position()
        Dim html$, title$, x$, y$, z$, maptype$
        On Error Resume Next
        ' A point of exactly 0,0 counts as unset, and Val of empty text is 0, so empty fields
        ' count too; position, zoom and map type are then replaced by the stored home values,
        ' which default to 40, -100, zoom 3 and type 0.
        If Val(Parameters(1)) = 0.0 And Val(Parameters(2)) = 0.0 Then
            Parameters(1) = GetRmSetting("HomeLat", "40")
            Parameters(2) = GetRmSetting("HomeLon", "-100")
            Parameters(3) = GetRmSetting("HomeZoom", "3")
            Parameters(4) = GetRmSetting("HomeType", "0")
        End If
        ' Str always writes a period and puts a leading space before non-negative numbers, which
        ' Trim removes; for example 45.5 becomes " 45.5" and then "45.5", a valid literal for the
        ' onload script call, while text Val cannot read becomes "0".
        x = Trim(Str(Val(CleanComma(Parameters(1)))))
        y = Trim(Str(Val(CleanComma(Parameters(2)))))
        z = Trim(Str(Val(Parameters(3))))
        maptype = Trim(Str(Val(Parameters(4))))
        title = Trim(Parameters(5))

        ' TextJs1 is inlined into the head so the map functions called by onload and by the
        ' buttons below (initialize, switchtiles, centerit, centercursor, findZoom) are present
        ' when the page loads.
        html = HtmlHeader() & My.Resources.TextJs1 & vbCrLf
        html &= "<script language=" & Chr(34) & "javascript" & Chr(34) & " type=" & Chr(34) & "text/javascript" & Chr(34) & ">"
        ' ti, no, so, es and ws become global strings for the page script, filled with the
        ' translated texts Lanc(30) and Lanc(22) to Lanc(25).
        html &= "ti=" & Chr(34) & Lanc(30) & Chr(34) & ";no=" & Chr(34) & Lanc(22) & Chr(34) & ";so=" & Chr(34) & Lanc(23) & Chr(34) & ";es=" & Chr(34) & Lanc(24) & Chr(34) & ";ws=" & Chr(34) & Lanc(25) & Chr(34) & ";" & vbCrLf
        html &= "mapkey='YOUR_MAP_KEY';"
        html &= vbCrLf & "</script>" & vbCrLf
        html &= "</head>" & vbCrLf
        ' Coordinates and zoom are written into the onload call as numeric literals, which is why
        ' they were normalised above.
        html &= "<body style=" & Chr(34) & "margin: 1px" & Chr(34) & " bgcolor=silver onload=initialize(" & x & "," & y & "," & z & ",0," & Parameters(4) & ")>" & vbCrLf

        html &= "<div id=" & Chr(34) & "map_canvas" & Chr(34) & " style=" & Chr(34) & "width:100%;height:75vh" & Chr(34) & "></div>" & vbCrLf
        html &= "<div style=" & Chr(34) & "width:100%;height:25vh;" & Chr(34) & "><form name=" & Chr(34) & "form1" & Chr(34) & ">" & vbCrLf
        ' The hidden m_zoom, m_lat and m_lon inputs are read by the submit button after findZoom
        ' runs; they are not v_ ids, so they reach the handler only through the PosSubmit title.
        html &= "<input type=" & Chr(34) & "hidden" & Chr(34) & " name=" & Chr(34) & "m_zoom" & Chr(34) & "/>"
        html &= "<input type=" & Chr(34) & "hidden" & Chr(34) & " name=" & Chr(34) & "m_lat" & Chr(34) & "/>"
        html &= "<input type=" & Chr(34) & "hidden" & Chr(34) & " name=" & Chr(34) & "m_lon" & Chr(34) & "/>"
        html &= "<table width=" & Chr(34) & "100%" & Chr(34) & "><tr><th bgcolor=" & Chr(34) & "A0A0A0" & Chr(34) & "><img src="
        html &= ImageToBase64String(My.Resources.b01.ToBitmap) & "> " & title & " "
        html &= "<select name=" & Chr(34) & "maptype" & Chr(34) & " onchange=" & Chr(34) & "javascript:switchtiles(parseInt(this.value));" & Chr(34) & ">"
        Dim i%, maxmap%
        If InStr(LCase$(Decrypt(GetRmSetting("freq", ""))), "all") > 0 Then
            maxmap = 9
        Else
            maxmap = 6
        End If
        For i = 0 To maxmap
            html &= "<Option value=" & Chr(34) & CStr(i) & Chr(34) & " "
            If i = Val(Parameters(4)) Then html &= "selected"
            html &= ">"
            If i = 3 Then
                html &= "USGS Topo"
            ElseIf i = 4 Then
                html &= "USGS Sat"
            ElseIf i = 5 Then
                html &= "OpenTopoMap"
            ElseIf i = 6 Then
                html &= Lanc(55)
            ElseIf i = 7 Then
                html &= Lanc(55) & " (midebex)"
            ElseIf i = 8 Then
                html &= "Google Road"
            ElseIf i = 9 Then
                html &= "Google Sat"
            Else
                html &= Lanc(52 + i)
            End If
            html &= "</Option>"
        Next
        html &= "</Select>"
        html &= "</th></tr></table>" & vbCrLf
        html &= "<table align=" & Chr(34) & "center" & Chr(34) & "><tr><td>Latitude</td><td id=" & Chr(34) & "ladeg" & Chr(34) & " bgcolor=white></td><td id=" & Chr(34) & "ladms" & Chr(34) & ">" & vbCrLf
        html &= "</td></tr><tr><td>Longitude</td><td id=" & Chr(34) & "lodeg" & Chr(34) & " bgcolor=white></td><td id=" & Chr(34) & "lodms" & Chr(34) & "></td></tr></table>" & vbCrLf
        ' Cancel sends PosCancel without values, so Parameters keeps its pre-map contents and the
        ' handler returns to the screen named by Parameters(0).
        html &= "<table align=" & Chr(34) & "center" & Chr(34) & "><tr><td><input type=" & Chr(34) & "button" & Chr(34) & " onclick=" & Chr(34) & "document.title='PosCancel';" & Chr(34) & " value=" & Chr(34) & Lanc(28) & Chr(34) & "></input></td>" & vbCrLf
        html &= "<td align=" & Chr(34) & "left" & Chr(34) & "><input type=" & Chr(34) & "button" & Chr(34) & " onclick=" & Chr(34) & "centerit()" & Chr(34) & " value=" & Chr(34) & Lanc(20) & Chr(34) & "></input></td>" & vbCrLf
        html &= "<td align=" & Chr(34) & "right" & Chr(34) & "><input type=" & Chr(34) & "button" & Chr(34) & " onclick=" & Chr(34) & "centercursor()" & Chr(34) & " value=" & Chr(34) & Lanc(21) & Chr(34) & "></input></td>" & vbCrLf
        html &= "<td><input type=" & Chr(34) & "button" & Chr(34) & "  style=" & Chr(34) & "width: auto !IMPORTANT; width:100px; min-width: 100px;" & Chr(34) & " "
        ' Submit sends PosSubmit|^lat|^lon|^zoom|^type; the handler converts each with ToNumber
        ' into Parameters(1) to Parameters(4) before choosing the return screen.
        html &= "onclick=" & Chr(34) & "findZoom();document.title='PosSubmit|^'+m_lat.value+'|^'+m_lon.value+'|^'+m_zoom.value+'|^'+maptype.value;" & Chr(34) & " value=" & Chr(34) & Lanc(29) & Chr(34) & "></input></td>" & vbCrLf
        html &= "</tr></table></form></div></body></html>"
        WriteToDoc(html)
        ' Scroll bars are off on this page because the map and the form are sized as 75 and 25
        ' percent of the viewport height.
        WebBrowser1.ScrollBarsEnabled = False
        WebBrowser1.Navigate(DocFile)
        WebBrowser1.Visible = True
    End Sub
    ''' <summary>
    ''' Renders the site editor: with Parameters(0) = "nsite" an empty form for a new site,
    ''' otherwise a picker over the stored sites plus the fields of the selected one. newpos is True
    ''' when returning from the map with a fresh position and elevation, so the onload code keeps
    ''' those values instead of reloading the stored site.
    ''' </summary>
    Sub MySites(ByVal newpos As Boolean)
        Dim newsite As Boolean, b() As String, col$ = "", html$, sd%, sd1%, k%, sn$
        Dim colsites$
        On Error Resume Next
        ' The comparison is evaluated before the assignment, so newsite is True only when the mode
        ' is exactly "nsite".
        newsite = Parameters(0) = "nsite"
        colsites = "<tr><td colspan=2><hr></td></tr>"
        html = HtmlHeader()
        html &= "<script language=" & Chr(34) & "javascript" & Chr(34) & " type=" & Chr(34) & "text/javascript" & Chr(34) & ">"
        html &= "mapkey='YOUR_MAP_KEY';"
        html &= "function SetTitle(arg){"
        ' SetTitle sends v_1 to v_8: v_1 to v_7 are the seven fields of a site record and v_8 is
        ' the zero-based index of the selected stored site, which SiteMod and SiteDel use.
        html &= "var i; for(i=1;i<9;++i) arg=arg+'|^'+document.getElementById('v_'+i).value;document.title=arg"
        html &= ";}" & vbCrLf
        If newsite = False Then
            ' LoadSites returns one site per line with tab-separated fields; with none stored the
            ' editor has nothing to edit, so a message is shown and the menu is redrawn instead.
            sn = LoadSites()
            If sn = "" Then
                WebBrowser1.Visible = False
                MsgBox(Lanc(76), vbExclamation)
                MainMenu()
                Exit Sub
            End If
            Dim sa() As String = Split(sn, vbCrLf)
            html &= "var a = [];" & vbCrLf
            sd1 = 0
            For sd = 0 To UBound(sa)
                ' Blank lines and lines with fewer than seven fields are skipped, and sd1 counts
                ' only kept rows, so an option's value is always the index of its row in the
                ' script array a; for example a valid line, a blank line and another valid line
                ' give options 0 and 1.
                If sa(sd) <> "" Then
                    b = Split(sa(sd), Chr(9))
                    If UBound(b) > 5 Then
                        col &= "<option value=" & Chr(34) & CStr(sd1) & Chr(34) & ">" & b(4) & "</option>" & vbCrLf
                        ' Each kept row becomes a[n] = ['f0', ..., 'f6'], the first seven fields
                        ' as strings, and field 4 is also the label shown in the picker.
                        html &= "a[" & sd1 & "]=['"
                        For k = 0 To 6
                            html &= b(k)
                            If k < 6 Then
                                html &= "','"
                            Else
                                html &= "'];" & vbCrLf
                            End If
                        Next
                        sd1 = sd1 + 1
                    End If
                End If
            Next
            ' SelectPlace(n) records n in v_8 and, for n of 0 or more, copies a[n][0..6] into v_1
            ' to v_7; a negative n only sets v_8.
            html &= "function SelectPlace(arg){var i;document.getElementById('v_8').value=arg;"
            html &= "if(arg>=0)for(i=1;i<8;++i)document.getElementById('v_'+i).value=a[arg][i-1];}"
        End If
        html &= "</script>"
        html &= "</head>" & vbCrLf
        html &= "<body style=" & Chr(34) & "margin: 1px;" & Chr(34) & " bgcolor=silver"
        If newsite = False Then
            ' Parameters(8) decides where the page opens: a negative value, as set by main_2,
            ' opens the first site; otherwise the picker v_0 is set to that index and, unless
            ' newpos, the stored fields are loaded. With newpos only v_8 is set, so the values
            ' rendered from Parameters, including the new position and elevation, stay on screen.
            If Parameters(8) < 0 Then
                html &= " onload=" & Chr(34) & "SelectPlace(0);" & Chr(34)
            Else
                html &= " onload=" & Chr(34) & "document.getElementById('v_0').value=" & Parameters(8) & ";"
                If newpos = False Then
                    html &= "SelectPlace(" & Parameters(8) & ")"
                Else
                    html &= "document.getElementById('v_8').value=" & Parameters(8)
                End If
                html &= ";" & Chr(34)
            End If
        End If
        html &= "><form name=" & Chr(34) & "form1" & Chr(34) & ">" & vbCrLf
        html &= "<input type=" & Chr(34) & "hidden" & Chr(34) & " id=" & Chr(34) & "v_4" & Chr(34) & " value=" & Chr(34) & Parameters(4) & Chr(34) & " />"
        ' v_8 starts at 0 and is overwritten by the onload code when editing; for a new site it
        ' stays 0.
        html &= "<input type=" & Chr(34) & "hidden" & Chr(34) & " id=" & Chr(34) & "v_8" & Chr(34) & " value=" & Chr(34) & "0" & Chr(34) & " />" & vbCrLf
        html &= "<table><tr><th bgcolor=" & Chr(34) & "A0A0A0" & Chr(34) & " colspan=2><img src="
        If newsite = True Then
            html &= ImageToBase64String(My.Resources.b01.ToBitmap) & "> " & Lanc(5)
        Else
            html &= ImageToBase64String(My.Resources.b03.ToBitmap) & "> " & Lanc(6)
        End If
        html &= "</th></tr>" & vbCrLf
        ' sd1 and sd2 drive labels and ids: rows 1 and 2 show Lanc(68) and Lanc(69) for v_5 and
        ' v_6; row 3 is the position button, after which sd1 drops to 66 and sd2 to 1, so rows 4
        ' to 6 show Lanc(70) to Lanc(72) for v_1 to v_3, and row 7 shows Lanc(73) for v_7.
        sd1 = 67
        Dim sd2 = 5
        For sd = 1 To 7
            If sd = 1 Or sd = 3 Or sd = 7 Then html &= colsites
            html &= "<tr><td>"
            ' When editing, the site picker is inserted as an extra row ahead of the first field,
            ' framed by separator rows.
            If sd = 1 And newsite = False Then
                html &= "</td></tr><tr><td>" & Lanc(78) & "</td><td>"
                html &= "<select id=" & Chr(34) & "v_0" & Chr(34) & " style=" & Chr(34) & "width:100%" & Chr(34) & " onchange=" & Chr(34) & "SelectPlace(this.value);" & Chr(34) & ">" & vbCrLf & col & "</select>" & vbCrLf
                html &= "</td></tr>" & colsites & "<tr><td>"
            End If
            If sd = 3 Then
                html &= "</td><td>"
                html &= "<input type=" & Chr(34) & "button" & Chr(34) & " style=" & Chr(34) & "width:100%" & Chr(34) & " onclick=" & Chr(34) & "SetTitle('position')" & Chr(34) & " value=" & Chr(34) & Lanc(48) & Chr(34) & " />"
                html &= "</td></tr><tr><td>"
                sd1 = sd1 - 1
                sd2 = 1
            Else
                html &= Lanc(sd1 + sd)
            End If
            html &= "</td><td>"
            ' sd2 jumps from 4 to 7 because v_4 is the hidden map-type field emitted above; it
            ' still travels back with the title but is not editable here.
            If sd = 7 Then sd2 = 7
            If sd <> 3 Then
                html &= "<input type=" & Chr(34) & "text" & Chr(34) & " id=" & Chr(34) & "v_" & sd2 & Chr(34) & " value=" & Chr(34) & Parameters(sd2) & Chr(34) & " size=" & Chr(34) & "40" & Chr(34) & " />"
                sd2 = sd2 + 1
            End If
            html &= "</td></tr>" & vbCrLf
        Next
        ' The back button's label depends on the mode (Lanc(41) for a new site, Lanc(40)
        ' otherwise), but both send 'main', which leaves the edits unsaved.
        html &= colsites & "<tr><td><input type=" & Chr(34) & "button" & Chr(34) & " onclick=" & Chr(34) & "SetTitle('main')" & Chr(34) & " value=" & Chr(34)
        If newsite = True Then
            html &= Lanc(41)
        Else
            html &= Lanc(40)
        End If
        html &= Chr(34) & "></input></td>" & vbCrLf
        If newsite = True Then
            ' A new site offers only SiteAdd, after which the handler returns to the menu; an
            ' existing site offers SiteDel and SiteMod, both of which redraw this editor.
            html &= "<td><input type=" & Chr(34) & "button" & Chr(34) & " onclick=" & Chr(34) & "SetTitle('SiteAdd')" & Chr(34) & " value=" & Chr(34) & Lanc(74) & Chr(34) & "></input></td>" & vbCrLf
        Else
            html &= "<td align=" & Chr(34) & "right" & Chr(34) & "><input type=" & Chr(34) & "button" & Chr(34) & " onclick=" & Chr(34) & "SetTitle('SiteDel')" & Chr(34) & " value=" & Chr(34) & Lanc(77) & Chr(34) & "></input>" & vbCrLf
            html &= "<input type=" & Chr(34) & "button" & Chr(34) & " style=" & Chr(34) & "width: auto !IMPORTANT; width:100px; min-width: 100px;" & Chr(34) & " "
            html &= "onclick=" & Chr(34) & "SetTitle('SiteMod')" & Chr(34) & " value=" & Chr(34) & Lanc(29) & Chr(34) & "></input></td>" & vbCrLf
        End If
        html &= "</tr></table></form></body></html>"
        WriteToDoc(html)
        WebBrowser1.ScrollBarsEnabled = True
        WebBrowser1.Navigate(DocFile)
        WebBrowser1.Visible = True

    End Sub
    ''' <summary>
    ''' Renders the study form used for new link studies (Parameters(0) "nlink"), new coverage
    ''' studies ("ncov") and editing stored studies ("studies"). Parameters(9) to the last index
    ''' form b[0], the working copy the page scripts read and write; stored studies become b[1..]
    ''' and stored sites a[0..], which pickers copy into the form. SetTitle sends v_1 to v_maxprm,
    ''' so every one of those ids has to be emitted on the page.
    ''' </summary>
    Sub Studies()
        Dim colsitepri$ = "", colsitesec$ = "", col$, html$, mstr$, f%, n%, ns%, t1%, t8%, i%, j%
        Dim ss$ = "", javas$ = "", maxprm = UBound(Parameters)
        On Error Resume Next
        ' t1 records the form variant: 1 for a new link, 2 for a new coverage, 0 for editing. New
        ' studies set Parameters(64), which the page reads as b[0][55] to choose its mode in
        ' SetMode, and clear Parameters(8) so no stored study is selected.
        Select Case Parameters(0)
            Case "nlink"
                Parameters(64) = 1
                Parameters(8) = -1
                t1 = 1
            Case "ncov"
                Parameters(64) = 2
                Parameters(8) = -1
                t1 = 2
            Case Else
                t1 = 0
        End Select
        html = HtmlHeader()
        html &= "<script language=" & Chr(34) & "javascript" & Chr(34) & " type=" & Chr(34) & "text/javascript" & Chr(34) & ">" & vbCrLf
        ' Vmax is the last parameter index, and SetTitle walks v_1 to v_Vmax, so the number of
        ' fields sent follows the size of Parameters.
        html &= "var Vmax=" & CStr(maxprm) & ";function SetTitle(arg){"
        html &= "var i; for(i=1;i<=Vmax;++i) arg=arg+'|^'+document.getElementById('v_'+i).value;"
        html &= "document.title=arg;}" & vbCrLf
        'on load and when edit change
        html &= "var b = [];" & vbCrLf
        ' b[0] holds Parameters(9) onward, so b[0][k] corresponds to v_(k+9); for example b[0][55]
        ' is v_64 and b[0][48] is v_57.
        html &= "b[0]=['"
        For f = 9 To maxprm
            html &= Parameters(f)
            If f < maxprm Then
                html &= "','"
            Else
                html &= "'];" & vbCrLf
            End If
        Next
        ' Option 0 of each picker is the placeholder Lanc(83); stored studies are numbered from 1,
        ' so option n maps to b[n].
        colsitesec = "<option value=" & Chr(34) & "0" & Chr(34) & " >" & Lanc(83) & "</option>" & vbCrLf
        col = " onkeyup=" & Chr(34) & "dodbm();" & Chr(34)
        If t1 = 0 Then
            ' When editing, a change to these fields calls SelectStudy(0), which keeps the typed
            ' values but detaches the form from the stored record (v_8 becomes -1) and disables
            ' delete.
            ss = " onchange=" & Chr(34) & "SelectStudy(0);" & Chr(34)
            'Set Study sites default
            mstr = LoadStudies()
            ' With no stored study the edit form has nothing to show, so the user is told and the
            ' menu is redrawn.
            If mstr = "" Then
                WebBrowser1.Visible = False
                MsgBox(Lanc(82), vbExclamation)
                MainMenu()
                Exit Sub
            End If
            Dim sa() As String = Split(mstr$, vbCrLf)
            i = 1
            ' im = maxprm - 9 is the last index of a b[] row, so each record contributes exactly
            ' maxprm - 8 strings; a shorter record is padded with empty strings and a longer one
            ' is cut.
            Dim im = maxprm - 9
            For n = 0 To UBound(sa)
                If sa(n) <> "" Then
                    Dim d() As String = Split(sa(n), Chr(9))
                    colsitesec = colsitesec & "<option value=" & Chr(34) & CStr(i) & Chr(34) & ">" & d(0) & "</option>" & vbCrLf
                    html &= "b[" & i & "]=['"
                    For ns = 0 To im
                        If ns <= UBound(d) Then html &= d(ns)
                        If ns < im Then
                            html &= "','"
                        Else
                            html &= "'];" & vbCrLf
                        End If
                    Next
                    i = i + 1
                End If
            Next
            ' i ends one past the last record number, so valid zero-based indexes run from 0 to i
            ' - 2 and an out-of-range Parameters(8) falls back to the first study; for example 3
            ' records leave i = 4, and an index of 5 becomes "0".
            If Val(Parameters(8)) > (i - 2) Then Parameters(8) = "0"
            javas = "SelectStudy(0);"
            ' SelectStudy(n) takes an option number: v_8 becomes n - 1 (so 0 gives -1), and for n
            ' above 0 the picker and v_9 to v_Vmax are filled from b[n].
            html &= "function SelectStudy(arg){var i;arg=parseInt(arg);document.getElementById('v_8').value=arg-1;if(arg>0){document.getElementById('v_0').value=arg;"
            html &= "for(i=9;i<=Vmax;++i)document.getElementById('v_'+i).value=b[arg][i-9];}else document.getElementById('v_0').value=0;" & vbCrLf
            'One the fly get value in page
            html &= "document.getElementById('v_11').value=b[arg][2];document.getElementById('del_b').disabled=(arg==0);b[0][55]=b[arg][55];SetMode();}" & vbCrLf
        Else
            ' Without the stored-study picker there is no SelectStudy, so in the new-study
            ' variants these fields only refresh the readouts as keys are released.
            ss = " onkeyup=" & Chr(34) & "dodbm();" & Chr(34) & " "
        End If

        'Create Site Primary and Secondary
        mstr = LoadSites()
        ' Sites are optional here: without any, neither a[] nor SelectSite is emitted, the site
        ' pickers are left out and SetMode starts its loop at index 1.
        If mstr <> "" Then
            Dim sa() As String = Split(mstr$, vbCrLf)
            html &= "var a = [];" & vbCrLf
            colsitepri = "<option value=" & Chr(34) & "0" & Chr(34) & " >" & Lanc(83) & "</option>" & vbCrLf
            i = 0
            For ns = 0 To UBound(sa)
                If sa(ns) <> "" Then
                    Dim d() As String = Split(sa(ns), Chr(9))
                    If UBound(d) > 5 Then
                        ' Site options are numbered from 1 because option 0 is the placeholder;
                        ' SelectSite subtracts 1 to index a[].
                        colsitepri = colsitepri & "<option value=" & Chr(34) & CStr(i + 1) & Chr(34) & ">" & d(4) & "</option>" & vbCrLf
                        html &= "a[" & i & "]=['"
                        For ns1 = 0 To 6
                            html &= d(ns1)
                            If ns1 < 6 Then
                                html &= "','"
                            Else
                                html &= "'];" & vbCrLf
                            End If
                        Next
                        i = i + 1
                    End If
                End If
            Next
            ' SelectSite(n, s) copies the seven fields of site n into v_s to v_(s+6), i.e. v_12 to
            ' v_18 for the first site or v_24 to v_30 for the second; n = 0 does nothing.
            html &= "function SelectSite(arg,s){var i;arg=parseInt(arg);s=parseInt(s);if(arg>0)for(i=0;i<7;++i){document.getElementById('v_'+s).value=a[arg-1][i];s++;}}" & vbCrLf
        End If

        ' ic1 and ic2 are the open and closed toggle icons of the three collapsible panels.
        html &= "var ic1=" & ImageToBase64String(My.Resources.b12.ToBitmap) & ";" & vbCrLf
        html &= "var ic2=" & ImageToBase64String(My.Resources.b13.ToBitmap) & ";" & vbCrLf
        ' SetTable(w) toggles panel w, or all three when w is not positive. Panel i's state lives
        ' in b[0][47+i], i.e. v_(56+i): '0' means closed and turns it open (1, shown, icon ic1),
        ' anything else closes it. Writing the state into v_57 to v_59 sends it back, which is why
        ' the handler zeroes Parameters(57) to Parameters(59) when all panels should start closed.
        html &= "function SetTable(w){var i,n1=1,n2=4,v1,v2,v3;i=parseInt(w);if(i>0){n1=i;n2=i+1;}for(i=n1;i<n2;++i){"
        html &= "if(b[0][47+i]=='0'){v1=1;v2='block';v3=ic1;}else{v1=0;v2='none';v3=ic2;}" & vbCrLf
        html &= "b[0][47+i]=v1;document.getElementById('v_'+(56+i)).value=v1;document.getElementById('pn'+i).style.display=v2;document.getElementById('pb'+i).src=v3;}}" & vbCrLf
        ' InitTable applies the stored state without toggling it: a non-zero entry shows the
        ' panel, '0' hides it.
        html &= "function InitTable(){var i,v1,v2,v3;for(i=1;i<4;++i){if(b[0][47+i]!='0'){v1=1;v2='block';v3=ic1;}else{v1=0;v2='none';v3=ic2;}" & vbCrLf
        html &= "document.getElementById('pn'+i).style.display=v2;document.getElementById('pb'+i).src=v3;}}" & vbCrLf
        ' InitStudy runs first on load: it copies b[0] into v_9 to v_Vmax and then sets the panels
        ' and the mode; when editing, the onload then calls SelectStudy to overlay the chosen
        ' record.
        html &= "function InitStudy(){var i;for(i=9;i<=Vmax;++i)document.getElementById('v_'+i).value=b[0][i-9];InitTable();SetMode();}" & vbCrLf
        ' SwapSites exchanges all twelve fields of the first site (v_12 to v_23) with those of the
        ' second (v_24 to v_35), hidden ones included.
        html &= "function SwapSites(){var i,t,v1,v2;for(i=12;i<24;++i){v1=document.getElementById('v_'+i);v2=document.getElementById('v_'+(i+12));t=v1.value;v1.value=v2.value;v2.value=t;}}" & vbCrLf
        html &= "function SetMode(){var i, v1,v2;" & vbCrLf
        ' The first ten ids are controls for the second site and the last five are rows for
        ' coverage-only settings; b[0][55] == '1' (study type 1) shows the first group and hides
        ' the second, and any other type does the reverse.
        html &= "var id=['s1','s2','s3','v_24','v_25','v_26','v_30','v_32','v_33','v_34','t_52','t_53','t_54','t_55','t_56'];" & vbCrLf
        html &= "if(b[0][55]=='1'){v1='visible';v2='hidden';}else{v1='hidden';v2='visible';}dodbm();" & vbCrLf
        ' s1, the second-site picker, is emitted only when sites exist, so without sites the loop
        ' starts at index 1 and never looks up that element.
        If colsitepri <> "" Then html &= "for(i=0" Else html &= "for(i=1"
        html &= ";i<10;++i)document.getElementById(id[i]).style.visibility=v1;" & vbCrLf
        html &= "for(i=10;i<id.length;++i)document.getElementById(id[i]).style.visibility=v2;}" & vbCrLf

        html &= "function dodbm(){"
        ' dodbm refreshes the readouts beside fields 45, 47, 48, 50, 55 and 56, accepting a comma
        ' as decimal separator. Field 45 is shown as 10·log10(q) + 30 dBm, so 5 gives 36.99 dBm;
        ' fields 47 and 48 are shown less 2.15 as dBd, so 6 gives 3.85 dBd.
        html &= "var q=parseFloat(document.getElementById('v_45').value.replace(" & Chr(34) & "," & Chr(34) & ", " & Chr(34) & "." & Chr(34) & "));"
        html &= "document.getElementById('z_45').innerHTML=(10*Math.log(q)/Math.LN10+30).toFixed(2)+' dBm';"
        html &= "q=parseFloat(document.getElementById('v_47').value.replace(" & Chr(34) & "," & Chr(34) & ", " & Chr(34) & "." & Chr(34) & "));"
        html &= "document.getElementById('z_47').innerHTML=(q-2.15).toFixed(2)+' dBd';"
        html &= "q=parseFloat(document.getElementById('v_48').value.replace(" & Chr(34) & "," & Chr(34) & ", " & Chr(34) & "." & Chr(34) & "));"
        html &= "document.getElementById('z_48').innerHTML=(q-2.15).toFixed(2)+' dBd';"
        html &= "q=parseFloat(document.getElementById('v_50').value.replace(" & Chr(34) & "," & Chr(34) & ", " & Chr(34) & "." & Chr(34) & "));"
        ' Field 50 is shown as 20·log10(q) − 107 dBm, so 1 gives −107.00 dBm and 10 gives −87.00
        ' dBm.
        html &= "document.getElementById('z_50').innerHTML=(20*Math.log(q)/Math.LN10-107).toFixed(2)+' dBm';"
        ' Fields 55 and 56 are comma lists whose items 1 to 3 are read as red, green and blue
        ' (item 0 is ignored); the cell is painted in that colour and shows it as upper-case hex,
        ' so "0,255,0,16" shows FF0010.
        html &= "q=document.getElementById('v_55').value.split(',');"
        html &= "document.getElementById('z_55').bgColor='rgb('+q[1]+','+q[2]+','+q[3]+')';"
        html &= "q[1]='00'+parseInt(q[1]).toString(16);q[1]=q[1].substring(q[1].length-2);q[1]=q[1].toUpperCase();"
        html &= "q[2]='00'+parseInt(q[2]).toString(16);q[2]=q[2].substring(q[2].length-2);q[2]=q[2].toUpperCase();"
        html &= "q[3]='00'+parseInt(q[3]).toString(16);q[3]=q[3].substring(q[3].length-2);q[3]=q[3].toUpperCase();"
        html &= "document.getElementById('z_55').innerHTML=q[1]+q[2]+q[3];"
        html &= "q=document.getElementById('v_56').value.split(',');"
        html &= "document.getElementById('z_56').bgColor='rgb('+q[1]+','+q[2]+','+q[3]+')';"
        html &= "q[1]='00'+parseInt(q[1]).toString(16);q[1]=q[1].substring(q[1].length-2);q[1]=q[1].toUpperCase();"
        html &= "q[2]='00'+parseInt(q[2]).toString(16);q[2]=q[2].substring(q[2].length-2);q[2]=q[2].toUpperCase();"
        html &= "q[3]='00'+parseInt(q[3]).toString(16);q[3]=q[3].substring(q[3].length-2);q[3]=q[3].toUpperCase();"
        html &= "document.getElementById('z_56').innerHTML=q[1]+q[2]+q[3];"
        html &= "}"

        html &= "</script>" & vbCrLf
        html &= "</head>" & vbCrLf
        ' t8 turns the zero-based Parameters(8) into the option number SelectStudy expects, so 2
        ' becomes 3 and -1 becomes 0.
        t8 = Val(Parameters(8)) + 1
        html &= "<body style=" & Chr(34) & "margin: 1px;" & Chr(34) & " bgcolor=silver onload=" & Chr(34) & "InitStudy();"
        If t1 = 0 Then html &= "SelectStudy(" & CStr(t8) & ");"
        html &= Chr(34) & "><form name=" & Chr(34) & "form1" & Chr(34) & ">" & vbCrLf
        ' Fields 1 to 7 are carried as hidden values so every title contains them; the position
        ' handler copies a site's fields into them before opening the map.
        For n = 1 To 7
            html &= "<input type=" & Chr(34) & "hidden" & Chr(34) & " id=" & Chr(34) & "v_" & CStr(n) & Chr(34) & " value=" & Chr(34) & Parameters(n) & Chr(34) & " />" & vbCrLf
        Next
        ' v_8 starts at -1 and is set by SelectStudy; SetTitle sends it, and studydel uses it as
        ' the index of the record to delete.
        html &= "<input type=" & Chr(34) & "hidden" & Chr(34) & " id=" & Chr(34) & "v_8" & Chr(34) & " value=" & Chr(34) & "-1" & Chr(34) & " />" & vbCrLf
        ' v_11, also named site, records which site a position button refers to ('1' or '2'); the
        ' position and possubmit handlers read it as Parameters(11), and SelectStudy reloads it
        ' from the record.
        html &= "<input type=" & Chr(34) & "hidden" & Chr(34) & " id=" & Chr(34) & "v_11" & Chr(34) & " name=" & Chr(34) & "site" & Chr(34) & " value=" & Chr(34) & Chr(34) & " />"
        html &= "<table width=" & Chr(34) & "100%" & Chr(34) & " bgcolor=" & Chr(34) & "A0A0A0" & Chr(34) & ">" & vbCrLf
        html &= "<tr><th><img src="
        Select Case t1
            Case 1
                html &= ImageToBase64String(My.Resources.b03.ToBitmap) & "> " & Lanc(7)
            Case 2
                html &= ImageToBase64String(My.Resources.b04.ToBitmap) & "> " & Lanc(8)
            Case Else
                html &= ImageToBase64String(My.Resources.b05.ToBitmap) & "> " & Lanc(9)
        End Select
        html &= "</th></tr></table>" & vbCrLf
        html &= "<table width=" & Chr(34) & "100%" & Chr(34) & " bgcolor=" & Chr(34) & "D0C0C0" & Chr(34) & "><tr><td align=" & Chr(34) & "left" & Chr(34) & "><input type=" & Chr(34) & "button" & Chr(34) & " onclick=" & Chr(34) & "SetTitle('main')" & Chr(34) & " value=" & Chr(34)
        If t1 = 0 Then
            html &= Lanc(40)
        Else
            html &= Lanc(41)
        End If
        html &= Chr(34) & "/></td><td>" & vbCrLf
        ' The delete button starts disabled, and SelectStudy enables it only while a stored study
        ' (an option above 0) is selected.
        If t1 = 0 Then html &= "<input type=" & Chr(34) & "button" & Chr(34) & " disabled id=" & Chr(34) & "del_b" & Chr(34) & " onclick=" & Chr(34) & "SetTitle('studydel')" & Chr(34) & " value=" & Chr(34) & Lanc(93) & Chr(34) & "/>" & vbCrLf
        html &= "</td><td align=" & Chr(34) & "right" & Chr(34) & "><input type=" & Chr(34) & "button" & Chr(34) & " style=" & Chr(34) & "width: auto !IMPORTANT; width:100px; min-width: 100px;" & Chr(34) & " "
        html &= "onclick=" & Chr(34) & "SetTitle('studysubmit')" & Chr(34) & " value=" & Chr(34) & Lanc(94) & Chr(34) & "/></td></tr></table><table>" & vbCrLf
        If t1 = 0 Then
            html &= "<tr><td>" & Lanc(9) & "</td>" & vbCrLf
            html &= "<td><select id=" & Chr(34) & "v_0" & Chr(34) & " style=" & Chr(34) & "width:100%" & Chr(34) & " onchange=" & Chr(34) & "SelectStudy(this.value);" & Chr(34) & ">" & vbCrLf & colsitesec & "</select></td>" & vbCrLf
            html &= "</tr>" & vbCrLf
        End If
        html &= "<tr><td>" & Lanc(84) & "</td><td><input type=" & Chr(34) & "text" & Chr(34) & " id=" & Chr(34) & "v_9" & Chr(34) & " value=" & Chr(34) & Parameters(9) & Chr(34) & " size=" & Chr(34) & "60" & Chr(34) & ss & "/></td></tr>" & vbCrLf
        html &= "<tr><td>" & Lanc(85) & "</td><td><input type=" & Chr(34) & "text" & Chr(34) & " id=" & Chr(34) & "v_10" & Chr(34) & " value=" & Chr(34) & Parameters(10) & Chr(34) & " size=" & Chr(34) & "60" & Chr(34) & ss & "/></td></tr>" & vbCrLf
        ' Each coloured bar toggles the panel below it through SetTable; panel 1 holds the two
        ' site columns.
        html &= "<table width=" & Chr(34) & "100%" & Chr(34) & " bgcolor=" & Chr(34) & "C0D0D0" & Chr(34) & " onclick=" & Chr(34) & "SetTable('1');" & Chr(34) & ">" & vbCrLf
        html &= "<tr><td><img id=" & Chr(34) & "pb1" & Chr(34) & " />" & Lanc(126) & "</td></tr></table>" & vbCrLf
        html &= "<table id=" & Chr(34) & "pn1" & Chr(34) & "><tr><td></td></tr>" & vbCrLf
        html &= "<tr><td></td><td>" & Lanc(86) & "</td><td>" & Lanc(87) & "</td></tr>"

        If colsitepri <> "" Then
            html &= "<tr><td>" & Lanc(6) & "</td>" & vbCrLf
            ' After a site is copied the picker resets to the placeholder, so the same site can be
            ' chosen again; when editing, SelectStudy(0) then detaches the form from the stored
            ' record.
            html &= "<td><select style=" & Chr(34) & "width:100%" & Chr(34) & " onchange=" & Chr(34) & "SelectSite(this.value,12);this.selectedIndex=0;" & javas & Chr(34) & ">" & vbCrLf & colsitepri & "</select></td>" & vbCrLf
            html &= "<td><select id=" & Chr(34) & "s1" & Chr(34) & " style=" & Chr(34) & "width:100%" & Chr(34) & " onchange=" & Chr(34) & "SelectSite(this.value,24);this.selectedIndex=0;" & javas & Chr(34) & ">" & vbCrLf & colsitepri & "</select></td></tr>" & vbCrLf
        End If
        html &= "<tr><td><input id=" & Chr(34) & "s2" & Chr(34) & " type=" & Chr(34) & "button" & Chr(34) & " style=" & Chr(34) & "width:100%" & Chr(34) & " onclick=" & Chr(34) & "SwapSites();" & javas & Chr(34) & " value=" & Chr(34) & Lanc(92) & Chr(34) & "></td>"
        ' The two position buttons set v_11 to 1 or 2 before sending 'position', so the map opens
        ' on that site's coordinates and its result is written back to the same site.
        html &= "<td><input type=" & Chr(34) & "button" & Chr(34) & " style=" & Chr(34) & "width:100%" & Chr(34) & " onclick=" & Chr(34) & "form1.site.value='1';SetTitle('position');" & Chr(34) & " value=" & Chr(34) & Lanc(48) & Chr(34) & "/></td>" & vbCrLf
        html &= "<td><input id=" & Chr(34) & "s3" & Chr(34) & " type=" & Chr(34) & "button" & Chr(34) & " style=" & Chr(34) & "width:100%" & Chr(34) & " onclick=" & Chr(34) & "form1.site.value='2';SetTitle('position');" & Chr(34) & " value=" & Chr(34) & Lanc(48) & Chr(34) & "/></td></tr>" & vbCrLf
        ' First-block rows pair field n+12 (site 1) with n+24 (site 2). Offsets 2, 3, 5 and 11 are
        ' hidden; the rest take labels from Lanc(88) upward, jumping to 100 at offset 7, so
        ' offsets 0, 1, 4 and 6 use Lanc(88) to Lanc(91) and offsets 7 to 10 use Lanc(100) to
        ' Lanc(103).
        j = 88
        For n = 0 To 11
            If n = 2 Or n = 3 Or n = 5 Or n = 11 Then
                html &= "<input type=" & Chr(34) & "hidden" & Chr(34) & " id=" & Chr(34) & "v_" & CStr(n + 12) & Chr(34) & "/>"
                html &= "<input type=" & Chr(34) & "hidden" & Chr(34) & " id=" & Chr(34) & "v_" & CStr(n + 24) & Chr(34) & "/>" & vbCrLf
            Else
                If n = 7 Then j = 100
                If n = 8 Then
                    ' Offset 8 (v_20 and v_32) is a choice from AntennaList, split on '|', instead
                    ' of a text field.
                    Dim ant = Split(AntennaList(), "|")
                    html &= "<tr><td>" & Lanc(j) & "</td><td><select style=" & Chr(34) & "width:100%" & Chr(34) & " id=" & Chr(34) & "v_20" & Chr(34) & ss & ">" & vbCrLf
                    For c1 = 0 To UBound(ant)
                        html &= "<option value=" & Chr(34) & ant(c1) & Chr(34) & ">" & ant(c1) & "</option>" & vbCrLf
                    Next
                    html &= "</select></td><td><select style=" & Chr(34) & "width:100%" & Chr(34) & " id=" & Chr(34) & "v_32" & Chr(34) & ss & ">" & vbCrLf
                    For c1 = 0 To UBound(ant)
                        html &= "<option value=" & Chr(34) & ant(c1) & Chr(34) & ">" & ant(c1) & "</option>" & vbCrLf
                    Next
                    html &= "</select></td></tr>" & vbCrLf
                Else
                    html &= "<tr><td>" & Lanc(j) & "</td><td><input type=" & Chr(34) & "text" & Chr(34) & " id=" & Chr(34) & "v_" & CStr(n + 12) & Chr(34) & " size=" & Chr(34) & "30" & Chr(34) & ss & "/>"
                    html &= "</td><td><input type=" & Chr(34) & "text" & Chr(34) & " id=" & Chr(34) & "v_" & CStr(n + 24) & Chr(34) & " size=" & Chr(34) & "30" & Chr(34) & ss & "/></td></tr>" & vbCrLf
                End If
                j = j + 1
            End If
        Next
        html &= "</table><table width=" & Chr(34) & "100%" & Chr(34) & " bgcolor=" & Chr(34) & "D0C0C0" & Chr(34) & " onclick=" & Chr(34) & "SetTable('2');" & Chr(34) & ">" & vbCrLf
        html &= "<tr><td><img id=" & Chr(34) & "pb2" & Chr(34) & " />" & Lanc(127) & "</td></tr></table>" & vbCrLf
        html &= "<table id=" & Chr(34) & "pn2" & Chr(34) & "><tr><td></td><td><input type=" & Chr(34) & "button" & Chr(34) & " onclick=" & Chr(34) & "SetTitle('InitFx');" & Chr(34) & " / value=" & Chr(34) & Lanc(125) & Chr(34) & " style=" & Chr(34) & "width:100%" & Chr(34) & "></td></tr>" & vbCrLf
        'Second block
        For n = 36 To maxprm
            ' The second block continues j at 104 (Lanc(104) for field 36) and advances it for
            ' every n, hidden fields included, so labels stay tied to field numbers. Fields 37,
            ' 42, 43, 44 and 52 are selects, field 38 has a button that opens StatisticSet, and
            ' field 44 closes panel 2 and opens panel 3.
            If n = 37 Then

                html &= "<tr><td>" & Lanc(j) & "</td><td><select  style=" & Chr(34) & "width:100%" & Chr(34) & " id=" & Chr(34) & "v_37" & Chr(34) & ss & ">" & vbCrLf
                For c1 = 0 To 1
                    html &= "<option value=" & Chr(34) & CStr(c1) & Chr(34) & ">" & Lanc(134 + c1) & "</option>" & vbCrLf
                Next
                html &= "</select></td><td></td></tr>" & vbCrLf
            ElseIf n = 38 Then
                html &= "<tr id=" & Chr(34) & "t_" & n & Chr(34) & "><td>" & Lanc(j) & "</td><td><input type=" & Chr(34) & "text" & Chr(34) & " id=" & Chr(34) & "v_" & CStr(n) & Chr(34) & " size=" & Chr(34) & "30" & Chr(34) & ss & "/></td>" & vbCrLf
                ' The + button sends setstat with all current values, so the handler has the whole
                ' form when it opens StatisticSet.
                html &= "<td><input type=" & Chr(34) & "button" & Chr(34) & " value=" & Chr(34) & " + " & Chr(34) & " onclick=" & Chr(34) & "SetTitle('setstat')" & Chr(34) & "/></td></tr>" & vbCrLf

            ElseIf n = 42 Then
                html &= "<tr><td>" & Lanc(j) & "</td><td><select style=" & Chr(34) & "width:100%" & Chr(34) & " id=" & Chr(34) & "v_42" & Chr(34) & ss & ">" & vbCrLf
                For c1 = 1 To 7
                    html &= "<option value=" & Chr(34) & CStr(c1) & Chr(34) & ">" & Lanc(135 + c1) & "</option>" & vbCrLf
                Next
                html &= "</select></td><td></td></tr>" & vbCrLf
            ElseIf n = 43 Then
                html &= "<tr><td>" & Lanc(j) & "</td><td><select  style=" & Chr(34) & "width:100%" & Chr(34) & " id=" & Chr(34) & "v_43" & Chr(34) & ss & ">" & vbCrLf
                For c1 = 0 To 1
                    html &= "<option value=" & Chr(34) & CStr(c1) & Chr(34) & ">" & Lanc(143 + c1) & "</option>" & vbCrLf
                Next
                html &= "</select></td><td></td></tr>" & vbCrLf
            ElseIf n = 44 Then
                html &= "<tr><td>" & Lanc(j) & "</td><td><select  style=" & Chr(34) & "width:100%" & Chr(34) & " id=" & Chr(34) & "v_44" & Chr(34) & ss & ">" & vbCrLf
                For c1 = 0 To 1
                    html &= "<option value=" & Chr(34) & CStr(c1) & Chr(34) & ">" & Lanc(143 + c1) & "</option>" & vbCrLf
                Next
                ' The + button beside field 44 sends setland, which opens LandcoverSet with the
                ' current values.
                html &= "</select></td><td><input type=" & Chr(34) & "button" & Chr(34) & " value=" & Chr(34) & " + " & Chr(34) & " onclick=" & Chr(34) & "SetTitle('setland')" & Chr(34) & "/></td></tr>" & vbCrLf


                html &= "</table><table width=" & Chr(34) & "100%" & Chr(34) & " bgcolor=" & Chr(34) & "C0D0D0" & Chr(34) & " onclick=" & Chr(34) & "SetTable('3');" & Chr(34) & ">" & vbCrLf
                html &= "<tr><td><img id=" & Chr(34) & "pb3" & Chr(34) & " />" & Lanc(128) & "</td></tr></table>" & vbCrLf
                html &= "<table id=" & Chr(34) & "pn3" & Chr(34) & "><tr><td></td><td><input type=" & Chr(34) & "button" & Chr(34) & " onclick=" & Chr(34) & "SetTitle('InitTx');" & Chr(34) & " / value=" & Chr(34) & Lanc(125) & Chr(34) & " style=" & Chr(34) & "width:100%" & Chr(34) & "></td></tr>" & vbCrLf

            ElseIf n = 52 Then
                html &= "<tr id=" & Chr(34) & "t_52" & Chr(34) & "><td>" & Lanc(j) & "</td><td><select  style=" & Chr(34) & "width:100%" & Chr(34) & " id=" & Chr(34) & "v_52" & Chr(34) & ss & ">" & vbCrLf
                ' Option values 0 to 6 stand for the listed pixel sizes, from 200 x 200 up to 4000
                ' x 4000.
                html &= "<option value=" & Chr(34) & CStr(0) & Chr(34) & ">200 x 200</option>" & vbCrLf
                html &= "<option value=" & Chr(34) & CStr(1) & Chr(34) & ">400 x 400</option>" & vbCrLf
                html &= "<option value=" & Chr(34) & CStr(2) & Chr(34) & ">600 x 600</option>" & vbCrLf
                html &= "<option value=" & Chr(34) & CStr(3) & Chr(34) & ">800 x 800</option>" & vbCrLf
                html &= "<option value=" & Chr(34) & CStr(4) & Chr(34) & ">1000 x 1000</option>" & vbCrLf
                html &= "<option value=" & Chr(34) & CStr(5) & Chr(34) & ">2000 x 2000</option>" & vbCrLf
                html &= "<option value=" & Chr(34) & CStr(6) & Chr(34) & ">4000 x 4000</option>" & vbCrLf
                html &= "</select></td><td></td></tr>" & vbCrLf
            ElseIf n > 56 Then
                ' Fields after 56, the panel states among them, are hidden inputs; the first of
                ' them closes panel 3's table.
                If n = 57 Then html &= "</table>"
                html &= "<input type=" & Chr(34) & "hidden" & Chr(34) & " id=" & Chr(34) & "v_" & n & Chr(34) & "/>" & vbCrLf
            Else
                ' Ordinary rows carry a z_n cell that dodbm fills for the fields it handles, and
                ' each of these text fields calls dodbm on key release.
                html &= "<tr id=" & Chr(34) & "t_" & n & Chr(34) & "><td>" & Lanc(j) & "</td><td><input type=" & Chr(34) & "text" & Chr(34) & " id=" & Chr(34) & "v_" & CStr(n) & Chr(34) & " size=" & Chr(34) & "30" & Chr(34) & ss & col & "/></td><td id=" & Chr(34) & "z_" & CStr(n) & Chr(34) & " align=" & Chr(34) & "right" & Chr(34) & "></td></tr>" & vbCrLf
            End If
            j = j + 1
        Next
        html &= "</form></body></html>"

        WriteToDoc(html)
        WebBrowser1.ScrollBarsEnabled = True
        WebBrowser1.Navigate(DocFile)
        WebBrowser1.Visible = True
    End Sub
    ''' <summary>
    ''' Builds one map showing every stored study and site: link studies as lines with a popup,
    ''' coverage studies as image overlays when the image file exists, and sites as markers. It
    ''' tracks the extreme coordinates of everything drawn to choose the centre and zoom.
    ''' </summary>
    Sub Multiple()
        Dim prbl As Boolean, t1$, html$, col$, t%
        Dim cartlink$ = "", cartcov$ = "", ymed# = 0, xmed# = 0, zoom As Integer, a() As String, s1#, s2#, s3#, s4#, xl#, xr#, yd#, yu#
        Dim sm$ = "", sl$ = "", ssi$ = "", b() As String, b1%, i%, maxmap%
        Dim lstar% = 0, sstar = 0, mstar%
        On Error Resume Next
        ' When the stored user setting equals one fixed name, the page swaps its header, back
        ' button and print button for fixed branding and links.
        prbl = GetRmSetting("user", "") = "velrano"
        col = ""
        ' The bounds start inverted (xl 90 and xr -90 for latitude, yu 180 and yd -180 for
        ' longitude) so the first point drawn sets them.
        yu = 180 : xl = 90 : yd = -180 : xr = -90
        ' Each list starts with an empty option, so none of the three selects is empty.
        sm = sm & "<option></option>" & vbCrLf
        sl = sl & "<option></option>" & vbCrLf
        ssi = ssi & "<option></option>" & vbCrLf
        t1 = LoadStudies()
        If t1 <> "" Then
            a = Split(t1$, vbCrLf)
            For t = LBound(a) To UBound(a)
                t1 = a(t)
                If t1 <> "" Then
                    b = Split(t1, Chr(9))
                    ' A row needs at least 56 fields because b(55), the study type, decides the
                    ' drawing: 1 draws a link, any other value a coverage overlay.
                    If UBound(b) > 54 Then
                        If CDbl(b(55)) = 1 Then
                            sl = sl & "<option selected>" & b(0) & "</option>" & vbCrLf
                            ' A link's two endpoints are b(3), b(4) and b(15), b(16), which are
                            ' v_12, v_13 and v_24, v_25 on the study form.
                            s1 = ToNumber(b(3))
                            s2 = ToNumber(b(4))
                            s3 = ToNumber(b(15))
                            s4 = ToNumber(b(16))
                            ' The profile image path puts field 42 (v_51) between "RmWeb" and
                            ' "Path.png" under Studies; separators are turned into '/' so the
                            ' string works as a relative URL in the page.
                            t1 = col & "Studies" & PdS & "RmWeb" & b(42) & "Path.png"
                            b1 = Len(t1$)
                            For i% = 1 To b1
                                If Mid(t1, i%, 1) = PdS Then Mid(t1, i%, 1) = "/"
                            Next

                            cartlink = cartlink & "txt[" & lstar & "]='<table><tr><td colspan=3><img src=" & Chr(34) & t1 & Chr(34) & " width=" & Chr(34) & "450px" & Chr(34) & " height=" & Chr(34) & "150px" & Chr(34) & "/></td></tr><tr>"
                            cartlink = cartlink & "<td align=" & Chr(34) & "left" & Chr(34) & ">" & Trim(b(7)) & "</td><td align=" & Chr(34) & "center" & Chr(34) & ">" & Trim(b(0)) & "</td><td align=" & Chr(34) & "right" & Chr(34) & ">" & Trim(b(19)) & "</td></tr></table>';" & vbCrLf
                            cartlink = cartlink & "link[" & lstar & "]=addline(map," & Str(s1) & "," & Str(s2) & "," & Str(s3) & "," & Str(s4) & ",txt[" & lstar & "]);"
                            lstar = lstar + 1
                        Else
                            ssi = ssi & "<option>" & b(0) & "</option>" & vbCrLf
                            ' Coverage bounds come from fields 51 to 54 (v_60 to v_63): fields 51
                            ' and 52 enter the latitude bounds and 53 and 54 the longitude bounds,
                            ' while addimage receives them in the order 51, 53, 52, 54.
                            s1 = ToNumber(b(51))
                            s3 = ToNumber(b(52))
                            s2 = ToNumber(b(53))
                            s4 = ToNumber(b(54))
                            t1 = col & "Studies" & PdS & "RmWeb" & b(42) & "Cov.png"
                            b1 = Len(t1$)
                            For i% = 1 To b1
                                If Mid(t1, i%, 1) = PdS Then Mid(t1, i%, 1) = "/"
                            Next
                            ' An overlay is added only if its image file exists, whereas link
                            ' lines are added without such a check.
                            If File.Exists(t1) Then
                                cartcov = cartcov & "cover[" & sstar & "] = addimage(map, " & Chr(34) & t1 & Chr(34) & "," & Str(s1) & "," & Str(s2) & "," & Str(s3) & "," & Str(s4) & ");" & vbCrLf
                                sstar = sstar + 1
                            End If
                        End If
                        ' Both endpoints widen the bounds: s1 and s3 update the latitude range xl
                        ' to xr, and s2 and s4 the longitude range yu to yd.
                        If s1 > xr Then xr = s1
                        If s1 < xl Then xl = s1
                        If s2 > yd Then yd = s2
                        If s2 < yu Then yu = s2
                        If s3 > xr Then xr = s3
                        If s3 < xl Then xl = s3
                        If s4 > yd Then yd = s4
                        If s4 < yu Then yu = s4
                    End If
                End If
            Next
        End If
        ' Overlay calls are placed ahead of link and marker calls in the generated init function.
        cartlink = cartcov & cartlink

        t1 = LoadSites()
        If t1 <> "" Then
            Dim s = Split(t1, vbCrLf)
            For t = LBound(s) To UBound(s)
                t1 = s(t)
                If t1 <> "" Then
                    b = Split(t1, Chr(9))
                    If UBound(b) > 5 Then
                        sm = sm & "<option selected>" & b(4) & "</option>" & vbCrLf
                        s1 = ToNumber(b(0))
                        s2 = ToNumber(b(1))
                        t1 = "250px"
                        ' A description longer than two characters that starts with '$' followed
                        ' by a single digit from 2 to 8 sets the popup width in hundreds of
                        ' pixels, so "$3..." gives 300px, and is shortened with Mid before
                        ' display; anything else keeps 250px.
                        If Len(b(5)) > 2 Then
                            t1 = Mid$(b(5), 1, 1)
                            If t1 = "$" Then
                                t1 = Mid$(b(5), 2, 1)
                                If t1 > "1" And t1 < "9" Then
                                    t1 = t1 & "00px"
                                    b(5) = Mid(b(5), 2, Len(b(5)) - 2)
                                Else
                                    t1 = "250px"
                                End If
                                b(5) = Mid(b(5), 2, Len(b(5)) - 2)
                            Else
                                t1 = "250px"
                            End If
                        End If
                        cartlink = cartlink & "txtm[" & mstar & "]='<table width=" & Chr(34) & t1 & Chr(34) & "><tr bgcolor=silver><th>" & b(4) & "</th></tr><tr><td>" & b(5) & "</td></tr></table>';"
                        ' Each site becomes a marker at b(0), b(1) with its name b(4) and the
                        ' popup text just built.
                        cartlink = cartlink & "marker[" & mstar & "]=addmarker(map,4," & Str(s1) & "," & Str(s2) & ",""" & b(4) & """, txtm[" & mstar & "]);" & vbCrLf
                        If s1 > xr Then xr = s1
                        If s1 < xl Then xl = s1
                        If s2 > yd Then yd = s2
                        If s2 < yu Then yu = s2
                        mstar = mstar + 1
                    End If
                End If
            Next
        End If

        ' The centre is the midpoint of the latitude and longitude bounds.
        xmed = (xl + xr) / 2
        ymed = (yu + yd) / 2
        ' The span is the larger of the latitude extent and half the longitude extent, times 1.81,
        ' stored as an Integer; the ladder maps it to a zoom, minus 1. For example 10° of latitude
        ' and 4° of longitude give max(10, 2) × 1.81 = 18.1, stored as 18, which is over 16 so
        ' zoom 5, then 4. With nothing drawn the bounds stay inverted, the span is negative, the
        ' zoom ends at 9 and the centre is 0, 0.
        zoom = 1.81 * Math.Max(xr - xl, (yd - yu) * (1 / 2))
        If zoom > 64 Then zoom = 3 Else If zoom > 32 Then zoom = 4 Else If zoom > 16 Then zoom = 5 Else If zoom > 8 Then zoom = 6 Else If zoom > 4 Then zoom = 7 Else If zoom > 2 Then zoom = 8 Else If zoom > 1 Then zoom = 9 Else zoom = 10
        zoom = zoom - 1
        html = HtmlHeader()
        html = html & My.Resources.TextJs1 & vbCrLf

        html = html & "<script language=" & Chr(34) & "javascript" & Chr(34) & " type=" & Chr(34) & "text/javascript" & Chr(34) & ">" & vbCrLf
        html = html & "mapkey='YOUR_MAP_KEY';"
        'On Load
        html = html & "function init(create)" & vbCrLf & "{" & vbCrLf & cartlink & vbCrLf
        'To create very first time
        html = html & "if(create){ var popup=addpopup(map);" & vbCrLf
        html = html & "}}" & vbCrLf
        html = html & "</script>" & vbCrLf
        html = html & "</head>" & vbCrLf
        ' initialize receives the computed centre and zoom and the stored home map type, while the
        ' map-type select below preselects Parameters(4).
        html = html & "<body style=" & Chr(34) & "margin: 1px;" & Chr(34) & " bgcolor=silver onload=" & Chr(34) & "initialize(" & Str(xmed) & "," & Str(ymed) & "," & zoom & ",2," & GetRmSetting("HomeType", "0") & ")" & Chr(34) & ">" & vbCrLf
        html = html & "<div id=" & Chr(34) & "map_canvas" & Chr(34) & " style=" & Chr(34) & "width:100%;height:75vh" & Chr(34) & "></div>" & vbCrLf
        html = html & "<div style=" & Chr(34) & "width:100%;height:25%;" & Chr(34) & "><form name=" & Chr(34) & "form1" & Chr(34) & ">" & vbCrLf
        html = html & "<table width=" & Chr(34) & "100%" & Chr(34) & "><tr><th bgcolor=" & Chr(34) & "A0A0A0" & Chr(34) & "><img src="
        If prbl = True Then
            html = html & Chr(34) & "obnodex.gif" & Chr(34) & "><br>Club Radio Exemple" & vbCrLf
        Else
            html = html & ImageToBase64String(My.Resources.b06.ToBitmap) & "> " & Lanc(10) & vbCrLf
        End If
        html = html & "</th></tr></table><table width=" & Chr(34) & "100%" & Chr(34) & " bgcolor=" & Chr(34) & "D0C0C0" & Chr(34) & "><tr><td align=" & Chr(34) & "left" & Chr(34) & " width=" & Chr(34) & "33%" & Chr(34) & ">"
        If prbl = True Then
            html = html & "<a href=" & Chr(34) & "http://www.clubradio.example" & Chr(34) & ">Retour à www.clubradio.example</a>" & vbCrLf
        Else
            html = html & "<input type=" & Chr(34) & "button" & Chr(34) & " onclick=" & Chr(34) & "document.title='main'" & Chr(34) & " value=" & Chr(34) & Lanc(40) & Chr(34) & "/>" & vbCrLf
        End If
        html = html & "</td><td><select onchange=" & Chr(34) & "javascript:switchtiles(parseInt(this.value));" & Chr(34) & ">"

        If InStr(LCase$(Decrypt(GetRmSetting("freq", ""))), "all") > 0 Then
            maxmap = 9
        Else
            maxmap = 6
        End If
        For i = 0 To maxmap
            html &= "<Option value=" & Chr(34) & CStr(i) & Chr(34) & " "
            If i = Val(Parameters(4)) Then html &= "selected"
            html &= ">"
            If i = 3 Then
                html &= "USGS Topo"
            ElseIf i = 4 Then
                html &= "USGS Sat"
            ElseIf i = 5 Then
                html &= "OpenTopoMap"
            ElseIf i = 6 Then
                html &= Lanc(55)
            ElseIf i = 7 Then
                html &= Lanc(55) & " (midebex)"
            ElseIf i = 8 Then
                html &= "Google Road"
            ElseIf i = 9 Then
                html &= "Google Sat"
            Else
                html &= Lanc(52 + i)
            End If
            html &= "</Option>"
        Next
        html = html & "</Select>"
        html = html & "</td><td align=" & Chr(34) & "center" & Chr(34) & " width=" & Chr(34) & "33%" & Chr(34) & ">"
        If prbl = True Then
            html = html & "Propuls&eacute; par <a href=" & Chr(34) & "http://www.radiomap.example" & Chr(34) & ">Radio Mobile</a>" & vbCrLf
        Else
            html = html & "<input type=" & Chr(34) & "button" & Chr(34) & " onclick=" & Chr(34) & "document.title='print'" & Chr(34) & " value=" & Chr(34) & Lanc(189) & Chr(34) & "/>" & vbCrLf
        End If
        html = html & "</td><td align=" & Chr(34) & "right" & Chr(34) & " width=" & Chr(34) & "33%" & Chr(34) & "><input type=" & Chr(34) & "button" & Chr(34) & "  style=" & Chr(34) & "width: auto !IMPORTANT; width:100px; min-width: 100px;" & Chr(34) & " "
        html = html & "onclick=" & Chr(34) & "multi();" & Chr(34) & " value=" & Chr(34) & Lanc(75) & Chr(34) & "/></td></tr></table>" & vbCrLf
        html = html & "<table id=" & Chr(34) & "t1" & Chr(34) & " width=" & Chr(34) & "100%" & Chr(34) & "><tr><td>" & Lanc(186) & "</td><td>" & Lanc(187) & "</td><td>" & Lanc(188) & "</td></tr><tr><td valign=" & Chr(34) & "top" & Chr(34) & ">" & vbCrLf
        ' Each list's size is its item count plus one for the empty option; site and link options
        ' are emitted selected, coverage options are not.
        If sm <> "" Then html = html & "<select id=" & Chr(34) & "sm" & Chr(34) & " multiple style=" & Chr(34) & "width:100%" & Chr(34) & " size=" & mstar + 1 & ">" & sm & "</select></td><td valign=" & Chr(34) & "top" & Chr(34) & ">" & vbCrLf
        If sl <> "" Then html = html & "<select id=" & Chr(34) & "sl" & Chr(34) & " multiple style=" & Chr(34) & "width:100%" & Chr(34) & " size=" & lstar + 1 & ">" & sl & "</select></td><td valign=" & Chr(34) & "top" & Chr(34) & ">" & vbCrLf
        If ssi <> "" Then html = html & "<select id=" & Chr(34) & "sc" & Chr(34) & " multiple style=" & Chr(34) & "width:100%" & Chr(34) & " size=" & sstar + 1 & ">" & ssi & "</select>" & vbCrLf
        html = html & "</td></tr></table></form></div></body></html>"
        ' This page is written to FilePrefix.htm in the start-up folder rather than to DocFile, so
        ' the relative Studies/... image paths resolve against that folder.
        t1 = Application.StartupPath & PdS & FilePrefix & ".htm"
        File.WriteAllText(t1, html)

        WebBrowser1.ScrollBarsEnabled = True
        WebBrowser1.Navigate(t1)
        WebBrowser1.Visible = True
    End Sub
    ''' <summary>
    ''' Shows the pattern image of one antenna, chosen from AntennaList in s2, in standard or
    ''' verbose form chosen in s1. Any change hides the current image and sends
    ''' antenna|^name|^true-or-false, so Parameters(1) and Parameters(2) are refreshed and this page
    ''' is rebuilt.
    ''' </summary>
    Sub Antennae()
        Dim s() As String, ss As String, html$, n%
        Dim standard$ = "", verbose$ = ""
        On Error Resume Next
        ss = "onchange=" & Chr(34) & "document.getElementById('im1').style.visibility='hidden';document.title='antenna|^'+document.getElementById('s2').value+'|^'+document.getElementById('s1').value;" & Chr(34)
        html = HtmlHeader()
        html = html & "</head><body bgcolor=silver><form name=" & Chr(34) & "form1" & Chr(34) & ">" & vbCrLf
        html = html & "<table width=" & Chr(34) & "100%" & Chr(34) & " bgcolor=" & Chr(34) & "A0A0A0" & Chr(34) & ">" & vbCrLf
        html &= "<tr><th><img src="
        html &= ImageToBase64String(My.Resources.b07.ToBitmap) & "> " & Lanc(11) & "</th></tr></table>" & vbCrLf

        html = html & "<table width=" & Chr(34) & "100%" & Chr(34) & "><tr><td align=" & Chr(34) & "left" & Chr(34) & "><input type=" & Chr(34) & "button" & Chr(34) & " onclick=" & Chr(34) & "document.title='main';" & Chr(34) & " value=" & Chr(34) & Lanc(40) & Chr(34) & "/>"
        If Parameters(2) = "true" Then
            verbose = "selected"
        Else
            standard = "selected"
        End If
        html &= "<select id=" & Chr(34) & "s1" & Chr(34) & " " & ss & "><option value=" & Chr(34) & "false" & Chr(34) & " " & standard & ">" & Lanc(134) & "</option><option value=" & Chr(34) & "true" & Chr(34) & " " & verbose & ">" & Lanc(135) & "</option></select></td>" & vbCrLf
        s = Split(AntennaList(), "|")
        html &= "<td align=" & Chr(34) & "right" & Chr(34) & "><select id=" & Chr(34) & "s2" & Chr(34) & " style=" & Chr(34) & "width:200px" & Chr(34) & " " & ss & ">" & vbCrLf
        For n = 0 To UBound(s)
            ' Option values are lower-cased and compared with Parameters(1) without regard to
            ' case, so the "Omni" set by main_7 selects an entry named omni in any letter case.
            html &= "<option value=" & Chr(34) & LCase$(s(n)) & Chr(34) & " "
            If LCase$(s(n)) = LCase$(Parameters(1)) Then html &= "selected"
            html &= ">" & s(n) & "</option>" & vbCrLf
        Next
        html &= "<input type=" & Chr(34) & "button" & Chr(34) & " onclick=" & Chr(34) & "document.title='print'" & Chr(34) & " value=" & Chr(34) & Lanc(189) & Chr(34) & "/>" & vbCrLf
        ' AntImage gets the antenna name, the verbose flag (True only for the exact text "true")
        ' and the file RmTemp & "RmWebAnt.png", and its return value becomes the img source;
        ' FormClosed deletes RmWeb* files in RmTemp on exit.
        html &= "</td></tr><tr><td colspan=" & Chr(34) & "2" & Chr(34) & " align=" & Chr(34) & "center" & Chr(34) & "><img id=" & Chr(34) & "im1" & Chr(34) & " src=" & AntImage(Parameters(1), 0, 0, Parameters(2) = "true", RmTemp & "RmWebAnt.png") & " /></td></tr></table></form></body></html>"
        WriteToDoc(html)
        WebBrowser1.ScrollBarsEnabled = True
        WebBrowser1.Navigate(DocFile)
        WebBrowser1.Visible = True
    End Sub
    ''' <summary>
    ''' Edits field 38, kept as four '+'-separated parts: a mode from 0 to 3 and three percentages;
    ''' all other parameters ride along as hidden fields so the round trip keeps the whole study.
    ''' </summary>
    Sub StatisticSet()
        Dim s() As String, maxprm As Integer = UBound(Parameters), html$, n%, j%
        On Error Resume Next
        html = HtmlHeader()
        html &= "<script language=" & Chr(34) & "javascript" & Chr(34) & " type=" & Chr(34) & "text/javascript" & Chr(34) & ">function SetTitle(arg){" & vbCrLf
        html &= "var i; for(i=1;i<38;++i) arg=arg+'|^'+document.getElementById('v_'+i).value;" & vbCrLf
        html &= "arg=arg+'|^'+document.getElementById('p_0').value;"
        ' Field 38 is rebuilt as p_0 followed by p_1 to p_3, each clamped to 0.001..99.999; mode 1
        ' with 50, 120 and 0 sends "1+50+99.999+0.001".
        html &= "for(i=1;i<=3;++i) arg=arg+'+'+Math.max(0.001,Math.min(99.999,document.getElementById('p_'+i).value))" & vbCrLf
        html &= "for(i=39;i<=" & maxprm & ";++i) arg=arg+'|^'+document.getElementById('v_'+i).value;" & vbCrLf
        html &= "document.title=arg;document.form1.disabled=1;}</script>" & vbCrLf
        html &= "</head><body bgcolor=silver><form name=" & Chr(34) & "form1" & Chr(34) & ">" & vbCrLf
        html &= "<table width=" & Chr(34) & "100%" & Chr(34) & " bgcolor=" & Chr(34) & "A0A0A0" & Chr(34) & "><tr><th><img src=" & vbCrLf
        Select Case LCase$(Parameters(0))
            Case "nlink"
                html &= ImageToBase64String(My.Resources.b03.ToBitmap) & "> " & Lanc(7)
            Case "ncov"
                html &= ImageToBase64String(My.Resources.b04.ToBitmap) & "> " & Lanc(8)
            Case Else
                html &= ImageToBase64String(My.Resources.b05.ToBitmap) & "> " & Lanc(9)
        End Select
        html &= " - " & Lanc(106) & "</th></tr></table>" & vbCrLf
        ' Cancel sends LandCancel with no values, so the handler returns to Studies with the
        ' previous Parameters.
        html &= "<table width=" & Chr(34) & "100%" & Chr(34) & "><tr><td align=" & Chr(34) & "left" & Chr(34) & "><input type=" & Chr(34) & "button" & Chr(34) & " onclick=" & Chr(34) & "document.title='LandCancel';" & Chr(34) & " value=" & Chr(34) & Lanc(28) & Chr(34) & "></input></td>" & vbCrLf
        html &= "<td align=" & Chr(34) & "right" & Chr(34) & "><input type=" & Chr(34) & "button" & Chr(34) & "  style=" & Chr(34) & "width: auto !IMPORTANT; width:100px; min-width: 100px;" & Chr(34) & " "
        html &= "onclick=" & Chr(34) & "SetTitle('StatSubmit')" & Chr(34) & " value=" & Chr(34) & Lanc(29) & Chr(34) & "/></td><tr></tr></table>" & vbCrLf
        html &= "<table>" & vbCrLf
        ' Every index except 38 becomes a hidden v_n, including v_0, which SetTitle does not send.
        For n = 0 To maxprm
            If n = 38 Then
                ' Text shorter than 7 characters or not split into exactly four parts falls back
                ' to "0+50+50+70"; "0+5+5", for example, fails both tests.
                If Len(Parameters(38)) < 7 Then Parameters(38) = "0+50+50+70"
                s = Split(Parameters(38), "+")
                If UBound(s) <> 3 Then
                    Parameters(38) = "0+50+50+70"
                    s = Split(Parameters(38), "+")
                End If
                html &= "<tr><td>" & Lanc(216) & "</td><td><select id=" & Chr(34) & "p_0" & Chr(34) & " style=" & Chr(34) & "width:100%" & Chr(34) & ">" & vbCrLf
                For j = 0 To 3
                    html &= "<option value=" & Chr(34) & CStr(j) & Chr(34)
                    ' The option whose number equals part 0 is preselected; the labels are
                    ' Lanc(220) to Lanc(223).
                    If j = CDbl(s(0)) Then html &= " selected"
                    html &= ">" & Lanc(220 + j) & "</option>" & vbCrLf
                Next
                html &= "</select></td></tr>" & vbCrLf
                For j = 1 To 3
                    html &= "<tr><td>" & Lanc(216 + j) & "</td><td><input type=" & Chr(34) & "text" & Chr(34) & " id=" & Chr(34) & "p_" & CStr(j) & Chr(34) & " value=" & Chr(34) & s(j) & Chr(34) & " /></td></tr>" & vbCrLf
                Next
            Else
                html &= "<input type=" & Chr(34) & "hidden" & Chr(34) & " id=" & Chr(34) & "v_" & CStr(n) & Chr(34) & " value=" & Chr(34) & Parameters(n) & Chr(34) & " /></td>" & vbCrLf
            End If
        Next
        html &= "</table></form></body></html>"
        WriteToDoc(html)
        WebBrowser1.ScrollBarsEnabled = True
        WebBrowser1.Navigate(DocFile)
        WebBrowser1.Visible = True
    End Sub
    ''' <summary>
    ''' Edits two values for each of 15 landcover classes, held in fields 66 to 80 and 81 to 95; row
    ''' k pairs v_(66+k) with v_(81+k) and shows the colour LandcoverColor(k) and label Lanc(192+k),
    ''' while every other parameter is carried in a hidden field.
    ''' </summary>
    Sub LandcoverSet()
        Dim maxprm As Integer = UBound(Parameters), html$, n%, j%
        On Error Resume Next
        html = HtmlHeader()
        html &= "<script language=" & Chr(34) & "javascript" & Chr(34) & " type=" & Chr(34) & "text/javascript" & Chr(34) & ">function SetTitle(arg){"
        html &= "var i; for(i=1;i<=" & maxprm & ";++i) arg=arg+'|^'+document.getElementById('v_'+i).value;"
        html &= "document.title=arg;document.form1.disabled=1;}</script>" & vbCrLf
        html &= "</head><body bgcolor=silver><form name=" & Chr(34) & "form1" & Chr(34) & ">" & vbCrLf
        html &= "<table width=" & Chr(34) & "100%" & Chr(34) & " bgcolor=" & Chr(34) & "A0A0A0" & Chr(34) & "><tr><th><img src=" & vbCrLf
        Select Case LCase$(Parameters(0))
            Case "nlink"
                html &= ImageToBase64String(My.Resources.b03.ToBitmap) & "> " & Lanc(7)
            Case "ncov"
                html &= ImageToBase64String(My.Resources.b04.ToBitmap) & "> " & Lanc(8)
            Case Else
                html &= ImageToBase64String(My.Resources.b05.ToBitmap) & "> " & Lanc(9)
        End Select
        html &= " - " & Lanc(191) & "</th></tr></table>" & vbCrLf
        html &= "<table width=" & Chr(34) & "100%" & Chr(34) & "><tr><td align=" & Chr(34) & "left" & Chr(34) & "><input type=" & Chr(34) & "button" & Chr(34) & " onclick=" & Chr(34) & "document.title='LandCancel';" & Chr(34) & " value=" & Chr(34) & Lanc(28) & Chr(34) & "></input></td>" & vbCrLf
        html &= "<td align=" & Chr(34) & "right" & Chr(34) & "><input type=" & Chr(34) & "button" & Chr(34) & "  style=" & Chr(34) & "width: auto !IMPORTANT; width:100px; min-width: 100px;" & Chr(34) & " "
        html &= "onclick=" & Chr(34) & "SetTitle('LandSubmit')" & Chr(34) & " value=" & Chr(34) & Lanc(29) & Chr(34) & "/></td><tr></tr></table>" & vbCrLf
        html &= "<table><tr bgcolor=" & Chr(34) & "A0A0A0" & Chr(34) & "><td>" & Lanc(209) & "</td><td>" & Lanc(210) & "</td><td>" & Lanc(211) & "</td><td>" & Lanc(212) & "</td></tr>" & vbCrLf
        Dim k% = 0
        For n = 0 To maxprm
            ' Indices 81 to 95 fall inside this range but emit nothing themselves, because each
            ' was already written beside its partner 15 below.
            If n > 65 And n < 96 Then
                If n < 81 Then
                    ' Hex of ToArgb gives AARRGGBB and Substring(2) drops the alpha, so opaque
                    ' green FF00FF00 becomes 00FF00.
                    html &= "<tr><td bgcolor=" & Chr(34) & Hex$(LandcoverColor(k).ToArgb).Substring(2) & Chr(34) & "></td><td>" & Lanc(k + 192) & "</td>"
                    html &= "<td><input type=" & Chr(34) & "text" & Chr(34) & " id=" & Chr(34) & "v_" & CStr(n) & Chr(34) & " value=" & Chr(34) & Parameters(n) & Chr(34) & " /></td>"
                    html &= "<td><input type=" & Chr(34) & "text" & Chr(34) & " id=" & Chr(34) & "v_" & CStr(n + 15) & Chr(34) & " value=" & Chr(34) & Parameters(n + 15) & Chr(34) & " /></td>"
                    html &= "</tr>" & vbCrLf
                    k = k + 1
                End If
            Else
                html &= "<input type=" & Chr(34) & "hidden" & Chr(34) & " id=" & Chr(34) & "v_" & CStr(n) & Chr(34) & " value=" & Chr(34) & Parameters(n) & Chr(34) & " /></td>" & vbCrLf
            End If
        Next
        html &= "</table></form></body></html>"
        WriteToDoc(html)
        WebBrowser1.ScrollBarsEnabled = True
        WebBrowser1.Navigate(DocFile)
        WebBrowser1.Visible = True
    End Sub
    ''' <summary>
    ''' Sets up shared state before the first page: the path separator, SetWebKey, the language, the
    ''' data folders (geodata under the start-up folder when unset), the download site and the file
    ''' prefix, then shows the menu. PdS is set first because the default folders are built with it.
    ''' </summary>
    Sub New()
        ' Cet appel est requis par le concepteur.
        InitializeComponent()
        ' Ajoutez une initialisation quelconque après l'appel InitializeComponent().
        PdS = Path.DirectorySeparatorChar
        SetWebKey(11000)
        InitLanguage(GetRmSetting("HomeLanguage", "eng"))
        SrtmPath = GetRmSetting("SrtmPath", "")
        LcvPath = GetRmSetting("LcvPath", "")
        If Trim(SrtmPath) = "" Then SrtmPath = Application.StartupPath & PdS & "geodata"
        If Trim(LcvPath) = "" Then LcvPath = Application.StartupPath & PdS & "geodata"
        DownSite = GetRmSetting("DownSite", CStr(InitDownSite(0)))
        FilePrefix = GetRmSetting("FilePrefix", "RmWeb")
        MainMenu()
    End Sub

    ''' <summary>
    ''' Deletes the RmWeb* files in RmTemp on exit, such as the antenna image written by Antennae.
    ''' </summary>
    Private Sub Form1_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Kill(RmTemp & "RmWeb*.*")
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        On Error Resume Next
        ' Closing is cancelled when the user answers No; main_9 relies on this confirmation after
        ' calling Close.
        e.Cancel = MsgBox(Lanc(13), MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.No
    End Sub
    ''' <summary>
    ''' Central dispatcher for every page signal. Static OldTitle ignores a title equal to the last
    ''' one handled, so only real changes trigger work.
    ''' </summary>
    Private Sub WebBrowser1_DocumentTitleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles WebBrowser1.DocumentTitleChanged
        Static OldTitle$ = ""
        Dim b() As String, i%
        On Error Resume Next
        If WebBrowser1.DocumentTitle <> OldTitle Then
            OldTitle = WebBrowser1.DocumentTitle
            If OldTitle <> "" Then
                b = Split(OldTitle, "|^")
                ' Fields 1 onward overwrite Parameters one to one; fields beyond the array are
                ' dropped and fields a title does not carry leave earlier values in place, which
                ' is how pages that send only a few values keep the rest.
                For i% = 1 To Math.Min(UBound(b), UBound(Parameters))
                    Parameters(i%) = CleanQuote(b(i%))
                Next
                ' An empty Parameters(66) means the landcover table has not been filled, so
                ' InitLandcover is called before any screen reads it.
                If Parameters(66) = "" Then InitLandcover()
                ' The command word is compared in lower case, so pages may send 'Main_3' or
                ' 'SetSubmit'.
                Select Case LCase$(b(0))
                    Case "main"
                        MainMenu()
                    Case "login"
                        ' A language different from the stored one only switches the language; the
                        ' credentials reach RequestKey only when the language is unchanged.
                        If Parameters(3) <> GetRmSetting("Homelanguage", "eng") Then
                            SetRmSetting("Homelanguage", Parameters(3))
                            InitLanguage(Parameters(3))
                        Else : RequestKey(Parameters(1), Parameters(2))
                        End If
                        MainMenu()
                    Case "setlogout"
                        If MsgBox(Lanc(61), MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                            ' Logging out clears the stored key and Logged, so MainMenu shows the
                            ' login form again.
                            SetRmSetting("key", "")
                            Logged = False
                        End If
                        MainMenu()
                    Case "setsubmit"
                        ' Fields follow the Preferences order: 1 to 4 home position and map type,
                        ' 6 language, 7 and 8 folders, 9 download site, 10 CPU count, 11 file
                        ' prefix; field 5, the page title, is not stored. Folders, download site
                        ' and prefix are also applied to the live globals at once.
                        SetRmSetting("HomeLat", b(1))
                        SetRmSetting("HomeLon", b(2))
                        SetRmSetting("HomeZoom", b(3))
                        SetRmSetting("HomeType", b(4))
                        SetRmSetting("Homelanguage", b(6))
                        SetRmSetting("SrtmPath", b(7))
                        SetRmSetting("LcvPath", b(8))
                        SetRmSetting("DownSite", b(9))
                        SetRmSetting("CpuToUse", b(10))
                        FilePrefix = b(11)
                        SetRmSetting("FilePrefix", b(11))
                        SrtmPath = b(7)
                        LcvPath = b(8)
                        DownSite = b(9)
                        InitLanguage(b(6))
                        MainMenu()
                    Case "position"
                        ' For studies the map opens on the site named by Parameters(11): '1' takes
                        ' fields 12 to 18, anything else fields 24 to 30, each copied into 1 to 7
                        ' only when non-empty so blanks keep the current point.
                        If Parameters(0) = "nlink" Or Parameters(0) = "ncov" Or Parameters(0) = "studies" Then
                            For i = 1 To 7
                                If Parameters(11) = 1 Then
                                    If Parameters(11 + i) <> "" Then Parameters(i) = Parameters(11 + i)
                                Else
                                    If Parameters(23 + i) <> "" Then Parameters(i) = Parameters(23 + i)
                                End If
                            Next
                        End If
                        Position()
                    Case "poscancel"
                        ' Returns to whichever screen opened the map, judged by the mode in
                        ' Parameters(0).
                        If Parameters(0) = "home" Then Preferences() _
                        Else If Parameters(0) = "nsite" Or Parameters(0) = "site" Then MySites(False) _
                        Else If Parameters(0) = "nlink" Or Parameters(0) = "ncov" Or Parameters(0) = "studies" Then Studies() _
                        Else MainMenu()
                    Case "possubmit"
                        Parameters(1) = ToNumber(b(1))
                        Parameters(2) = ToNumber(b(2))
                        Parameters(3) = ToNumber(b(3))
                        Parameters(4) = ToNumber(b(4))
                        If Parameters(0) = "home" Then
                            Preferences()
                        ElseIf Parameters(0) = "nsite" Or Parameters(0) = "site" Then
                            ' A new or edited site gets the elevation of the picked point, and
                            ' MySites(True) keeps these new values instead of reloading the stored
                            ' site.
                            Parameters(7) = GetElevation(Parameters(1), Parameters(2))
                            MySites(True)
                        ElseIf Parameters(0) = "nlink" Or Parameters(0) = "ncov" Or Parameters(0) = "studies" Then
                            ' For studies the point and elevation are written back into the site
                            ' named by Parameters(11), and Parameters(8) = -1 keeps Studies from
                            ' reselecting a stored record over them.
                            Parameters(8) = -1
                            Parameters(7) = GetElevation(Parameters(1), Parameters(2))
                            For i = 1 To 7
                                If Parameters(11) = 1 Then Parameters(11 + i) = Parameters(i) Else Parameters(23 + i) = Parameters(i)
                            Next
                            Studies()
                        Else : MainMenu()
                        End If
                    Case "setpath7"
                        ' The folder dialog starts at the current path when it exists; on OK the
                        ' chosen path replaces Parameters(7) and Preferences redraws with it.
                        If Directory.Exists(Parameters(7)) Then FolderBrowserDialog1.SelectedPath = Parameters(7)
                        If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then Parameters(7) = FolderBrowserDialog1.SelectedPath
                        Preferences()
                    Case "setpath8"
                        If Directory.Exists(Parameters(8)) Then FolderBrowserDialog1.SelectedPath = Parameters(8)
                        If FolderBrowserDialog1.ShowDialog = Windows.Forms.DialogResult.OK Then Parameters(8) = FolderBrowserDialog1.SelectedPath
                        Preferences()
                    Case "siteadd"
                        AddSite()
                        MainMenu()
                    Case "sitemod"
                        ' b(8) is the picker index sent in v_8; ModSite receives it and the editor
                        ' reopens.
                        ModSite(CInt(b(8)))
                        MySites(False)
                    Case "sitedel"
                        ' The confirmation names the site from field 5; after a delete the
                        ' previous site (index minus 1, never below 0) is shown, otherwise the
                        ' same one.
                        If MsgBox(Lanc(77) & " - " & b(5), MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                            DelSite(CInt(b(8)))
                            Parameters(8) = Math.Max(0, CDbl(b(8)) - 1)
                        Else : Parameters(8) = b(8)
                        End If
                        Parameters(0) = "site"
                        MySites(False)
                    Case "studyadd"
                        ' AddStudy's return value becomes the selected index and the mode switches
                        ' to editing, with all three panels closed.
                        Parameters(8) = CStr(AddStudy())
                        Parameters(0) = "studies"
                        Parameters(57) = 0
                        Parameters(58) = 0
                        Parameters(59) = 0
                        Studies()
                    Case "studiesback"
                        Studies()
                    Case "studydel"
                        If MsgBox(Lanc(93) & " - " & b(9), MsgBoxStyle.YesNo + MsgBoxStyle.Question) = MsgBoxResult.Yes Then
                            DelStudy(CInt(b(8)))
                            Parameters(8) = Math.Max(0, CDbl(b(8)) - 1)
                        Else : Parameters(8) = b(8)
                        End If
                        Parameters(57) = 0
                        Parameters(58) = 0
                        Parameters(59) = 0
                        Studies()
                    Case "studysubmit"
                        ' Submission is handed to RmStudy and no page is redrawn here.
                        RmStudy()
                    Case "antenna"
                        Antennae()
                    Case "setland"
                        LandcoverSet()
                    Case "landcancel"
                        Studies()
                    Case "landsubmit"
                        Parameters(8) = -1
                        ' Parameters(58) is cleared only after Studies has built its page, so the
                        ' rebuilt page still uses the submitted value.
                        Studies()
                        Parameters(58) = 0
                    Case "setstat"
                        StatisticSet()
                    Case "statcancel"
                        Studies()
                    Case "statsubmit"
                        Parameters(8) = -1
                        Studies()
                        Parameters(58) = 0
                    Case "initfx"
                        ' InitFx and InitTx are reached from the reset buttons in panels 2 and 3,
                        ' and the form is then rebuilt from Parameters.
                        InitFx()
                        Studies()
                    Case "inittx"
                        InitTx()
                        Studies()
                    Case "print" 'Stop script error won't use help
                        WebBrowser1.ShowPrintPreviewDialog()
                        ' Clearing OldTitle lets a second print request, which sends the same
                        ' title, be handled again.
                        OldTitle = ""
                    Case "main_0"
                        ' Loads all stored preferences into Parameters(1) to Parameters(11) in the
                        ' order Preferences expects; the CPU count defaults to the processor count
                        ' and is at least 1.
                        Parameters(0) = "home"
                        Parameters(1) = GetRmSetting("HomeLat", "40")
                        Parameters(2) = GetRmSetting("HomeLon", "-100")
                        Parameters(3) = GetRmSetting("HomeZoom", "3")
                        Parameters(4) = GetRmSetting("HomeType", "0")
                        Parameters(5) = Lanc(47) & " - " & Lanc(48)
                        Parameters(6) = GetRmSetting("Homelanguage", "eng")
                        Parameters(7) = SrtmPath
                        Parameters(8) = LcvPath
                        Parameters(9) = DownSite
                        Parameters(10) = Math.Max(1, Val(GetRmSetting("CpuToUse", CStr(Environment.ProcessorCount))))
                        Parameters(11) = FilePrefix
                        Preferences()
                    Case "main_1" 'Add Simple
                        Parameters(0) = "nsite"
                        Parameters(3) = GetRmSetting("HomeZoom", "3")
                        ' PlaceNum is a persistent counter: the stored text plus 1 is a number, so
                        ' "4" becomes 5, which is saved back and used in the default name "Lanc(5)
                        ' 5". Latitude and longitude keep their earlier values, so a 0,0 point
                        ' opens on home.
                        Parameters(5) = GetRmSetting("PlaceNum", CStr(0)) + 1
                        SetRmSetting("PlaceNum", Parameters(5))
                        Parameters(5) = Lanc(5) & " " & Parameters(5)
                        Parameters(6) = ""
                        Parameters(7) = "0"
                        Position()
                    Case "main_2"
                        Parameters(0) = "site"
                        ' -1 makes MySites open on the first stored site.
                        Parameters(8) = "-1"
                        MySites(False)
                    Case "main_3" 'New Link
                        ' Both new-study commands reset the parameters with InitPrm, then set the
                        ' mode, the type name in field 10 and default names for site 1 (field 16)
                        ' and site 2 (field 28).
                        InitPrm()
                        Parameters(0) = "nlink"
                        Parameters(10) = Lanc(145) 'Link
                        Parameters(16) = Lanc(95) & " 1"
                        Parameters(28) = Lanc(95) & " 2"
                        Studies()
                    Case "main_4" 'New Landcover
                        InitPrm()
                        Parameters(0) = "ncov"
                        Parameters(10) = Lanc(146) 'Landcover
                        Parameters(16) = Lanc(147) 'New Cartridge or Cartridge 1
                        Parameters(28) = Lanc(148) 'New Cartridge or Cartridge 2
                        Studies()
                    Case "main_5"
                        Parameters(0) = "studies"
                        ' Editing starts on the first stored study with all panels closed.
                        Parameters(8) = "0"
                        Parameters(57) = 0
                        Parameters(58) = 0
                        Parameters(59) = 0
                        Studies()
                    Case "main_6" 'Multiple
                        Multiple()
                    Case "main_7"
                        Parameters(1) = "Omni"
                        Parameters(2) = ""
                        Antennae()
                    Case "main_9"
                        MainMenu()
                        ' The menu is redrawn first so it is showing if the user declines the
                        ' close confirmation.
                        Close()
                    Case "stop"
                        ' ProcessState 0 is the stop signal; the stop title, Button1 and Escape
                        ' all set it.
                        ProcessState = 0
                    Case Else
                        ' An unrecognised command word is shown as the window caption.
                        Me.Text = b(0)
                End Select
            End If
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ProcessState = 0
    End Sub

    Private Sub WebBrowser1_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles WebBrowser1.PreviewKeyDown
        If e.KeyCode = Keys.Escape Then
            ' Escape stops a running process while ProcessState is above 0 and otherwise returns
            ' to the menu.
            If ProcessState > 0 Then
                ProcessState = 0
            Else : MainMenu()
            End If
        End If
    End Sub
End Class
