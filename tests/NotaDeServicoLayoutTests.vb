Imports C3DDLL.C3DDLL

''' <summary>
''' Job 8, Nota de Serviço sheets (NOTADESERVICO), on the example drawing's corridor "Canal" and
''' template block NS_A4; what was drawn is read back from the drawing's .drawn.txt.
''' </summary>
Public Class NotaDeServicoLayoutTests
    ''' <summary>Runs the command with the code (Top unless given), the range (Nothing: the
    ''' baseline's) and template, pressing Executar vezes times; the drawn lines (fields), or Nothing.</summary>
    Private Shared Function Run(ByVal xml As String, ByVal inicio As String, ByVal fim As String, Optional ByVal template As String = "NS_A4", Optional ByVal vezes As Integer = 1, Optional ByVal codigo As String = "Top") As String()()
        Dim drawing = NewDrawing(xml)
        RunCommand(drawing, "NOTADESERVICO", Sub(f)
                                                 Ctl(Of ComboBox)(f, "LinkCodeCombo").SelectedItem = codigo
                                                 If inicio IsNot Nothing Then Ctl(Of TextBox)(f, "StartStaEdit").Text = inicio
                                                 If fim IsNot Nothing Then Ctl(Of TextBox)(f, "EndStaEdit").Text = fim
                                                 Ctl(Of TextBox)(f, "TemplateEdit").Text = template
                                                 Ctl(Of TextBox)(f, "TrechoEdit").Text = "Trecho 1"
                                                 Ctl(Of TextBox)(f, "TituloProjetoEdit").Text = "Canal Norte"
                                                 Ctl(Of TextBox)(f, "PrefixoEdit").Text = "NS"
                                                 For vez = 1 To vezes
                                                     Ctl(Of Button)(f, "ExecuteButton").PerformClick()
                                                 Next
                                             End Sub)
        Dim drawn = IO.Path.ChangeExtension(drawing, ".drawn.txt")
        Return If(IO.File.Exists(drawn), IO.File.ReadAllLines(drawn).Select(Function(l) l.Split(ControlChars.Tab)).ToArray(), Nothing)
    End Function

    ''' <summary>The lines of one layout (or Model) of the given kind.</summary>
    Private Shared Function De(ByVal drawn As String()(), ByVal layout As String, ByVal kind As String) As String()()
        Return drawn.Where(Function(l) l(0) = layout AndAlso l(1) = kind).ToArray()
    End Function

    ''' <summary>"x,y,0" of a point of a section view whose offset 0 lies at eixoX and elevation 96 at y 7499000.</summary>
    Private Shared Function Ponto(ByVal eixoX As Double, ByVal offset As Double, ByVal cota As Double) As String
        Return String.Join(",", {eixoX + offset, 7499000 + cota - 96, 0}.Select(Function(v) Math.Round(v, 4).ToString(Globalization.CultureInfo.InvariantCulture)))
    End Function

    <Fact>
    Public Sub FolhasDasSecoesNoIntervalo()
        Dim drawn = Run(IO.File.ReadAllText(Example), "2+00.00", "3+00.00")
        Assert.Equal({"Model", "Layout1", "NS_SL-40", "NS_SL-60"}, drawn.Where(Function(l) l(0) = "Layout").Select(Function(l) l(1)))
        For Each folha In {"NS_SL-40", "NS_SL-60"}
            Assert.Equal("Name=NS_A4", Assert.Single(De(drawn, folha, "BlockReference"))(2))
            Assert.Equal("CustomScale=5", Assert.Single(De(drawn, folha, "PViewport"))(5))
            Assert.Equal(2, De(drawn, folha, "Table").Length)
        Next
        ' SL-40: left table (offsets printed positive) and right table, numbered outward, 33 the last.
        Dim linhas = De(drawn, "NS_SL-40", "TableRow").Select(Function(l) String.Join(" ", l.Skip(3)).Replace(",", ".")).ToArray()
        Assert.Equal({"1 2 33", "2.000 6.000 8.100", "97.920 99.920 100.550", "1 2 33", "2.000 6.000 10.250", "97.900 99.920 101.050"}, linhas)
        ' Station, axis elevation, width, título, trecho, escala.
        Assert.Equal({"2+00.00", "97.910", "18.350", "Canal Norte", "Trecho 1", "1:200"},
                     De(drawn, "NS_SL-40", "MText").Select(Function(l) l.Last().Substring("TextString=".Length).Replace(",", ".")))
        ' One leader, circle and number per point, each leader starting at its point in the section view.
        Dim pontos = {Ponto(501040, -2, 97.92), Ponto(501040, -6, 99.92), Ponto(501040, -8.1, 100.55), Ponto(501040, 2, 97.9), Ponto(501040, 6, 99.92), Ponto(501040, 10.25, 101.05),
                      Ponto(501070, -2, 97.88), Ponto(501070, -5.5, 99.6), Ponto(501070, 0, 97.88), Ponto(501070, 2, 97.88), Ponto(501070, 6, 99.88), Ponto(501070, 9, 99.1)}
        Assert.Equal(pontos, De(drawn, "Model", "Line").Select(Function(l) l(2).Substring("StartPoint=".Length)))
        Assert.Equal(12, De(drawn, "Model", "Circle").Length)
        Assert.Equal({"1", "2", "33", "1", "2", "33", "1", "33", "1", "2", "3", "33"}, De(drawn, "Model", "MText").Select(Function(l) l.Last().Substring("TextString=".Length)))
    End Sub

    <Fact>
    Public Sub SegundaExecucaoReusaAsFolhas()
        Dim drawn = Run(IO.File.ReadAllText(Example), "2+00.00", "3+00.00", vezes:=2)
        Assert.Empty(Messages)
        Assert.Equal({"Model", "Layout1", "NS_SL-40", "NS_SL-60"}, drawn.Where(Function(l) l(0) = "Layout").Select(Function(l) l(1)))
        For Each folha In {"NS_SL-40", "NS_SL-60"}
            Assert.Single(De(drawn, folha, "PViewport"))
        Next
    End Sub

    <Fact>
    Public Sub LinhaSemVistaDeSecaoFicaSemFolhaEAsOutrasSeguem()
        Dim xml = Larguras(50, 50, 50, 50)
        For Each sem In {"L0", "L2"}
            xml = Text.RegularExpressions.Regex.Replace(xml, "(<SampleLine name=""" & sem & """[^>]*>)<SectionView[^>]*/>", "$1")
        Next
        Dim drawn = Run(xml, Nothing, Nothing)
        Assert.Empty(Messages)
        Assert.Equal({"NS_L1", "NS_L3"}, drawn.Where(Function(l) l(0) = "Layout" AndAlso l(1).StartsWith("NS_")).Select(Function(l) l(1)))
    End Sub

    <Fact>
    Public Sub LinhaSemPontoDoCodigoFicaSemFolha()
        ' Datum, the first code listed, links points of the section at 20 only.
        Dim drawn = Run(IO.File.ReadAllText(Example), Nothing, Nothing, codigo:="Datum")
        Assert.Empty(Messages)
        Assert.Equal({"NS_SL-20"}, drawn.Where(Function(l) l(0) = "Layout" AndAlso l(1).StartsWith("NS_")).Select(Function(l) l(1)))
    End Sub

    ''' <summary>A drawing whose sample lines' sections span the given widths, one level link Top each.</summary>
    Private Shared Function Larguras(ByVal ParamArray largura As Double()) As String
        Dim linhas = "", secoes = ""
        For i = 0 To largura.Length - 1
            Dim w = (largura(i) / 2).ToString(Globalization.CultureInfo.InvariantCulture)
            linhas &= $"<SampleLine name=""L{i}"" station=""{20 * (i + 1)}""><SectionView x=""{300 * i}"" y=""0"" offsetLeft=""-130"" offsetRight=""130"" elevationMin=""90"" elevationMax=""110""/></SampleLine>"
            secoes &= $"<Section station=""{20 * (i + 1)}""><Point offset=""-{w}"" elevation=""100""/><Point offset=""{w}"" elevation=""100""/><Link codes=""Top"" points=""1 2""/></Section>"
        Next
        Return $"<Drawing><Alignment name=""E"" easting=""0"" northing=""0"" azimuth=""90"" station=""0"" increment=""20""><Tangent length=""200""/>" &
               $"<SampleLineGroup name=""G"">{linhas}</SampleLineGroup></Alignment><Corridor name=""C""><Baseline alignment=""E"">{secoes}</Baseline></Corridor><Block name=""NS_A4""/></Drawing>"
    End Function

    ''' <summary>Three sections of code Top, the last two in asymmetric views (offsets -20/16 and -75/85).</summary>
    Private Const Assimetricas As String =
        "<Drawing><Alignment name=""E"" easting=""0"" northing=""0"" azimuth=""90"" increment=""20""><Tangent length=""200""/><SampleLineGroup name=""G"">" &
        "<SampleLine name=""S20"" station=""20""><SectionView x=""320000"" y=""1000"" offsetLeft=""-10"" offsetRight=""10"" elevationMin=""96"" elevationMax=""104""/></SampleLine>" &
        "<SampleLine name=""S40"" station=""40""><SectionView x=""320100"" y=""1000"" offsetLeft=""-20"" offsetRight=""16"" elevationMin=""96"" elevationMax=""104""/></SampleLine>" &
        "<SampleLine name=""S60"" station=""60""><SectionView x=""320400"" y=""1000"" offsetLeft=""-75"" offsetRight=""85"" elevationMin=""90"" elevationMax=""110""/></SampleLine>" &
        "</SampleLineGroup></Alignment><Corridor name=""C""><Baseline alignment=""E"">" &
        "<Section station=""20""><Point offset=""-8"" elevation=""100""/><Point offset=""0"" elevation=""98""/><Point offset=""8"" elevation=""100""/><Link codes=""Top"" points=""1 2""/><Link codes=""Top"" points=""2 3""/></Section>" &
        "<Section station=""40""><Point offset=""-15"" elevation=""101""/><Point offset=""0"" elevation=""99""/><Point offset=""12"" elevation=""100""/><Link codes=""Top"" points=""1 2""/><Link codes=""Top"" points=""2 3""/></Section>" &
        "<Section station=""60""><Point offset=""-60"" elevation=""102""/><Point offset=""0"" elevation=""99""/><Point offset=""70"" elevation=""101""/><Link codes=""Top"" points=""1 2""/><Link codes=""Top"" points=""2 3""/></Section>" &
        "</Baseline></Corridor><Block name=""NS_A4""/></Drawing>"

    <Fact>
    Public Sub TodasAsFolhasGiradas()
        Dim drawn = Run(Assimetricas, Nothing, Nothing)
        Assert.Equal({"NS_S20 PlotRotation=ac90degrees", "NS_S40 PlotRotation=ac90degrees", "NS_S60 PlotRotation=ac90degrees"},
                     drawn.Where(Function(l) l(0) = "Layout" AndAlso l(1).StartsWith("NS_")).Select(Function(l) l(1) & " " & l(2)))
    End Sub

    <Fact>
    Public Sub VistaCentradaNosPontosDaSecao()
        Dim drawn = Run(Assimetricas, Nothing, Nothing)
        ' X: the axis (x - offsetLeft) plus the middle of the offsets; Y: y plus the middle of the
        ' elevations above elevationMin.
        Assert.Equal({"ViewCenter=320010,1003,0", "ViewCenter=320118.5,1004,0", "ViewCenter=320480,1010.5,0"},
                     drawn.Where(Function(l) l(0).StartsWith("NS_") AndAlso l(1) = "PViewport").Select(Function(l) l(6)))
    End Sub

    <Fact>
    Public Sub EscalaPelaLarguraDaSecao()
        ' Wider than 240 (the first sheet here) is drawn at 1:1000 too.
        Dim drawn = Run(Larguras(300, 50, 50.5, 120, 180, 240), Nothing, Nothing)
        Assert.Equal({"CustomScale=1", "CustomScale=5", "CustomScale=2", "CustomScale=2", "CustomScale=1.3333", "CustomScale=1"},
                     drawn.Where(Function(l) l(0).StartsWith("NS_") AndAlso l(1) = "PViewport").Select(Function(l) l(5)))
        Assert.Equal({"TextString=1:1000", "TextString=1:200", "TextString=1:500", "TextString=1:500", "TextString=1:750", "TextString=1:1000"},
                     drawn.Where(Function(l) l(0).StartsWith("NS_") AndAlso l(1) = "MText" AndAlso l(4) = "Height=2").Select(Function(l) l.Last()))
    End Sub

    <Fact>
    Public Sub BlocoModeloAusente()
        Dim drawn = Run(IO.File.ReadAllText(Example), "2+00.00", "3+00.00", "NAO_EXISTE")
        Assert.Equal({"Invalid input: the drawing holds no block named NAO_EXISTE"}, Messages)
        ' The first sheet's layout is made, then nothing is drawn on it or after it.
        Assert.Equal({"Layout Model", "Layout Layout1", "Layout1 PViewport", "Layout NS_SL-40"}, drawn.Select(Function(l) l(0) & " " & l(1)))
    End Sub

    <Fact>
    Public Sub MatrizSoDasLinhasNoIntervalo()
        DrawingFile.Load(Example)
        Dim oCorridor = New Autodesk.AECC.Interop.UiRoadway.AeccRoadwayApplication().ActiveDocument.Corridors.Item("Canal")
        Dim oBaseline = oCorridor.Baselines.Item(0)
        DataExtractorNotaDeServico.preencheMatrizPontoCota(oCorridor, oBaseline, oBaseline.Alignment.SampleLineGroups.Item(0), 40, 60, "Top")
        Dim m = DataExtractorNotaDeServico.matrizPontoCota
        Dim linha = Function(i As Integer, colunas As IEnumerable(Of Integer)) colunas.Select(Function(c) Math.Round(CDbl(m(i, c)), 6)).ToArray()
        ' One row per sample line (20, 40, 60, 100); only 40 and 60 are in the range.
        Assert.Equal({0.0, 0, 3, 3, 2, 4, 0, 0}, Enumerable.Range(0, 4).SelectMany(Function(i) linha(i, {198, 199})))
        Assert.Equal({-2, 97.92, -6, 99.92, -8.1, 100.55, 0, 0, 2, 97.9, 6, 99.92, 10.25, 101.05}, linha(1, Enumerable.Range(0, 14)))
        ' Corners, widths, heights and margins, counts, axis elevation, marker shifts, width.
        Assert.Equal({501030, 7499000, 501050, 7499006, 10.25, -8.1, 1.9, 6, 3, 3, 97.91, 0.95, 6, 10, -10, 18.35}, linha(1, Enumerable.Range(190, 16)))
        Assert.Equal(2, DataExtractorNotaDeServico.controlaSecao)
    End Sub
End Class
