' Extracts the corridor section points of one link code at each sample line within a station
' range, and turns them into one printable sheet per sample line. preencheMatrizPontoCota first
' calls ExtractDataNSCanal, which gets each station's points from GetSectionPoints, splits them
' into left and right sides and adds slopes and end-column text into g_oSlopeStakeData. It then
' copies them, with the section view's geometry, into one row of matrizPontoCota per sample line.
' montaLayout must run afterwards with the same sample line group and range, because it matches
' rows to sample lines only by their position in the group. It builds each sheet from the template
' block, a scaled viewport, two tables of offsets and elevations, and numbered markers drawn in
' model space. The Format* helpers format values with the drawing's Civil 3D ambient settings.
Imports Autodesk
Imports Autodesk.AECC.Interop.Land
Imports Autodesk.AECC.Interop.Roadway
Imports Autodesk.AutoCAD.Interop.Common
Imports System.Math
Imports Scripting
Imports Autodesk.AutoCAD.Interop

Namespace C3DDLL
''' <summary>
''' All state lives in module-level fields, so every caller shares the same arrays and dictionary,
''' and each fill replaces what the previous call left there.
''' </summary>
Public Module DataExtractorNotaDeServico
    ''' <summary>
    ''' One row per sample line of the group, columns 0 to 205. Point pairs start at column 0, and
    ''' the per-section summary values sit in columns 190 to 205, as described on
    ''' preencheMatrizPontoCota. ReDim there zeroes it, and montaLayout reads it.
    ''' </summary>
    Public matrizPontoCota(,)
    Private linhaFinal As Integer

    Public matrizPosixLinks(,)
    Public linhaMatrizPosixLinks As Integer
    Public matrizEsquerda(,)
    Public matrizDireita(,)
    ''' <summary>
    ''' These counters are set by preencheMatrizPontoCota. Row counts equal the number of sample
    ''' lines in the group, and column counts are the most columns one side needed.
    ''' </summary>
    Public linhaMatrizEsquerda As Integer
    Public linhaMatrizDireita As Integer
    Public colunaMatrizDireita As Integer
    Public colunaMatrizEsquerda As Integer
    ''' <summary>
    ''' The number of sections that preencheMatrizPontoCota actually filled, which can be fewer than
    ''' the rows.
    ''' </summary>
    Public controlaSecao As Integer

    Public matrizFinalTeste(,)

    Public matrizDados(,)
    Public linhaMatrizDados As Integer

    'Constantes para tabela offsets
    Public Const nStartStationIndex As Integer = 0
    Public Const nStartNorthingIndex As Integer = 1
    Public Const nStartEastingIndex As Integer = 2
    Public Const nEndStationIndex As Integer = 3
    Public Const nEndNorthingIndex As Integer = 4
    Public Const nEndEastingIndex As Integer = 5
    Public Const nLengthValueIndex As Integer = 6
    Public Const nDirectionIndex As Integer = 7
    Public Const nLastIndex As Integer = 7

    ''' <summary>
    ''' Slots of the per-station array in g_oSlopeStakeData: 0 and 1 hold the left and right point
    ''' arrays, 2 and 3 the end-column info of each side.
    ''' </summary>
    Public Const nLeftIndex As Integer = 0
    Public Const nRightIndex As Integer = 1
    Public Const nLeftEndIndex As Integer = 2
    Public Const nRightEndIndex As Integer = 3

    ''' <summary>
    ''' Slots of each point array built by GetSectionPoints and completed by ExtractDataNSCanal.
    ''' </summary>
    Public Const nCodeIndex As Integer = 0
    Public Const nOffsetIndex As Integer = 1
    Public Const nElevIndex As Integer = 2
    Public Const nSlopeIndex As Integer = 3

    Public contaColuna As Integer

    Public matrizNSExcel(50, 50) As String
    Public matriz2(50, 50) As String

    ''' <summary>
    ''' Keyed by station (Double). ExtractDataNSCanal fills it, preencheMatrizPontoCota reads it
    ''' with Exists and Item, and montaLayout empties it at its start.
    ''' </summary>
    Public g_oSlopeStakeData As New Scripting.Dictionary

    ''' <summary>
    ''' Reaches the settings through late binding (CObj) on the database's AeccRoadDb section
    ''' ambient coordinate settings. The other helpers use the alignment ambient settings instead.
    ''' </summary>
    Public Function FormatCoordSettings(ByVal dDis As Double) As String
        Dim m_SetC As AeccSettingsCoordinate

        ' The trailing True argument is passed unchanged to FormatDistance, as in
        ' FormatDistSettings and FormatElevSettings.
        m_SetC = CObj(DLLC3DDLLCommands.g_oAeccDb).AeccRoadDb.Settings.SectionSettings.AmbientSettings.CoordinateSettings

        Return FormatDistance(dDis, m_SetC.Unit.Value, _
                        m_SetC.Precision.Value, m_SetC.Rounding.Value, _
                        m_SetC.Sign.Value, True)
    End Function

    ''' <summary>
    ''' Formats a distance with the unit, precision, rounding and sign from the alignment ambient
    ''' distance settings of g_oAeccDb.
    ''' </summary>
    Public Function FormatDistSettings(ByVal dDis As Double) As String
        Dim m_SetD As AeccSettingsDistance

        m_SetD = DLLC3DDLLCommands.g_oAeccDb.Settings.AlignmentSettings.AmbientSettings.DistanceSettings

        Return FormatDistance(dDis, m_SetD.Unit.Value, _
                        m_SetD.Precision.Value, m_SetD.Rounding.Value, _
                        m_SetD.Sign.Value, True)
    End Function

    ''' <summary>
    ''' Passes every direction setting (format, direction, capitalization, measurement type and
    ''' bearing quadrant) to FormatDirection, so the text follows the drawing's alignment direction
    ''' style.
    ''' </summary>
    Public Function FormatDirSettings(ByVal dDirection As Double) As String

        Dim m_SetD As AeccSettingsDirection

        m_SetD = DLLC3DDLLCommands.g_oAeccDb.Settings.AlignmentSettings.AmbientSettings.DirectionSettings

        Return FormatDirection(dDirection, m_SetD.Unit.Value, _
                        m_SetD.Precision.Value, m_SetD.Rounding.Value, _
                        m_SetD.Format.Value, m_SetD.Direction.Value, _
                        m_SetD.Capitalization.Value, m_SetD.Sign.Value, _
                        m_SetD.MeasurementType.Value, m_SetD.BearingQuadrant.Value)
    End Function

    ''' <summary>
    ''' Formats an elevation with the alignment ambient elevation settings, using the same
    ''' FormatDistance routine as distances.
    ''' </summary>
    Public Function FormatElevSettings(ByVal dDis As Double) As String

        Dim m_SetD As AeccSettingsElevation

        m_SetD = DLLC3DDLLCommands.g_oAeccDb.Settings.AlignmentSettings.AmbientSettings.ElevationSettings

        Return FormatDistance(dDis, m_SetD.Unit.Value, _
                              m_SetD.Precision.Value, m_SetD.Rounding.Value, _
                              m_SetD.Sign.Value, True)
    End Function

    ''' <summary>
    ''' Deletes qtdeItensPaperSpace - 1 viewports, one per pass, entering model space and
    ''' returning to paper space before each ActivePViewport delete. With qtdeItensPaperSpace of 0
    ''' or 1 nothing is deleted.
    ''' </summary>
    Public Function excluiViewports(ByVal nome As String)

        ' Every failing statement below is skipped. If the layout name is not found, the remaining
        ' steps run on whatever layout was already active.
        On Error Resume Next

        Dim i As Integer
        Dim qtdeItensPaperSpace As Integer

        Dim oAcad As AutoCAD.Interop.AcadApplication
        oAcad = Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication

        oAcad.ActiveDocument.ActiveLayout = oAcad.ActiveDocument.Layouts.Item(nome)
        oAcad.ActiveDocument.ActiveSpace = AcActiveSpace.acPaperSpace
        ' Objects on a locked layer cannot be erased, so the current layer is unlocked before the
        ' deletions.
        oAcad.ActiveDocument.ActiveLayer.Lock = False

        qtdeItensPaperSpace = oAcad.ActiveDocument.PaperSpace.Count

        ' With 3 entities in paper space, this loop runs twice. Each pass deletes whatever
        ' viewport is active at that moment.
        For i = 1 To qtdeItensPaperSpace - 1
            oAcad.ActiveDocument.MSpace = True
            oAcad.ActiveDocument.ActiveSpace = AcActiveSpace.acPaperSpace
            oAcad.ActiveDocument.ActivePViewport.Delete()
        Next i

    End Function

    ''' <summary>
    ''' For each sample line of the group within [stationStart, stationEnd], creates or reuses the
    ''' sheet "prefix_name" and clears its viewports. It inserts the nomeTemplate block, adds a
    ''' viewport scaled by section width and zoomed to the points, and writes tables for the left
    ''' and right points. It adds texts for station, axis elevation, width, title, stretch and
    ''' scale, and draws a leader, circle and number at each point in model space. It needs
    ''' matrizPontoCota filled beforehand by preencheMatrizPontoCota for this group and range.
    ''' </summary>
    Public Function montaLayout(ByVal oCorridor As AeccCorridor, ByVal oBaseline As AeccBaseline, ByVal oSampleLineGroups As AeccSampleLineGroup, ByVal stationStart As Double, ByVal stationEnd As Double, ByVal sCodeName As String, ByVal linhaMatrizDireita As Integer, ByVal colunaMatrizDireita As Integer, ByVal linhaMatrizEsquerda As Integer, ByVal colunaMatrizEsquerda As Integer, ByVal controlaSecao As Integer, ByVal nomeTemplate As String, ByVal txtTrecho As String, ByVal txtTituloProjeto As String, ByVal txtPrefixo As String, ByVal qtdeSampleLines As Double) As Boolean

        Dim oSampleLines As AeccSampleLines
        oSampleLines = oSampleLineGroups.SampleLines

        Dim txtEscala As String
        Dim larguraSecao As Double
        Dim fatorEscala As Double

        Dim acadLayout As AutoCAD.Interop.Common.AcadLayout
        Dim elevMin As Double
        Dim elevMax As Double

        Dim size() As Double
        Dim insPt() As Double
        Dim introPt() As Double
        Dim introPt2() As Double

        Dim larguraPapel As Double
        Dim alturaPapel As Double
        Dim escalaBloco As Double
        Dim rotacaoBloco As Double

        Dim linhaInicialX As Double
        Dim linhaInicialY As Double

        Dim plotLayoutX As Double
        Dim plotLayoutY As Double

        Dim tituloOffsetX As Double
        Dim tituloOffsetY As Double

        Dim cab1X As Double
        Dim cab1Y As Double

        Dim cab2X As Double
        Dim cab2Y As Double

        Dim cab3X As Double
        Dim cab3Y As Double

        Dim sampLine As AeccSampleLine
        Dim sectionView As AeccSectionView

        Dim bottomLeft As Object
        Dim topRight As Object
        Dim pontoMinimo As Object
        Dim pontoMaximo As Object
        Dim limiteMin As Object
        Dim limiteMax As Object

        Dim nameLayout As String
        Dim configLayout As String

        Dim margemSupDir As Object
        Dim margemInfEsq As Object

        Dim left As Double
        Dim right As Double
        Dim top As Double
        Dim bottom As Double

        Dim contSecao As Integer
        Dim sampCont As Integer
        Dim secaoAtual As Integer

        Dim oApp As Autodesk.AECC.Interop.UiLand.AeccApplication
        Dim oDoc As Autodesk.AECC.Interop.UiLand.AeccDocument

        Dim sectionData As Object
        Dim cantoMax As Object
        Dim insertionPoint As Object
        Dim vIntroPoint As Object
        Dim curStationBox As Object
        Dim endStationBox As Object

        Dim lastOffset As Object
        Dim curOffset As Object
        Dim lastElev As Object
        Dim curElev As Object
        Dim curElevMin As Double
        Dim curElevMax As Double
        Dim endStationColumnPoint As Integer
        Dim iLayout As Integer
        Dim curStationLine As AutoCAD.Interop.Common.AcadLine
        Dim layoutExiste As Boolean
        Dim curStationCircle As AutoCAD.Interop.Common.AcadCircle
        Dim addPlaceHolderRep As Integer

        Dim viewport As AutoCAD.Interop.Common.AcadPViewport

        Dim endStationText As AutoCAD.Interop.Common.AcadMText

        Dim tabela As AutoCAD.Interop.Common.AcadTable

        Dim ptoX As AutoCAD.Interop.Common.AcadMText
        Dim ptoY As AutoCAD.Interop.Common.AcadMText
        Dim gle As AutoCAD.Interop.Common.AcadMText
        Dim idperfil As AutoCAD.Interop.Common.AcadMText
        Dim cst As AutoCAD.Interop.Common.AcadMText
        Dim csst As AutoCAD.Interop.Common.AcadMText

        Dim number As Integer
        Dim number2 As Integer

        Dim oAcadDoc As Object
        ' The AutoCAD document drives layouts, spaces and entities. The Civil 3D UI application
        ' below is used for ZoomWindow.
        oAcadDoc = Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication.ActiveDocument

        ' The Civil 3D land UI application is obtained by its COM ProgID through the host
        ' application's GetInterfaceObject.
        oApp = DLLC3DDLLCommands.oApp.GetInterfaceObject("AeccXUiLand.AeccApplication.6.0")
        oDoc = oApp.ActiveDocument

        g_oSlopeStakeData.RemoveAll()

        insPt = New Double(2) {}

        ' Paper width and height in drawing units, used only to centre the 280 by 201 template
        ' below.
        larguraPapel = 297.0
        alturaPapel = 210.0

        size = New Double(2) {}

        introPt = New Double(2) {}

        introPt2 = New Double(2) {}

        ' This count is replaced, for each line in range, by that line's section view count.
        sampCont = oSampleLineGroups.SampleLines.Count
        number = 0

        ' contSecao (starting at 0 by default) and number both advance once per sample line, in
        ' range or not. So contSecao stays equal to the row preencheMatrizPontoCota wrote for the
        ' same line, and number stays equal to that line's index for Item(number).
        For Each sampLine In oSampleLineGroups.SampleLines

            'seleciona section line com base no pto em que o trecho comeca
            If (sampLine.Station >= stationStart And sampLine.Station <= stationEnd) Then

                sampCont = oSampleLines.Item(number).SectionViews.Count
                sampLine.GetBoundingBox(limiteMin, limiteMax)

                lastOffset = matrizPontoCota(contSecao, 190) ' pvi
                lastElev = matrizPontoCota(contSecao, 191) 'pvi

                ' A sample line in range with no section views, or no point of the code, gets no
                ' sheet; the run goes on with the next line.
                If sampCont = 0 Or matrizPontoCota(contSecao, 198) + matrizPontoCota(contSecao, 199) = 0 Then
                    ' Jumping to ProximaLinha, rather than leaving the loop body another way,
                    ' still advances contSecao and number so they stay aligned with the next line.
                    GoTo ProximaLinha
                Else
                    oSampleLines.Item(number).SectionViews.Item(0).GetBoundingBox(pontoMinimo, pontoMaximo)

                    ' The right extreme minus the (negative) left extreme. For example, 30 and -25
                    ' give 55, which picks 1:500 below. This is the same value
                    ' preencheMatrizPontoCota stores in column 205.
                    larguraSecao = matrizPontoCota(contSecao, 194) + -1 * matrizPontoCota(contSecao, 195) 'gleEsq + gleDir

                    layoutExiste = False
                    nameLayout = txtPrefixo & "_" & sampLine.Name

                    ' A layout already named txtPrefixo & "_" & name, as an earlier run made it, is
                    ' reused. Otherwise a new one is created.
                    For iLayout = 0 To _
                            CInt(oAcadDoc.Layouts.count - 1)
                        If (oAcadDoc.Layouts(iLayout).Name = _
                                nameLayout) Then
                            layoutExiste = True
                            Exit For
                        End If
                    Next iLayout

                    If (Not layoutExiste) Then
                        acadLayout = oAcadDoc.Layouts.Add(nameLayout)
                    Else
                        acadLayout = oAcadDoc.Layouts(nameLayout)
                    End If

                    ' The plot device is set to the "DWF6 ePlot.pc3" configuration on every run,
                    ' for new and reused sheets alike. The two reads that follow do not change the
                    ' layout.
                    oAcadDoc.Layouts(nameLayout).ConfigName = "DWF6 ePlot.pc3"
                    configLayout = oAcadDoc.Layouts(nameLayout).CanonicalMediaName
                    configLayout = oAcadDoc.Layouts(nameLayout).ConfigName

                    ' The new sheet is made current, so after these three checks its plot rotation
                    ' is always 90 degrees. Each change is followed by a regen.
                    oAcadDoc.ActiveLayout = oAcadDoc.Layouts(nameLayout)
                    If (oAcadDoc.ActiveLayout.PlotRotation = AcPlotRotation.ac0degrees) Then
                        oAcadDoc.ActiveLayout.PlotRotation = AcPlotRotation.ac90degrees
                        oAcadDoc.Regen(AcRegenType.acAllViewports)
                    End If

                    If (oAcadDoc.ActiveLayout.PlotRotation = AcPlotRotation.ac180degrees) Then
                        oAcadDoc.ActiveLayout.PlotRotation = AcPlotRotation.ac90degrees
                        oAcadDoc.Regen(AcRegenType.acAllViewports)
                    End If

                    If (oAcadDoc.ActiveLayout.PlotRotation = AcPlotRotation.ac270degrees) Then
                        oAcadDoc.ActiveLayout.PlotRotation = AcPlotRotation.ac90degrees
                        oAcadDoc.Regen(AcRegenType.acAllViewports)
                    End If

                    acadLayout.Document.Activate()

                    ' Viewports left on a reused sheet are removed before the new one is added, so
                    ' ActivePViewport later refers to the viewport made here.
                    excluiViewports(nameLayout)

                    ''''''''''''''''''
                    'Montando template'
                    ''''''''''''''''''
                    oAcadDoc.Layouts(nameLayout).GetPaperMargins(margemInfEsq, margemSupDir)

                    top = margemSupDir(1)
                    bottom = margemSupDir(1)
                    left = margemInfEsq(0)
                    right = margemSupDir(0)

                    ' Centres the 280 by 201 template on the paper, then shifts by the margins. X
                    ' starts at (297 - 280) / 2 = 8.5 and Y at (210 - 201) / 2 = 4.5, before the
                    ' margin values are subtracted.
                    insPt(0) = (larguraPapel - 280) / 2 - top
                    insPt(1) = (alturaPapel - 201) / 2 - left
                    insPt(2) = 0

                    rotacaoBloco = 0
                    escalaBloco = 1

                    ' After the layout switch the document is normally in paper space, so the
                    ' template lands on the sheet. In model space it would go into the model
                    ' instead.
                    If (oAcadDoc.ActiveSpace = AcActiveSpace.acModelSpace) Then
                        oAcadDoc.ModelSpace.InsertBlock(insPt, nomeTemplate, escalaBloco, escalaBloco, escalaBloco, rotacaoBloco)
                    Else
                        oAcadDoc.PaperSpace.InsertBlock(insPt, nomeTemplate, escalaBloco, escalaBloco, escalaBloco, rotacaoBloco)
                    End If

                    oAcadDoc.Regen(AcRegenType.acAllViewports)

                    ' Anchor points on the template, all relative to its insertion point. The
                    ' viewport's lower-left corner is at (+5, +48). Later texts go to (55.2937,
                    ' 11.8162) for the axis elevation, (55.2937, 8.5) for the width, and (141,
                    ' 10), (211, 10) and (259, 9.5) for title, stretch and scale.
                    linhaInicialX = insPt(0) + 5
                    linhaInicialY = insPt(1) + 48
                    plotLayoutX = insPt(0) + 55.2937
                    plotLayoutY = insPt(1) + 11.8162

                    tituloOffsetX = insPt(0) + 55.2937
                    tituloOffsetY = insPt(1) + 8.5

                    cab1X = insPt(0) + 141
                    cab1Y = insPt(1) + 10
                    cab2X = insPt(0) + 211
                    cab2Y = insPt(1) + 10
                    cab3X = insPt(0) + 259
                    cab3Y = insPt(1) + 9.5

                    ''''''''''''''''''''''''
                    'Montando perfil longo'
                    ''''''''''''''''''''''''

                    sectionView = sampLine.SectionViews.Item(0)

                    oAcadDoc.ActiveSpace = AcActiveSpace.acPaperSpace

                    'insira a viewPort para a seção transversal
                    Dim vwportH As Double
                    vwportH = 270
                    Dim vwportV As Double
                    vwportV = 140.5

                    ' The viewport is placed by its centre, so adding half of 270 and half of
                    ' 140.5 (135 and 70.25) puts its lower-left corner exactly at linhaInicialX,
                    ' linhaInicialY.
                    introPt2(0) = linhaInicialX + (vwportH / 2)
                    introPt2(1) = linhaInicialY + (vwportV / 2)
                    introPt2(2) = 0

                    'insere o viewport
                    viewport = oAcadDoc.PaperSpace.AddPViewport(introPt2, vwportH, vwportV)

                    Dim vCenter(0 To 2) As Double

                    vCenter(0) = 1
                    vCenter(1) = 1
                    vCenter(2) = 1

                    ' The viewport is switched on, and model space is entered through it, so
                    ' ActivePViewport can receive the custom scale.
                    viewport.Display(True)

                    oAcadDoc.MSpace = True

                    viewport.Document.Activate()
                    ' fatorEscala is the viewport custom scale, 1000 divided by the scale
                    ' denominator: 1:200 gives 5, 1:500 gives 2, 1:750 gives 4/3 and 1:1000 gives 1,
                    ' which also takes every larguraSecao above 180.
                    If larguraSecao <= 50 Then
                        fatorEscala = 5
                        txtEscala = "1:200"
                    ElseIf larguraSecao > 50 And larguraSecao <= 120 Then
                        fatorEscala = 2
                        txtEscala = "1:500"
                    ElseIf larguraSecao > 120 And larguraSecao <= 180 Then
                        fatorEscala = 4 / 3
                        txtEscala = "1:750"
                    Else
                        fatorEscala = 1
                        txtEscala = "1:1000"
                    End If

                    acadLayout.Document.Activate()
                    oAcadDoc.MSpace = True
                    ' The scale is applied while in model space of the viewport, followed by a
                    ' regen of that viewport. The document then returns to paper space.
                    oAcadDoc.ActivePViewport.CustomScale = fatorEscala
                    oAcadDoc.MSpace = True
                    oAcadDoc.Regen(AcRegenType.acActiveViewport)
                    oAcadDoc.MSpace = True
                    oAcadDoc.ActiveSpace = AcActiveSpace.acPaperSpace

                    sectionView = sampLine.SectionViews.Item(0)

                    elevMax = sectionView.ElevationMax
                    elevMin = sectionView.ElevationMin

                    'Pega bound location the section view
                    sectionView.GetBoundingBox(bottomLeft, topRight)

                    ' 190 + 203 reduces to the axis X, so the left X is the axis X plus the
                    ' leftmost offset. For example, corner 1000, axis 1030 and leftmost offset -25
                    ' give 1005. Y is the view bottom raised by the lowest point's height (196),
                    ' less the margin of 202. For example, 500 + (3 - 6) = 497.
                    bottomLeft(0) = matrizPontoCota(contSecao, 190) + matrizPontoCota(contSecao, 203) + matrizPontoCota(contSecao, 195) 'pvi + rotPvi + sobreLarg
                    bottomLeft(1) = matrizPontoCota(contSecao, 191) + (matrizPontoCota(contSecao, 196) - matrizPontoCota(contSecao, 202))  'pvi + gle2

                    ' 192 - 203 also reduces to the axis X. For example, 1060 - 30 = 1030, and
                    ' adding the rightmost offset 30 gives 1060. Y is the view top less the
                    ' highest point's depth (201), plus the margin of 197. Together these frame
                    ' all points with 6 units to spare above and below.
                    topRight(0) = matrizPontoCota(contSecao, 192) - matrizPontoCota(contSecao, 203) + matrizPontoCota(contSecao, 194) 'pvc - rotPVC + sobreLarg
                    topRight(1) = matrizPontoCota(contSecao, 193) - (matrizPontoCota(contSecao, 201) - matrizPontoCota(contSecao, 197))  'zCurvaAlta - gle1

                    ' Zooming to the window changes the viewport's magnification. CustomScale is
                    ' therefore set again afterwards, so the sheet keeps the chosen ratio centred
                    ' on the points. The display is then locked so later pans inside the viewport
                    ' cannot move it.
                    oApp.ZoomWindow(bottomLeft, topRight)

                    oAcadDoc.ActivePViewport.CustomScale = fatorEscala
                    oAcadDoc.ActivePViewport.DisplayLocked = True

                    Dim profLongoOrigem(2) As Double

                    oAcadDoc.ActiveSpace = AcActiveSpace.acPaperSpace
                    oAcadDoc.MSpace = False

                    Dim numeroColunasTabela As Long
                    Dim numeroLinhasTabela As Long
                    Dim alturaTabela As Double
                    Dim larguraTabela As Double

                    ' The table for the left points: one column per left point (count in 198),
                    ' with 4 rows, of which the first is deleted. That leaves three rows: point
                    ' number, offset and elevation. Its initial 1 by 36 cells shrink by the 1/4
                    ' scale about the origin, so columns become 9 wide.
                    numeroLinhasTabela = 4
                    numeroColunasTabela = matrizPontoCota(contSecao, 198)
                    alturaTabela = 1
                    larguraTabela = 36

                    profLongoOrigem(0) = insPt(0) + 42.5
                    profLongoOrigem(1) = insPt(1) + 44.5
                    profLongoOrigem(2) = 0

                    'Desenha a legenda
                    tabela = oAcadDoc.PaperSpace.AddTable(profLongoOrigem, numeroLinhasTabela, numeroColunasTabela, alturaTabela, larguraTabela)
                    tabela.DeleteRows(0, 1)
                    tabela.ScaleEntity(profLongoOrigem, 1 / 4)

                    oAcadDoc.Regen(AcRegenType.acAllViewports)

                    '************************************************************************************
                    'Populando a tabela do perfil longo
                    '************************************************************************************

                    Dim countLine As Integer
                    Dim altEsq As Integer
                    Dim altDir As Integer
                    Dim cont4 As Integer

                    countLine = 1
                    altDir = 0
                    altEsq = 0
                    cont4 = 0

                    Dim cont4_p1 As Integer
                    Dim cont4_p2 As Integer

                    cont4_p1 = matrizPontoCota(contSecao, 198) * 2
                    cont4 = cont4_p1 - 1

                    ' cont4 is also advanced inside the body, so each pass consumes one
                    ' offset/elevation pair. For example, 3 left points read columns 0/1, 2/3 and
                    ' 4/5 into table columns 0, 1 and 2, numbered 1 to 3.
                    For cont4 = 0 To (cont4_p1 - 1)
                        'Esquerda
                        altEsq = 0
                        tabela.SetCellValue(altEsq, altDir, countLine)
                        tabela.SetCellTextHeight(altEsq, altDir, 1.5)
                        tabela.SetCellTextStyle(altEsq, altDir, "ARIAL")
                        tabela.SetAlignment(altEsq + 1, AcCellAlignment.acTopRight)
                        tabela.SetCellGridVisibility(altEsq, altDir, -1, False)
                        tabela.RowHeight = 2.25
                        altEsq = altEsq + 1

                        countLine = countLine + 1

                        '***************************************************
                        tabela.SetCellValue(altEsq, altDir, Format(-1 * matrizPontoCota(contSecao, cont4), "#0.000"))
                        tabela.SetCellTextHeight(altEsq, altDir, 1.5)
                        tabela.SetCellTextStyle(altEsq, altDir, "ARIAL")
                        tabela.SetAlignment(altEsq, AcCellAlignment.acTopRight)
                        tabela.SetCellGridVisibility(altEsq, altDir, -1, False)
                        tabela.RowHeight = 2.25
                        altEsq = altEsq + 1

                        '******************************************************
                        tabela.SetCellValue(altEsq, altDir, Format(matrizPontoCota(contSecao, cont4 + 1), "#0.000"))

                        tabela.SetCellTextHeight(altEsq, altDir, 1.5)
                        tabela.SetCellTextStyle(altEsq, altDir, "ARIAL")

                        tabela.SetCellGridVisibility(altEsq, altDir, -1, False)
                        tabela.RowHeight = 2.25
                        tabela.SetAlignment(altEsq, AcCellAlignment.acTopRight)

                        altDir = altDir + 1
                        cont4 = cont4 + 1
                    Next

                    ' The outermost point's number cell is overwritten with 33, the same label the
                    ' marker loop below writes at the last point.
                    tabela.SetCellValue(0, altDir - 1, 33)
                    oAcadDoc.Regen(AcRegenType.acAllViewports)

                    'Escreve no perfil longo a estaca da secao----
                    profLongoOrigem(0) = insPt(0) + 40
                    profLongoOrigem(1) = insPt(1) + 18.5
                    profLongoOrigem(2) = 0

                    ptoX = oAcadDoc.PaperSpace.AddMText(profLongoOrigem, 33, "")
                    ptoX.Height = 1.5
                    ptoX.StyleName = "ARIAL"
                    ' The station text comes from the alignment of the corridor's first baseline,
                    ' formatted with any station equations it holds.
                    ptoX.TextString = oCorridor.Baselines.Item(0).Alignment.GetStationStringWithEquations(sampLine.Station)
                    ptoX.AttachmentPoint = AcAttachmentPoint.acAttachmentPointMiddleCenter

                    profLongoOrigem(0) = plotLayoutX
                    profLongoOrigem(1) = plotLayoutY
                    profLongoOrigem(2) = 0

                    ' The axis elevation from column 200, with three decimals. For example,
                    ' 123.4567 becomes "123.457".
                    ptoY = oAcadDoc.PaperSpace.AddMText(profLongoOrigem, 17, Format(matrizPontoCota(contSecao, 200), "#0.000"))
                    ptoY.Height = 1.5
                    ptoY.StyleName = "ARIAL"
                    ptoY.AttachmentPoint = AcAttachmentPoint.acAttachmentPointMiddleRight

                    profLongoOrigem(0) = tituloOffsetX
                    profLongoOrigem(1) = tituloOffsetY
                    profLongoOrigem(2) = 0

                    ' The section width from column 205, printed next to the axis elevation.
                    gle = oAcadDoc.PaperSpace.AddMText(profLongoOrigem, 17, Format(matrizPontoCota(contSecao, 205), "#0.000"))
                    gle.Height = 1.5
                    gle.StyleName = "ARIAL"
                    gle.AttachmentPoint = AcAttachmentPoint.acAttachmentPointMiddleRight

                    '***********************************************************************************************
                    'Escreve o titulo do projeto--------------------------------------------------------------------
                    '***********************************************************************************************
                    profLongoOrigem(0) = cab1X
                    profLongoOrigem(1) = cab1Y
                    profLongoOrigem(2) = 0

                    idperfil = oAcadDoc.PaperSpace.AddMText(profLongoOrigem, 70, txtTituloProjeto)
                    idperfil.Height = 1.5
                    idperfil.StyleName = "ARIAL"
                    idperfil.AttachmentPoint = AcAttachmentPoint.acAttachmentPointMiddleCenter

                    '*************************************************************************************
                    'Escreve o nome do trecho-------------------------------------------------------------

                    profLongoOrigem(0) = cab2X
                    profLongoOrigem(1) = cab2Y
                    profLongoOrigem(2) = 0

                    cst = oAcadDoc.PaperSpace.AddMText(profLongoOrigem, 47.9643, txtTrecho)
                    cst.Height = 1.5
                    cst.StyleName = "ARIAL"
                    cst.AttachmentPoint = AcAttachmentPoint.acAttachmentPointMiddleCenter

                    'escreve a escala
                    profLongoOrigem(0) = cab3X
                    profLongoOrigem(1) = cab3Y
                    profLongoOrigem(2) = 0

                    csst = oAcadDoc.PaperSpace.AddMText(profLongoOrigem, 16, txtEscala)
                    csst.Height = 2
                    csst.StyleName = "ARIAL"
                    csst.AttachmentPoint = AcAttachmentPoint.acAttachmentPointMiddleCenter

                    profLongoOrigem(0) = 44
                    profLongoOrigem(1) = 20.5
                    profLongoOrigem(2) = 0

                    '************************************************************************************
                    'Desenha a legenda para as linhas de offset----------------------------------------
                    numeroLinhasTabela = 4

                    ' The second table lists the right points (count in 199). It sits 11 units
                    ' below the first (33.5 against 44.5) and is built and scaled the same way.
                    numeroColunasTabela = matrizPontoCota(contSecao, 199)
                    alturaTabela = 1
                    larguraTabela = 36

                    profLongoOrigem(0) = insPt(0) + 42.5
                    profLongoOrigem(1) = insPt(1) + 33.5
                    profLongoOrigem(2) = 0

                    tabela = oAcadDoc.PaperSpace.AddTable(profLongoOrigem, numeroLinhasTabela, numeroColunasTabela, alturaTabela, larguraTabela)

                    tabela.DeleteRows(0, 1)
                    tabela.ScaleEntity(profLongoOrigem, 1 / 4)

                    '************************************************************************************
                    countLine = 1
                    altDir = 0
                    altEsq = 0
                    cont4 = 0

                    cont4_p2 = matrizPontoCota(contSecao, 199) * 2

                    '************************************************************************************
                    'Populando para a direita e para a esquerda para os debaixo
                    For cont4 = matrizPontoCota(contSecao, 198) * 2 + 2 To cont4_p2 + cont4_p1 + 2 - 1
                        'Esquerda
                        altEsq = 0
                        tabela.SetCellValue(altEsq, altDir, countLine)
                        tabela.SetCellTextHeight(altEsq, altDir, 1.5)
                        tabela.SetCellTextStyle(altEsq, altDir, "ARIAL")
                        tabela.SetAlignment(altEsq + 1, AcCellAlignment.acTopRight)
                        tabela.SetCellGridVisibility(altEsq, altDir, -1, False)
                        tabela.RowHeight = 2.25
                        altEsq = altEsq + 1

                        countLine = countLine + 1

                        'Direita
                        tabela.SetCellValue(altEsq, altDir, Format(matrizPontoCota(contSecao, cont4), "#0.000"))
                        tabela.SetCellTextHeight(altEsq, altDir, 1.5)
                        tabela.SetCellTextStyle(altEsq, altDir, "ARIAL")
                        tabela.SetAlignment(altEsq, AcCellAlignment.acTopRight)
                        tabela.SetCellGridVisibility(altEsq, altDir, -1, False)
                        tabela.RowHeight = 2.25

                        cont4 = cont4 + 1
                        'Esquerda
                        altEsq = altEsq + 1
                        tabela.SetCellValue(altEsq, altDir, Format(matrizPontoCota(contSecao, cont4), "#0.000"))

                        tabela.SetCellTextHeight(altEsq, altDir, 1.5)
                        tabela.SetCellTextStyle(altEsq, altDir, "ARIAL")
                        tabela.SetCellGridVisibility(altEsq, altDir, -1, False)
                        tabela.RowHeight = 2.25
                        tabela.SetAlignment(altEsq, AcCellAlignment.acTopRight)

                        altDir = altDir + 1

                    Next

                    ' As with the left table, the outermost right point shows 33 in its number
                    ' cell.
                    tabela.SetCellValue(0, altDir - 1, 33)

                    '********************************************************
                    'Separador
                    secaoAtual = number

                    ' The four flags form a cycle that sets the leader length per point to +2, -5,
                    ' +5 and -2, then repeats. Neighbouring labels therefore alternate above and
                    ' below the ground line at different heights. chave3 is never set true, and
                    ' the flags are not reset between the two loops, so the right side continues
                    ' the cycle where the left side stopped.
                    Dim chave1 As Boolean
                    Dim chave2 As Boolean
                    Dim chave3 As Boolean
                    Dim chave4 As Boolean
                    chave1 = False
                    chave2 = False
                    chave3 = False
                    chave4 = False

                    ' This initial 5 is replaced by the cycle before its first use.
                    addPlaceHolderRep = 5

                    Dim raio As Double
                    raio = 0.5

                    Dim coluna As Integer

                    number2 = matrizPontoCota(contSecao, 198) * 2

                    coluna = 1

                    '/_____________________________________________________________
                    'CICLO PARA LINHAS, CIRCULOS E NUMEROS DOS PONTOS DE CIMA
                    '/_____________________________________________________________
                    For cont4 = 0 To number2 - 1

                        If (chave1 = False And chave2 = False And chave3 = False And chave4 = False) Then
                            chave1 = True
                            addPlaceHolderRep = 2
                        ElseIf (chave1 = True And chave2 = False And chave3 = False And chave4 = False) Then
                            chave4 = True
                            addPlaceHolderRep = -5
                        ElseIf (chave1 = True And chave2 = False And chave3 = False And chave4 = True) Then
                            chave2 = True
                            addPlaceHolderRep = 5
                        ElseIf (chave1 = True And chave2 = True And chave3 = False And chave4 = True) Then
                            chave1 = False
                            chave2 = False
                            chave4 = False
                            chave3 = False
                            addPlaceHolderRep = -2
                        End If

                        lastOffset = Nothing
                        lastElev = Nothing

                        ' Reading the elevation advances cont4, and Next adds one more, so the
                        ' loop steps by two through the pairs.
                        curOffset = matrizPontoCota(secaoAtual, cont4)
                        cont4 = cont4 + 1
                        curElev = matrizPontoCota(secaoAtual, cont4)

                        curElevMin = oSampleLines.Item(number).SectionViews.Item(0).ElevationMin
                        curElevMax = oSampleLines.Item(number).SectionViews.Item(0).ElevationMax

                        ' These calls only provide fresh three-element arrays, whose coordinates
                        ' are then overwritten.
                        sampLine.SectionViews.Item(0).GetBoundingBox(sectionData, cantoMax)
                        sampLine.SectionViews.Item(0).GetBoundingBox(vIntroPoint, insertionPoint)

                        sectionData(0) = matrizPontoCota(contSecao, 190)
                        sectionData(1) = matrizPontoCota(contSecao, 191)

                        cantoMax(0) = matrizPontoCota(contSecao, 192)
                        cantoMax(1) = matrizPontoCota(contSecao, 193)

                        ' 190 - 204 equals the axis X in drawing coordinates, the base for every
                        ' marker. For example, corner 1000 and 204 = -30 give 1030.
                        lastOffset = matrizPontoCota(contSecao, 190) + -1 * matrizPontoCota(contSecao, 204)
                        lastElev = matrizPontoCota(contSecao, 191)

                        ' The point in drawing space is the axis X plus its offset, and the view
                        ' bottom plus its height above ElevationMin. For example, offset -12.5 and
                        ' elevation 103.2 with minimum 100 and bottom 500 give (1017.5, 503.2).
                        ' With +2 the leader then ends at 505.2.
                        vIntroPoint(0) = lastOffset + curOffset
                        vIntroPoint(1) = lastElev + (curElev - curElevMin)
                        vIntroPoint(2) = 0

                        insertionPoint(0) = lastOffset + curOffset
                        insertionPoint(1) = lastElev + (curElev - curElevMin) + addPlaceHolderRep
                        insertionPoint(2) = 0

                        'linha de chamada
                        curStationLine = oAcadDoc.ModelSpace.AddLine(vIntroPoint, insertionPoint)

                        sampLine.SectionViews.Item(0).GetBoundingBox(curStationBox, endStationBox)

                        curStationBox(0) = lastOffset + curOffset
                        curStationBox(1) = lastElev + (curElev - curElevMin) + addPlaceHolderRep
                        curStationBox(2) = 0

                        ' The circle's centre is pushed a further 0.5 (its radius) along the
                        ' leader. Its edge therefore just meets the leader's end. For example, an
                        ' end at 505.2 going up gives centre 505.7, and an end at 498.2 going down
                        ' gives centre 497.7.
                        If addPlaceHolderRep > 0 Then
                            curStationBox(1) = insertionPoint(1) + 0.5
                        Else
                            curStationBox(1) = insertionPoint(1) - 0.5
                        End If

                        curStationCircle = oAcadDoc.ModelSpace.AddCircle(curStationBox, raio)

                        endStationBox(0) = lastOffset + curOffset
                        endStationBox(1) = lastElev + (curElev - curElevMin) + addPlaceHolderRep
                        endStationBox(2) = 0

                        ' The number is placed 0.25 left of and 0.25 above the circle's centre,
                        ' whichever way the leader points.
                        endStationBox(0) = curStationBox(0) - 0.25

                        If addPlaceHolderRep > 0 Then
                            endStationBox(1) = curStationBox(1) + 0.25
                        Else
                            endStationBox(1) = curStationBox(1) + 0.25
                        End If

                        ' After the advance, cont4 equals number2 - 1 only at the last pair, so
                        ' only the outermost left point is labelled "33". The others get running
                        ' numbers from 1.
                        If (cont4 = number2 - 1) Then
                            endStationText = oAcadDoc.ModelSpace.AddMText(endStationBox, 0.5, "33")
                        Else
                            endStationText = oAcadDoc.ModelSpace.AddMText(endStationBox, 0.5, coluna)

                            coluna = coluna + 1
                        End If

                        endStationText.Height = 0.5
                        endStationText.StyleName = "ARIAL"
                        endStationText.AttachmentPoint = AcAttachmentPoint.acAttachmentPointMiddleCenter

                    Next cont4

                    '/_____________________________________________________________
                    'CICLO PARA LINHAS, CIRCULOS E NUMEROS DOS PONTOS DE BAIXO
                    '/_____________________________________________________________
                    number2 = matrizPontoCota(contSecao, 199) * 2 + 2 + matrizPontoCota(contSecao, 198) * 2

                    ' Numbering restarts at 1 so the right markers match the right table's
                    ' columns.
                    coluna = 1
                    For cont4 = ((matrizPontoCota(contSecao, 198) * 2) + 2) To (number2 - 1)

                        vIntroPoint = Nothing
                        insertionPoint = Nothing
                        curOffset = Nothing
                        curElev = Nothing
                        endStationColumnPoint = 0
                        sectionData = Nothing
                        cantoMax = Nothing
                        curStationBox = Nothing
                        endStationBox = Nothing

                        If (chave1 = False And chave2 = False And chave3 = False And chave4 = False) Then
                            chave1 = True
                            addPlaceHolderRep = 2
                        ElseIf (chave1 = True And chave2 = False And chave3 = False And chave4 = False) Then
                            chave4 = True
                            addPlaceHolderRep = -5
                        ElseIf (chave1 = True And chave2 = False And chave3 = False And chave4 = True) Then
                            chave2 = True
                            addPlaceHolderRep = 5
                        ElseIf (chave1 = True And chave2 = True And chave3 = False And chave4 = True) Then
                            chave1 = False
                            chave2 = False
                            chave4 = False
                            chave3 = False
                            addPlaceHolderRep = -2
                        End If

                        lastOffset = Nothing
                        lastElev = Nothing

                        curOffset = matrizPontoCota(secaoAtual, cont4)
                        cont4 = cont4 + 1
                        curElev = matrizPontoCota(secaoAtual, cont4)

                        curElevMin = oSampleLines.Item(number).SectionViews.Item(0).ElevationMin
                        curElevMax = oSampleLines.Item(number).SectionViews.Item(0).ElevationMax

                        sampLine.SectionViews.Item(0).GetBoundingBox(sectionData, cantoMax)

                        sectionData(0) = matrizPontoCota(contSecao, 190)
                        sectionData(1) = matrizPontoCota(contSecao, 191)

                        cantoMax(0) = matrizPontoCota(contSecao, 192)
                        cantoMax(1) = matrizPontoCota(contSecao, 193)

                        ' 192 - 203 is again the axis X, reached from the mirrored edge. For
                        ' example, 1060 - 30 = 1030. Right markers therefore share the left
                        ' markers' base.
                        lastOffset = matrizPontoCota(contSecao, 192) - matrizPontoCota(contSecao, 203)
                        lastElev = matrizPontoCota(contSecao, 191)

                        sampLine.SectionViews.Item(0).GetBoundingBox(vIntroPoint, insertionPoint)

                        vIntroPoint(0) = lastOffset + curOffset
                        vIntroPoint(1) = lastElev + (curElev - curElevMin)
                        vIntroPoint(2) = 0

                        insertionPoint(0) = lastOffset + curOffset
                        insertionPoint(1) = lastElev + (curElev - curElevMin) + addPlaceHolderRep
                        insertionPoint(2) = 0

                        'linha de chamada
                        curStationLine = oAcadDoc.ModelSpace.AddLine(vIntroPoint, insertionPoint)

                        sampLine.SectionViews.Item(0).GetBoundingBox(curStationBox, endStationBox)

                        curStationBox(0) = lastOffset + curOffset
                        curStationBox(1) = lastElev + (curElev - curElevMin) + addPlaceHolderRep
                        curStationBox(2) = 0

                        If addPlaceHolderRep > 0 Then
                            curStationBox(1) = insertionPoint(1) + 0.5
                        Else
                            curStationBox(1) = insertionPoint(1) - 0.5
                        End If

                        curStationCircle = oAcadDoc.ModelSpace.AddCircle(curStationBox, raio)

                        endStationBox(0) = lastOffset + curOffset
                        endStationBox(1) = lastElev + (curElev - curElevMin) + addPlaceHolderRep
                        endStationBox(2) = 0

                        endStationBox(0) = curStationBox(0) - 0.25

                        If addPlaceHolderRep > 0 Then
                            endStationBox(1) = curStationBox(1) + 0.25
                        Else
                            endStationBox(1) = curStationBox(1) + 0.25
                        End If

                        ' The outermost right point is labelled "33", matching the 33 in the right
                        ' table.
                        If (cont4 = number2 - 1) Then
                            endStationText = oAcadDoc.ModelSpace.AddMText(endStationBox, 0.5, "33")
                        Else
                            endStationText = oAcadDoc.ModelSpace.AddMText(endStationBox, 0.5, coluna)
                            coluna = coluna + 1
                        End If

                        endStationText.Height = 0.5
                        endStationText.StyleName = "ARIAL"
                        endStationText.AttachmentPoint = AcAttachmentPoint.acAttachmentPointMiddleCenter

                    Next cont4
                    oAcadDoc.Regen(AcRegenType.acAllViewports)

                End If

            End If

' Reached by every sample line, so the row index and the item index always advance together.
ProximaLinha:
            contSecao = contSecao + 1
            number = number + 1
        Next

    End Function

    ''' <summary>
    ''' Fills g_oSlopeStakeData, cleared first, with one entry per sample line of the group whose
    ''' station lies in [stationStart, stationEnd] and the corridor, in group order. Key: the
    ''' station (Double). Value: an array indexed by nLeftIndex and nRightIndex, the points left of
    ''' the axis and those on or right of it, each side ordered outward from the axis, each point an
    ''' array indexed by
    ''' nCodeIndex, nOffsetIndex, nElevIndex and nSlopeIndex (slope from the point before it on its
    ''' side, "" for the first); and by nLeftEndIndex and nRightEndIndex, the GetEndColumnInfo of that
    ''' side's two outermost points (Nothing with fewer than two).
    ''' </summary>
    Public Sub ExtractDataNSCanal(ByVal oCorridor As AeccCorridor, ByVal oBaseline As AeccBaseline, ByVal oSampleLineGroup As AeccSampleLineGroup, ByVal stationStart As Double, ByVal stationEnd As Double, ByVal sCodeName As String)

        Dim sampLine As AeccSampleLine
        Dim ponto As Object
        Dim lado As Integer

        ' Cleared first, so stations from an earlier range do not linger.
        g_oSlopeStakeData.RemoveAll()

        For Each sampLine In oSampleLineGroup.SampleLines
            If (sampLine.Station >= stationStart And sampLine.Station <= stationEnd) Then

                Dim pontos As List(Of Object) = GetSectionPoints(oBaseline, sampLine.Station, sCodeName)
                ' A station without points of the code gets no entry. preencheMatrizPontoCota then
                ' finds nothing with Exists, and that row keeps zero counts.
                If pontos.Count = 0 Then Continue For
                ' Four slots. The end-info slots stay Nothing when a side has fewer than two
                ' points.
                Dim lados(nRightEndIndex) As Object
                Dim esquerda As New List(Of Object)
                Dim direita As New List(Of Object)

                ' Points come sorted by offset: the left side is taken from the axis outward.
                For Each ponto In pontos
                    ' An offset of exactly 0 counts as right. With offsets -10, -4, 0, 3 and 8,
                    ' left becomes [-4, -10] and right becomes [0, 3, 8].
                    If ponto(nOffsetIndex) < 0 Then esquerda.Insert(0, ponto) Else direita.Add(ponto)
                Next

                For lado = nLeftIndex To nRightIndex
                    Dim lista As List(Of Object) = If(lado = nLeftIndex, esquerda, direita)
                    For i As Integer = 1 To lista.Count - 1
                        ' Each slope runs from the point nearer the axis to this one. For example,
                        ' right points at (3, 100) and (8, 99) give -1 over 5 = -0.2, which is
                        ' written "1:-0.20".
                        lista(i)(nSlopeIndex) = GetSlopeData(lista(i)(nOffsetIndex), lista(i - 1)(nOffsetIndex), lista(i)(nElevIndex), lista(i - 1)(nElevIndex))
                    Next
                    lados(lado) = lista.ToArray()
                    If lista.Count >= 2 Then
                        ' The end info uses the two outermost points of the side: the second-last
                        ' and the last in outward order.
                        lados(lado + 2) = GetEndColumnInfo(lista(lista.Count - 2)(nOffsetIndex), lista(lista.Count - 2)(nElevIndex), lista(lista.Count - 1)(nOffsetIndex), lista(lista.Count - 1)(nElevIndex))
                    End If
                Next

                ' Item assignment adds or replaces, so two sample lines at the same station keep
                ' only the later one's data.
                g_oSlopeStakeData.Item(sampLine.Station) = lados
            End If
        Next

    End Sub

    ''' <summary>
    ''' The corridor section of oBaseline at the station (its applied assembly nearest to it): each
    ''' point of the links coded sCodeName once, sorted by offset, as an array indexed by
    ''' nCodeIndex ("Daylight" when among its codes, else its first code), nOffsetIndex, nElevIndex
    ''' and nSlopeIndex (""). Empty when the station lies outside the baseline's sections.
    ''' </summary>
    Public Function GetSectionPoints(ByVal oBaseline As AeccBaseline, ByVal station As Double, ByVal sCodeName As String) As List(Of Object)

        ' Starts as Nothing so that a baseline without any applied assembly having points returns
        ' an empty list.
        Dim oAssembly As AeccAppliedAssembly = Nothing
        Dim oApplied As AeccAppliedAssembly
        Dim oLink As AeccCalculatedLink
        Dim oPoint As AeccCalculatedPoint
        Dim distancia As Double = Double.MaxValue
        Dim vSOE As Object
        Dim vistos As New List(Of Object)
        Dim pontos As New List(Of Object)

        ' Stations just outside the baseline, by up to 0.001, are still accepted.
        If station < oBaseline.StartStation - 0.001 Or station > oBaseline.EndStation + 0.001 Then Return pontos
        ' Picks the applied assembly whose first point's station lies nearest the requested
        ' station. On a tie, the earlier one in the collection is kept because the test is strict.
        For Each oApplied In oBaseline.AppliedAssemblies
            If oApplied.GetPoints().Count > 0 Then
                vSOE = oApplied.GetPoints().Item(0).GetStationOffsetElevationToBaseline()
                If Abs(vSOE(0) - station) < distancia Then
                    distancia = Abs(vSOE(0) - station)
                    oAssembly = oApplied
                End If
            End If
        Next
        If oAssembly Is Nothing Then Return pontos

        ' Adjacent links of the code can share a point, so a point object met again is skipped and
        ' each point appears once.
        For Each oLink In oAssembly.GetLinksByCode(sCodeName)
            For Each oPoint In oLink.CalculatedPoints
                If Not vistos.Contains(oPoint) Then
                    vistos.Add(oPoint)
                    Dim ponto(nSlopeIndex) As Object
                    Dim codigos() As String = oPoint.CorridorCodes
                    vSOE = oPoint.GetStationOffsetElevationToBaseline()
                    ' "Daylight" wins over any other code the point carries. A point with no codes
                    ' gets "".
                    ponto(nCodeIndex) = If(Array.IndexOf(codigos, "Daylight") >= 0, "Daylight", If(codigos.Length > 0, codigos(0), ""))
                    ponto(nOffsetIndex) = CDbl(vSOE(1))
                    ponto(nElevIndex) = CDbl(vSOE(2))
                    ponto(nSlopeIndex) = ""
                    pontos.Add(ponto)
                End If
            Next
        Next
        ' Sorted ascending by offset. ExtractDataNSCanal relies on this order to split the sides
        ' and order them outward.
        pontos.Sort(Function(a, b) CDbl(a(nOffsetIndex)).CompareTo(CDbl(b(nOffsetIndex))))
        Return pontos

    End Function

    ''' <summary>
    ''' dHoro is unsigned and dVert is signed, so the sign follows the elevation change alone. A
    ''' ratio up to 0.1 in size is written with the named percent format, and a steeper one as "1:"
    ''' followed by the ratio with two decimals. For example, 2 over 5 gives "1:0.40". A zero
    ''' horizontal distance gives "0.00".
    ''' </summary>
    Private Function GetSlopeData(ByVal curOff As Double, ByVal lastOff As Double, ByVal curElev As Double, ByVal lastElev As Double) As String

        Dim dHoro As Double
        Dim dVert As Double
        Dim dSlope As Double

        dHoro = Abs(curOff - lastOff)
        dVert = curElev - lastElev

        If dHoro <> 0 Then
            dSlope = dVert / dHoro
            If Abs(dSlope) <= 0.1 Then
                GetSlopeData = Format(dSlope, ("percent"))
            Else
                GetSlopeData = "1:" + (Format(dSlope, ("0.00")))
            End If
        Else
            GetSlopeData = Format(0, ("0.00"))
        End If

    End Function

    ''' <summary>
    ''' Returns a three-element array: the cut or fill height, the horizontal distance with "@", and
    ''' a slope text.
    ''' </summary>
    Private Function GetEndColumnInfo(ByVal last2Off As Double, _
                                     ByVal last2Elev As Double, _
                                     ByVal lastOff As Double, _
                                     ByVal lastElev As Double)
        Dim elevDif As Double
        Dim infoFinal(2) As Object

        'Corte ou aterro
        elevDif = lastElev - last2Elev
        If (elevDif < 0) Then
            infoFinal(0) = "F" & Format(Abs(elevDif), "0.00")

        Else
            infoFinal(0) = "C" & Format(elevDif, "0.00")
        End If

        infoFinal(1) = "@" & Format(Abs(lastOff - last2Off), "0.00")

        ' The arguments are passed with the outer and inner points swapped, so dVert is last2Elev
        ' - lastElev. For offsets 10 to 15 and elevations 100 to 97.5, this gives 2.5 over 5 =
        ' "1:0.50".
        infoFinal(2) = GetSlopeData(last2Off, lastOff, last2Elev, lastElev)

        Return infoFinal
    End Function

    ''' <summary>
    ''' The section's elevation at the axis (offset 0), on the line between a point left of it and
    ''' one right of it (arrays indexed by nOffsetIndex and nElevIndex).
    ''' </summary>
    Public Function CotaNoEixo(ByVal esquerda As Object, ByVal direita As Object) As Double
        ' Linear interpolation at offset 0. For example, left (-4, 101) and right (3, 100.3) give
        ' 101 - (-0.7)(-4)/7 = 100.6. The left offset is negative and the right one non-negative,
        ' so the divisor is positive.
        Return esquerda(nElevIndex) - (direita(nElevIndex) - esquerda(nElevIndex)) * esquerda(nOffsetIndex) / (direita(nOffsetIndex) - esquerda(nOffsetIndex))
    End Function

    ''' <summary>
    ''' Fills matrizPontoCota for montaLayout: one row per sample line of the group, in the group's
    ''' order (lines out of [stationStart, stationEnd], without a section view or without a point of
    ''' the code keep zero counts),
    ''' from the points ExtractDataNSCanal takes, each side from the axis outward. From column 0 the
    ''' left points as offset/elevation pairs, their count in 198; from two columns after them the
    ''' right points (offset 0 included), their count in 199. 190/191 the section view's lower-left
    ''' corner, 192 its left edge mirrored about the axis (its right edge when the view is symmetric)
    ''' and 193 its top; 194 the outermost right and 195 the outermost left offset (0 with no point on
    ''' that side); 196 the lowest point's height above the view's bottom and 201 the highest one's
    ''' depth below its top, 197 and 202 the margin kept above and below them; 203 the axis X less the
    ''' left corner's X and 204 its opposite, so that 190 - 204 and 192 - 203 are the axis X (the
    ''' marker bases) and the zoom window runs from offset 195 to offset 194 for any view; 200 the
    ''' elevation at the axis; 205 the width, 194 - 195. linhaMatrizEsquerda/Direita get the rows,
    ''' colunaMatrizEsquerda/Direita the most columns a side takes, controlaSecao the sections filled.
    ''' </summary>
    Public Sub preencheMatrizPontoCota(ByVal oCorridor As AeccCorridor, ByVal oBaseline As AeccBaseline, ByVal oSampleLineGroup As AeccSampleLineGroup, ByVal stationStart As Double, ByVal stationEnd As Double, ByVal sCodeName As String)

        ' Room for the markers montaLayout draws: leaders up to 5 long and circles of radius 0.5.
        Const folga As Double = 6

        Dim sampLine As AeccSampleLine
        Dim sectionView As AeccSectionView
        Dim pontoMinimo As Object
        Dim pontoMaximo As Object
        Dim lados As Object
        Dim lado As Object
        Dim esquerda As Object
        Dim direita As Object
        Dim ponto As Object
        Dim linha As Integer
        Dim coluna As Integer
        Dim qtdeEsquerda As Integer
        Dim qtdeDireita As Integer
        Dim eixoX As Double
        Dim elevMin As Double
        Dim elevMax As Double
        Dim cotaEixo As Double

        ' Fills g_oSlopeStakeData first. Every row below reads its points from there.
        ExtractDataNSCanal(oCorridor, oBaseline, oSampleLineGroup, stationStart, stationEnd, sCodeName)

        ' ReDim discards and zeroes the whole matrix, with at least one row. The point pairs of
        ' one line, 2L + 2 + 2R columns, must fit in columns 0 to 189 to stay clear of the summary
        ' columns.
        ReDim matrizPontoCota(Max(oSampleLineGroup.SampleLines.Count, 1) - 1, 205)
        linhaMatrizEsquerda = oSampleLineGroup.SampleLines.Count
        linhaMatrizDireita = linhaMatrizEsquerda
        colunaMatrizEsquerda = 0
        colunaMatrizDireita = 0
        controlaSecao = 0
        linha = 0

        For Each sampLine In oSampleLineGroup.SampleLines
            matrizPontoCota(linha, 198) = 0
            matrizPontoCota(linha, 199) = 0

            ' A line needs to be in range, have a section view and have an entry in the
            ' dictionary. Otherwise its row keeps the zero counts set just above.
            If (sampLine.Station >= stationStart And sampLine.Station <= stationEnd) And sampLine.SectionViews.Count > 0 And g_oSlopeStakeData.Exists(sampLine.Station) Then
                sectionView = sampLine.SectionViews.Item(0)
                sectionView.GetBoundingBox(pontoMinimo, pontoMaximo)
                ' The axis X is the view's left corner X less OffsetLeft. For example, corner 1000
                ' and OffsetLeft -30 give 1030.
                eixoX = pontoMinimo(0) - sectionView.OffsetLeft

                lados = g_oSlopeStakeData.Item(sampLine.Station)
                esquerda = lados(nLeftIndex)
                direita = lados(nRightIndex)
                ' An empty side comes back as an empty array with UBound -1, which gives a count
                ' of 0.
                qtdeEsquerda = UBound(esquerda) + 1
                qtdeDireita = UBound(direita) + 1

                ' Starting from the opposite ends of the view's range, Min and Max then settle on
                ' the lowest and highest point elevations.
                elevMin = sectionView.ElevationMax
                elevMax = sectionView.ElevationMin
                ' The left points, then two empty columns, then the right points.
                coluna = 0
                ' Left pairs are written from column 0, and after each side the column jumps by 2.
                ' For example, 2 left points fill columns 0 to 3, and the right side starts at 6,
                ' which is 2L + 2 as montaLayout expects.
                For Each lado In {esquerda, direita}
                    For Each ponto In lado
                        matrizPontoCota(linha, coluna) = ponto(nOffsetIndex)
                        matrizPontoCota(linha, coluna + 1) = ponto(nElevIndex)
                        elevMin = Min(elevMin, ponto(nElevIndex))
                        elevMax = Max(elevMax, ponto(nElevIndex))
                        coluna = coluna + 2
                    Next
                    coluna = coluna + 2
                Next
                If qtdeEsquerda + qtdeDireita = 0 Then
                    elevMin = sectionView.ElevationMin
                    elevMax = sectionView.ElevationMax
                End If

                ' Elevation at the axis: between the nearest points on either side, else the nearest one.
                If qtdeEsquerda > 0 And qtdeDireita > 0 Then
                    cotaEixo = CotaNoEixo(esquerda(0), direita(0))
                ElseIf qtdeDireita > 0 Then
                    cotaEixo = direita(0)(nElevIndex)
                ElseIf qtdeEsquerda > 0 Then
                    cotaEixo = esquerda(0)(nElevIndex)
                Else
                    cotaEixo = 0
                End If

                matrizPontoCota(linha, 190) = pontoMinimo(0)
                matrizPontoCota(linha, 191) = pontoMinimo(1)
                ' Reflects the left corner about the axis. For example, corner 1000 and axis 1030
                ' give 1060.
                matrizPontoCota(linha, 192) = 2 * eixoX - pontoMinimo(0)
                matrizPontoCota(linha, 193) = pontoMaximo(1)
                matrizPontoCota(linha, 194) = If(qtdeDireita > 0, direita(qtdeDireita - 1)(nOffsetIndex), 0)
                matrizPontoCota(linha, 195) = If(qtdeEsquerda > 0, esquerda(qtdeEsquerda - 1)(nOffsetIndex), 0)
                ' Columns 196 and 201 are the clearances of the lowest point above the view's
                ' bottom and of the highest point below its top. montaLayout uses them to frame
                ' the zoom window.
                matrizPontoCota(linha, 196) = elevMin - sectionView.ElevationMin
                matrizPontoCota(linha, 197) = folga
                matrizPontoCota(linha, 198) = qtdeEsquerda
                matrizPontoCota(linha, 199) = qtdeDireita
                matrizPontoCota(linha, 200) = cotaEixo
                matrizPontoCota(linha, 201) = sectionView.ElevationMax - elevMax
                matrizPontoCota(linha, 202) = folga
                matrizPontoCota(linha, 203) = eixoX - pontoMinimo(0)
                matrizPontoCota(linha, 204) = pontoMinimo(0) - eixoX
                matrizPontoCota(linha, 205) = matrizPontoCota(linha, 194) - matrizPontoCota(linha, 195)

                ' These columns keep the widest side over all filled sections. For example, 5 left
                ' points anywhere give 10.
                colunaMatrizEsquerda = Max(colunaMatrizEsquerda, 2 * qtdeEsquerda)
                colunaMatrizDireita = Max(colunaMatrizDireita, 2 * qtdeDireita)
                controlaSecao = controlaSecao + 1
            End If
            ' Advances for every sample line, so row numbers follow the group's order, just as
            ' contSecao does in montaLayout.
            linha = linha + 1
        Next

    End Sub

End Module
End Namespace
