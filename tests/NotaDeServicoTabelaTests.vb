Imports C3DDLL.C3DDLL

''' <summary>
''' Job 7, Nota de Serviço - Tabela (NOTADESERVICOCANAL), on the example drawing's corridor "Canal":
''' sections at the sample lines 20, 40, 60 and 100 of "Eixo 1".
''' </summary>
Public Class NotaDeServicoTabelaTests
    ''' <summary>Runs the command picking link code Top and the station range; the report's rows, or Nothing.</summary>
    Private Shared Function Run(ByVal xml As String, ByVal inicio As String, ByVal fim As String) As String()()
        Return ExecuteReport(xml, "NOTADESERVICOCANAL", "RelNotaDeServico.xls",
                             Sub(f)
                                 Ctl(Of ComboBox)(f, "LinkCodeCombo").SelectedItem = "Top"
                                 Ctl(Of TextBox)(f, "StartStaEdit").Text = inicio
                                 Ctl(Of TextBox)(f, "EndStaEdit").Text = fim
                             End Sub)
    End Function

    <Fact>
    Public Sub TabelaDasSecoesNoIntervalo()
        Dim rows = Run(IO.File.ReadAllText(Example), "1+00.00", "3+10.00")
        Assert.Equal("Nota de Serviço - Canal", rows(1)(0))
        Dim blocos = Enumerable.Range(0, rows.Length).Where(Function(i) rows(i)(0) = "Estaca:").ToArray()
        Assert.Equal({"1+00.", "2+00.", "3+00."}, blocos.Select(Function(i) rows(i)(1).Substring(0, 5)))
        For Each i In blocos
            Assert.Equal({"Pto.", "Dist", "Cota"}, {rows(i + 1)(0), rows(i + 2)(0), rows(i + 3)(0)})
            Assert.Equal(5, Array.IndexOf(rows(i + 1), "EIXO"))
        Next
        ' 20: seven points of the Top links (the Datum link's point left out); 40: six, the axis
        ' added at the section's elevation there; 60: points listed out of order in the drawing.
        Assert.Equal({"Pto.", "OFFSET", "", "2", "1", "EIXO", "1", "2", "OFFSET"}, rows(blocos(0) + 1))
        Assert.Equal({"Dist", "-9,200", "", "-6,000", "-2,000", "0", "2,000", "6,000", "8,400"}, rows(blocos(0) + 2))
        Assert.Equal({"Cota", "100,350", "", "100,000", "97,960", "97,960", "97,960", "100,000", "100,800"}, rows(blocos(0) + 3))
        Assert.Equal({"Cota", "100,550", "", "99,920", "97,920", "97,910", "97,900", "99,920", "101,050"}, rows(blocos(1) + 3))
        Assert.Equal({"Pto.", "OFFSET", "", "", "1", "EIXO", "1", "2", "OFFSET"}, rows(blocos(2) + 1))
        Assert.Equal({"Dist", "-5,500", "", "", "-2,000", "0", "2,000", "6,000", "9,000"}, rows(blocos(2) + 2))
    End Sub

    <Fact>
    Public Sub NovaExecucaoNaoTrazCelulasDaAnterior()
        Run(IO.File.ReadAllText(Example), "1+00.00", "3+00.00")
        Dim rows = Run(IO.File.ReadAllText(Example), "2+00.00", "3+00.00")
        Assert.Equal(2, rows.Count(Function(r) r(0) = "Estaca:"))
        Assert.Equal(9, rows.Last().Length)
    End Sub

    <Fact>
    Public Sub ErroAoMontarORelatorioMostraSuaCausa()
        ' One section of 60 points on code Top, more columns than a block's table holds.
        Dim pontos = String.Join("", Enumerable.Range(0, 60).Select(Function(i) $"<Point offset=""{i - 30}"" elevation=""100""/>"))
        Dim xml = "<Drawing><Alignment name=""E"" easting=""0"" northing=""0"" azimuth=""90"" increment=""20""><Tangent length=""100""/>" &
                  "<SampleLineGroup name=""G""><SampleLine name=""S20"" station=""20""/></SampleLineGroup></Alignment><Corridor name=""C""><Baseline alignment=""E"">" &
                  $"<Section station=""20"">{pontos}<Link codes=""Top"" points=""{String.Join(" ", Enumerable.Range(1, 60))}""/></Section></Baseline></Corridor></Drawing>"
        Run(xml, "1+00.00", "1+00.00")
        Assert.Equal({New IndexOutOfRangeException().Message}, Messages)
    End Sub

    <Fact>
    Public Sub FaixaVaziaOuSemCorredorNaoGeraRelatorio()
        Assert.Null(Run(IO.File.ReadAllText(Example), "3+10.00", "1+00.00"))
        Assert.Equal({"The StartStation Value is out of range"}, Messages)
        Assert.Null(Run("<Drawing/>", "1+00.00", "3+10.00"))
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub EstacaForaDoIntervaloAvisaUmaVez()
        RunCommand(NewDrawing(IO.File.ReadAllText(Example)), "NOTADESERVICOCANAL",
                   Sub(f)
                       Dim inicio = Ctl(Of TextBox)(f, "StartStaEdit")
                       f.Activate()
                       inicio.Focus()
                       Application.DoEvents()
                       inicio.Text = "9+00.00"
                       ' Into the other box: the message box then takes the focus from it.
                       Ctl(Of TextBox)(f, "EndStaEdit").Focus()
                       Application.DoEvents()
                   End Sub)
        Assert.Equal({"The StartStation Value is out of range"}, Messages)
    End Sub

    ''' <summary>ExtractDataNSCanal on the example's canal, code Top.</summary>
    Private Shared Function Extrai(ByVal inicio As Double, ByVal fim As Double) As Scripting.Dictionary
        DrawingFile.Load(Example)
        Dim oCorridor = New Autodesk.AECC.Interop.UiRoadway.AeccRoadwayApplication().ActiveDocument.Corridors.Item("Canal")
        Dim oBaseline = oCorridor.Baselines.Item(0)
        DataExtractorNotaDeServico.ExtractDataNSCanal(oCorridor, oBaseline, oBaseline.Alignment.SampleLineGroups.Item(0), inicio, fim, "Top")
        Return DataExtractorNotaDeServico.g_oSlopeStakeData
    End Function

    ''' <summary>One field of each point, or each text, decimal commas read as points.</summary>
    Private Shared Function Campo(ByVal pontos As Object, Optional ByVal indice As Integer = -1) As String()
        Return CType(pontos, Object()).Select(Function(p) CStr(If(indice < 0, p, p(indice))).Replace(",", ".")).ToArray()
    End Function

    <Fact>
    Public Sub SoAsLinhasDoIntervaloComLimitesEntram()
        Assert.Equal({20.0, 40.0, 60.0}, CType(Extrai(20, 60).Keys(), Object()).Select(Function(k) CDbl(k)))
        Assert.Equal({40.0}, CType(Extrai(20.01, 59.99).Keys(), Object()).Select(Function(k) CDbl(k)))
    End Sub

    <Fact>
    Public Sub LadosDoEixoParaForaComInclinacoesECorteOuAterroNasPontas()
        Dim dados = Extrai(0, 100)
        Dim e20 = dados.Item(20.0)
        Assert.Equal({"-2", "-6", "-9.2"}, Campo(e20(nLeftIndex), nOffsetIndex))
        Assert.Equal({"Toe", "TopBank", "Daylight"}, Campo(e20(nLeftIndex), nCodeIndex))
        Assert.Equal({"0", "2", "6", "8.4"}, Campo(e20(nRightIndex), nOffsetIndex))
        Assert.Equal({"", "1:0.51", "1:0.11"}, Campo(e20(nLeftIndex), nSlopeIndex))
        Assert.Equal({"", "0.00%", "1:0.51", "1:0.33"}, Campo(e20(nRightIndex), nSlopeIndex))
        ' Outermost two points: cut (C) or fill (F), the distance, the slope as GetSlopeData is given it.
        Assert.Equal({"C0.35", "@3.20", "1:-0.11"}, Campo(e20(nLeftEndIndex)))
        Assert.Equal({"F0.78", "@3.00", "1:0.26"}, Campo(dados.Item(60.0)(nRightEndIndex)))
        Assert.Null(dados.Item(100.0)(nLeftEndIndex))
    End Sub
End Class
