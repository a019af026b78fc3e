Public Class StudyTests
    Private ReadOnly Studies As String = Path.Combine(Folder, "Studies")
    Private ReadOnly Temp As String = Path.GetTempPath()

    ' A link study: the result page and its profile image, saved to Studies/, opened again from the
    ' studies list, then deleted with its files.
    <Fact>
    Public Sub LinkStudyIsComputedSavedReopenedAndDeleted()
        Start()
        WriteTiles("N45W074")
        Dim margin = LinkStudy()
        Assert.InRange(margin, 20, 60)
        Assert.True(Row(166) > Row(161), "total path loss above free space")
        Assert.True(File.Exists(Temp & "RmWebRM000001Path.png"))
        Send("studyadd")
        Assert.True(File.Exists(Path.Combine(Studies, "RmWebRM000001.html")))
        Assert.True(File.Exists(Path.Combine(Studies, "RmWebRM000001Path.png")))
        Assert.StartsWith(Global.RmWeb1.Module1.Lanc(81) & " 1;", File.ReadAllLines(Path.Combine(Folder, "RmWebStudies.csv"))(1))
        Send("main_5")
        Assert.Contains(">" & Global.RmWeb1.Module1.Lanc(81) & " 1</option>", Page())
        Dim saved = File.GetLastWriteTimeUtc(Path.Combine(Studies, "RmWebRM000001.html"))
        Submit("studysubmit", 95, 8, "0")
        Assert.Equal(saved, File.GetLastWriteTimeUtc(Path.Combine(Studies, "RmWebRM000001.html")))
        Assert.False(File.Exists(Temp & "RmWebRM000001.html"))
        Answer(DialogResult.Yes)
        Submit("studydel", 95, 8, "0")
        Assert.False(File.Exists(Path.Combine(Studies, "RmWebRM000001.html")))
        Assert.False(File.Exists(Path.Combine(Studies, "RmWebRM000001Path.png")))
        Assert.Equal(Global.RmWeb1.Module1.Lanc(82), Messages.Last())
    End Sub

    ' A frequency outside the allowed bands, and two sites closer than 10 m, each show their message
    ' and go back to the study page.
    <Fact>
    Public Sub LinkStudyRefusesBadFrequencyAndTooCloseSites()
        Start()
        WriteTiles("N45W074")
        Assert.True(Double.IsNaN(LinkStudy(36, "100")))
        Assert.Equal(Global.RmWeb1.Module1.Lanc(150), Messages.Last())
        Assert.Contains("SetTitle('studysubmit')", Page())
        Assert.True(Double.IsNaN(LinkStudy(25, "-73.5")))
        Assert.Equal(Global.RmWeb1.Module1.Lanc(96), Messages.Last())
        Assert.Contains("SetTitle('studysubmit')", Page())
    End Sub

    ' A coverage study: the threads fill the map; the Cov, Map, Land and Ant images and the page are
    ' written, and saving it writes Cov.dat with the box.
    <Fact>
    Public Sub CoverageStudyDrawsTheMapAndSavesItsBox()
        Start()
        WriteTiles("N45W074")
        CoverageStudy()
        Assert.Contains("do_overlays", Page())
        For Each part In {"Cov", "Map", "Land", "Ant"}
            Assert.True(File.Exists(Temp & "RmWebRM000001" & part & ".png"), part)
        Next
        Using cov As New Bitmap(Temp & "RmWebRM000001Cov.png")
            Assert.NotEqual(0, cov.GetPixel(100, 100).A)
            Assert.NotEqual(0, cov.GetPixel(100, 10).A)
        End Using
        Send("studyadd")
        Dim box = File.ReadAllLines(Path.Combine(Studies, "RmWebRM000001Cov.dat"))
        Assert.Equal("2", box(0))
        Assert.Equal(Val(Global.RmWeb1.Module1.Parameters(62)), Val(box(1).Split(","c)(0)), 6)
        Assert.Equal(Val(Global.RmWeb1.Module1.Parameters(61)), Val(box(1).Split(","c)(1)), 6)
        Assert.True(File.Exists(Path.Combine(Studies, "RmWebRM000001Cov.png")))
    End Sub

    ' Multiple: <FilePrefix>.htm beside the program with a marker per site, a line per link and an
    ' image per coverage.
    <Fact>
    Public Sub MultipleShowsSitesLinksAndCoverages()
        Start()
        WriteTiles("N45W074")
        File.WriteAllText(Path.Combine(Folder, "RmWebPlaces.csv"), "45.5;-73.5;9;0;Alpha;;100")
        LinkStudy()
        Send("studyadd")
        CoverageStudy()
        Send("studyadd")
        Directory.SetCurrentDirectory(Folder)
        Send("main_6")
        Dim html = File.ReadAllText(Path.Combine(Folder, "RmWeb.htm"))
        Assert.Contains("marker[0]=addmarker(map,4, 45.5,-73.5,""Alpha""", html)
        Assert.Contains("link[0]=addline(map, 45.5,-73.5, 45.5,-73.4,txt[0])", html)
        Assert.Contains("cover[0] = addimage(map, ""Studies/RmWebRM000002Cov.png""", html)
        Assert.Contains("initialize(", html)
    End Sub

    ' Study options: statistics and landcover pages and their submits, the default-value buttons and
    ' the cancels. Changed landcover heights are used by the next study.
    <Fact>
    Public Sub StudyOptionsReachTheStudy()
        Start()
        WriteTiles("N45W074", 1)
        Assert.True(LinkStudy() > 0)
        Dim forest = Row(164)
        Assert.True(forest > 0)
        Send("setstat")
        Assert.Contains("id=""p_0""", Page())
        Submit("StatSubmit", 95, 38, "1+90+80+60")
        Assert.Contains("'1+90+80+60'", Page())
        Send("setland")
        Assert.Contains(">" & Global.RmWeb1.Module1.Lanc(193) & "</td>", Page())
        Submit("LandSubmit", 95, 67, "0")
        Assert.Contains("SetTitle('studysubmit')", Page())
        Submit("studysubmit", 95)
        Assert.Equal(0, Row(164))
        Send("main_3")
        Submit("InitTx", 95, 45, "50")
        Assert.Equal("10", Global.RmWeb1.Module1.Parameters(45))
        Submit("InitFx", 95, 36, "147", 67, "0")
        Assert.Equal({"146", "15"}, {Global.RmWeb1.Module1.Parameters(36), Global.RmWeb1.Module1.Parameters(67)})
        Send("statcancel")
        Assert.Contains("SetTitle('studysubmit')", Page())
        Send("setland")
        Send("landcancel")
        Assert.Contains("SetTitle('studysubmit')", Page())
    End Sub

    ' Antennas: the Yagi's horizontal and vertical patterns differ from Omni's and point forward; a
    ' link whose site 1 antenna points away from site 2 gets a lower margin, shown on the Tx row.
    <Fact>
    Public Sub YagiPatternIsDrawnAndPointsTheLink()
        Start()
        Dim lobes = Function() As Integer()
                        Using im As New Bitmap(Temp & "RmWebAnt.png")
                            Dim n(3) As Integer
                            For y = 0 To im.Height - 1 Step 4
                                For x = 0 To im.Width - 1 Step 4
                                    Dim a = im.GetPixel(x, y).A
                                    If a > 0 And a < 255 Then n(If(y < 400, 0, 1)) += 1 : n(If(x < 400, 2, 3)) += 1
                                Next
                            Next
                            Return n
                        End Using
                    End Function
        Send("main_7")
        Dim omni = lobes()
        Send("antenna", "yagi", "false")
        Dim h = lobes()
        Send("antenna", "yagi", "true")
        Dim v = lobes()
        Assert.InRange(omni(0), omni(1) * 0.9, omni(1) * 1.1)
        Assert.True(h(0) > 2 * h(1), "horizontal: front up")
        Assert.True(v(3) > 2 * v(2), "vertical: front right")
        Assert.True(h(0) + h(1) < omni(0) + omni(1))
        WriteTiles("N45W074")
        Assert.True(LinkStudy(20, "Yagi", 21, "90") > LinkStudy(20, "Yagi", 21, "270") + 15)
        Dim gain = Function(antenna As String) Row(Array.IndexOf(Global.RmWeb1.Module1.Lanc, antenna & " antenna relative gain (dB)"))
        Assert.True(gain("Tx") < -15, "site 1's Yagi on the Tx row")
        Assert.Equal(0, gain("Rx"))
    End Sub
End Class
