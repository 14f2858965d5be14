Imports System.Globalization
Imports C3DDLL.C3DDLL

''' <summary>Jobs 5 and 6: the vertical reports, checked against the parabolas worked out here from
''' the drawing's PVIs.</summary>
Public Class VerticalTests
    ' Greide: +2% to a symmetric crest at 150 (L 80), -2% to an asymmetric sag at 320 (50 + 70),
    ' then +1.5% to 500. Terreno is an existing-ground profile on the same alignment.
    Private Const Drawing As String =
        "<Drawing><Alignment name=""TCT"" easting=""500000"" northing=""7500000"" azimuth=""45"" increment=""20"">" &
        "<Tangent length=""150""/><Arc radius=""300"" length=""150""/><Tangent length=""200""/>" &
        "<Profile name=""Greide"" description=""projeto""><PVI station=""0"" elevation=""98""/>" &
        "<PVI station=""150"" elevation=""101"" length=""80""/><PVI station=""320"" elevation=""97.6"" length1=""50"" length2=""70""/>" &
        "<PVI station=""500"" elevation=""100.3""/></Profile>" &
        "<Profile name=""Terreno"" type=""ExistingGround""><PVI station=""0"" elevation=""99""/><PVI station=""500"" elevation=""101""/></Profile>" &
        "</Alignment></Drawing>"
    ' A profile from 1030.5 to 1487.25 inside its alignment (1000 to 1500).
    Private Const Inside As String =
        "<Drawing><Alignment name=""B"" easting=""500000"" northing=""7500000"" azimuth=""45"" station=""1000"" increment=""20""><Tangent length=""500""/>" &
        "<Profile name=""Greide""><PVI station=""1030.5"" elevation=""100""/><PVI station=""1250"" elevation=""104"" length=""100""/>" &
        "<PVI station=""1487.25"" elevation=""101""/></Profile></Alignment></Drawing>"
    ' Station, elevation, length before and after of each PVI.
    Private Shared ReadOnly PVI As Double(,) = {{0, 98, 0, 0}, {150, 101, 40, 40}, {320, 97.6, 50, 70}, {500, 100.3, 0, 0}}

    Private Shared Function Grade(ByVal i As Integer) As Double
        Return (PVI(i, 1) - PVI(i - 1, 1)) / (PVI(i, 0) - PVI(i - 1, 0))
    End Function

    ''' <summary>Offset of the curve at PVI i under the PVI: (g2 - g1) L1 L2 / (2 (L1 + L2)).</summary>
    Private Shared Function Offset(ByVal i As Integer) As Double
        Return (Grade(i + 1) - Grade(i)) * PVI(i, 2) * PVI(i, 3) / (2 * (PVI(i, 2) + PVI(i, 3)))
    End Function

    ''' <summary>Greide's elevation at s: on the tangents, plus the parabola's offset on a curve,
    ''' growing with the square of the distance from the curve's end.</summary>
    Private Shared Function Elev(ByVal s As Double) As Double
        Dim i = 1
        While s > PVI(i, 0) : i += 1 : End While
        Dim y = PVI(i, 1) - Grade(i) * (PVI(i, 0) - s)
        For k = 1 To 2
            Dim x = s - (PVI(k, 0) - PVI(k, 2)), z = PVI(k, 0) + PVI(k, 3) - s
            If x >= 0 And s <= PVI(k, 0) Then y += Offset(k) * (x / PVI(k, 2)) ^ 2
            If z >= 0 And s > PVI(k, 0) Then y += Offset(k) * (z / PVI(k, 3)) ^ 2
        Next
        Return y
    End Function

    Private Shared Function Num(ByVal s As String) As Double
        Return Double.Parse(s.Replace("%", ""), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Runs command, acting on the form before Executar, and returns the rows of Greide's
    ''' table in the saved report, from below its column headers.</summary>
    Private Shared Function Run(ByVal command As String, ByVal report As String, ByVal headers As Integer, Optional ByVal act As Action(Of Form) = Nothing, Optional ByVal xml As String = Drawing) As String()()
        Dim rows = ExecuteReport(xml, command, report, act)
        Return TableFrom(rows, Array.FindIndex(rows, Function(r) r(0) = "Greide") + 1 + headers)
    End Function

    <Fact>
    Public Sub StationReportGivesTheElevationAtEveryStationAndCurvePoint()
        Dim rows = Run("VERTICALPORESTACA", "RelVerticalporEstaca.xls", 2)
        ' Every row's elevation is the grade line's at its station, on tangents and on both parabolas.
        Assert.All(rows, Sub(r) Assert.InRange(Num(r(1)) - Elev(Sta(r(0))), -0.000001, 0.000001))
        Dim labels = rows.Select(Function(r) r(0)).ToList()
        For s = 0 To 500 Step 20
            Assert.Contains(CStr(s \ 20) & "+0.000 ", labels)
        Next
        Assert.Equal({"5+10.000 PCV", "7+10.000 PIV", "9+10.000 PTV", "13+10.000 PCV", "16+0.000 PIV", "19+10.000 PTV"},
                     labels.Where(Function(l) l.EndsWith("V")))
        Assert.Equal(100.6, Num(rows(labels.IndexOf("7+10.000 PIV"))(1)), 9)
    End Sub

    ''' <summary>Only rows in the typed range, each point on its own station: the crest's PCV and
    ''' PIV are in, its PTV out; the profile's end is out.</summary>
    <Fact>
    Public Sub StationReportListsOnlyTheTypedRange()
        Dim rows = Run("VERTICALPORESTACA", "RelVerticalporEstaca.xls", 2, Sub(f) TypeRange(f, 0, "4+00.00", "9+00.00"))
        Assert.Equal({"4+0.000 ", "5+0.000 ", "5+10.000 PCV", "6+0.000 ", "7+0.000 ", "7+10.000 PC", "7+10.000 PIV", "8+0.000 ", "9+0.000 "}, rows.Select(Function(r) r(0)))
        Assert.All(rows, Sub(r) Assert.InRange(Num(r(1)) - Elev(Sta(r(0))), -0.000001, 0.000001))
    End Sub

    <Fact>
    Public Sub StationReportListsTheEndStationOnce()
        Dim rows = Run("VERTICALPORESTACA", "RelVerticalporEstaca.xls", 2, Sub(f) TypeRange(f, 0, "20+00.00", "25+00.00"))
        Assert.Equal({"20+0.000 ", "21+0.000 ", "22+0.000 ", "23+0.000 ", "24+0.000 ", "25+0.000 "}, rows.Select(Function(r) r(0)))
    End Sub

    <Fact>
    Public Sub StationReportOfAProfileInsideItsAlignmentStartsAndEndsWithTheProfile()
        Dim rows = Run("VERTICALPORESTACA", "RelVerticalporEstaca.xls", 2, xml:=Inside)
        Assert.Equal({"51+10.500 ", "100"}, rows.First())
        Assert.Equal({"74+07.25 ", "101"}, rows.Last())
    End Sub

    ' Meio starts at 90, inside the curve from 50 to 200 (its PT in the profile, its PC not), and is
    ' listed before Greide, which starts with the alignment.
    Private Const CurvaNoInicio As String =
        "<Drawing><Alignment name=""C"" easting=""500000"" northing=""7500000"" azimuth=""0"" increment=""20"">" &
        "<Tangent length=""50""/><Arc radius=""300"" length=""150""/><Tangent length=""200""/>" &
        "<Profile name=""Meio""><PVI station=""90"" elevation=""100""/><PVI station=""400"" elevation=""103""/></Profile>" &
        "<Profile name=""Greide""><PVI station=""0"" elevation=""100""/><PVI station=""400"" elevation=""104""/></Profile></Alignment></Drawing>"

    <Fact>
    Public Sub StationReportLabelsACurveOpenAtTheProfileStartOnThatProfilesStartRowOnly()
        Dim report = ExecuteReport(CurvaNoInicio, "VERTICALPORESTACA", "RelVerticalporEstaca.xls", Nothing)
        Dim tabela = Function(nome As String) TableFrom(report, Array.FindIndex(report, Function(r) r(0) = nome) + 3).Select(Function(r) r(0))
        Assert.Equal({"4+10.000 PC", "5+0.000 "}, tabela("Meio").Take(2))
        Assert.Equal("0+0.000 ", tabela("Greide").First())
    End Sub

    <Fact>
    Public Sub StationReportListsTheFirstWholeStationAfterTheStart()
        Dim rows = Run("VERTICALPORESTACA", "RelVerticalporEstaca.xls", 2, xml:=Inside)
        Assert.Equal(Enumerable.Range(52, 23).Select(Function(i) i & "+0.000 "), rows.Select(Function(r) r(0)).Where(Function(l) l.EndsWith("0.000 ")))
    End Sub

    <Fact>
    Public Sub CurveReportGivesPointsGradesLengthsOffsetAndKOfCrestAndSag()
        Dim rows = Run("VERTICAL", "RelAlinhamentoVertical.xls", 3)
        Assert.Equal(6, rows.Length)
        ' Crest: symmetric, grades +2% and -2%, Fmax = 0.04 * 40 * 40 / 160, K = 80 / 4.
        Assert.Equal({"1", "PCV", "5+10.000", "100.200", "2.00%", "40.000", "40.000", "0.400", "20.000", "20.000"}, rows(0))
        Assert.Equal({"", "PIV", "7+10.000", "101.000"}, rows(1).Take(4))
        Assert.Equal({"", "PTV", "9+10.000", "100.200", "-2.00%"}, rows(2).Take(5))
        ' Sag: L1 50, L2 70; each K is its parabola's length per percent of grade change, L / |g1 - g2|
        ' on a symmetric curve.
        Dim a = (Grade(3) - Grade(2)) * 100, l = 120.0
        Assert.Equal({"2", "PCV", "13+10.000", "98.600", "-2.00%", "50.000", "70.000"}, rows(3).Take(7))
        Assert.Equal(Math.Abs(Offset(2)), Num(rows(3)(7)), 3)
        Assert.Equal(50 * l / (70 * a), Num(rows(3)(8)), 3)
        Assert.Equal(70 * l / (50 * a), Num(rows(3)(9)), 3)
        Assert.Equal({"", "PIV", "16+0.000", "97.600"}, rows(4).Take(4))
        Assert.Equal({"", "PTV", "19+10.000", "98.650", "1.50%"}, rows(5).Take(5))
    End Sub

    ''' <summary>A curve that reaches into the chosen range is listed whole, under its own number.</summary>
    <Theory>
    <InlineData("9+00.00", "13+00.00", "1")>
    <InlineData("9+00.00", "14+00.00", "1 2")>
    <InlineData("15+00.00", "25+00.00", "2")>
    <InlineData("10+00.00", "13+00.00", "")>
    Public Sub RangeCuttingACurveListsTheWholeCurve(ByVal start As String, ByVal [end] As String, ByVal curves As String)
        Dim rows = Run("VERTICAL", "RelAlinhamentoVertical.xls", 3, Sub(f) TypeRange(f, 0, start, [end]))
        Assert.Equal(curves, String.Join(" ", rows.Where(Function(r) r(0) <> "").Select(Function(r) r(0))))
        Assert.Equal(3 * curves.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Length, rows.Length)
        If curves.StartsWith("1") Then Assert.Equal({"PCV", "5+10.000"}, rows(0).Skip(1).Take(2))
    End Sub

    <Theory>
    <InlineData("VERTICAL", "RelAlinhamentoVertical.xls")>
    <InlineData("VERTICALPORESTACA", "RelVerticalporEstaca.xls")>
    Public Sub StartTypedInsideIsKeptAndOutsideIsRefusedAndReset(ByVal command As String, ByVal report As String)
        Dim texts As New List(Of String)
        Run(command, report, 3,
            Sub(f)
                TypeRange(f, 0, "5+10.00", "20+00.00")
                texts.Add(Ctl(Of TextBox)(f, "StartStaEdit").Text)
                TypeRange(f, 0, "21+00.00", "20+00.00")
                texts.Add(Ctl(Of TextBox)(f, "StartStaEdit").Text)
            End Sub)
        Assert.Equal({"5+10.00", "0+00.00"}, texts)
        Assert.Equal({"The StartStation Value is out of range"}, Messages)
    End Sub

    <Fact>
    Public Sub ExistingGroundIsNotListedAndTheWriterGivesItsMessage()
        Dim file = NewDrawing(Drawing), report = IO.Path.Combine(IO.Path.GetDirectoryName(file), "eg.xls")
        Dim listed As String = ""
        RunCommand(file, "VERTICAL", Sub(f)
                                         listed = String.Join(" ", Ctl(Of ListView)(f, "ListView").Items.Cast(Of ListViewItem).Select(Function(i) i.SubItems(1).Text))
                                         Dim eg = DLLC3DDLLCommands.g_oAeccDoc.AlignmentsSiteless(0).Profiles("Terreno")
                                         ReportWriter.WriteReportHeader(report, "ALINHAMENTOVERTICAL", "")
                                         Assert.Equal("11", ReportWriter.AppendReportAlinhamentoVertical(eg, 0, 500, report, 4))
                                     End Sub)
        Assert.Equal("Greide", listed)
        Assert.Contains("Solicitar desenvolvimento para ExistingGround", Messages)
    End Sub
End Class
