' Builds a table of horizontal alignment points, station by station, for a Civil 3D alignment
' within a chosen station range. ExtractDataPI is the entry point and runs the chain: it records
' the locations of the range's start and end, fills matrizTodosPontos with the regular stations,
' and calls ExtractDataPontosNotaveis. That routine appends the geometry key points and counts
' curve and spiral openings and closings. It then calls organizaTodosPontos, which sorts the rows
' by station, and that in turn calls montaDadosFinais, which writes matrizDadosFinais. Every step
' reads and writes the module's public fields, so each one depends on the values and counters left
' by the steps before it.
Imports Autodesk.AECC.Interop.Land
Imports Autodesk.AECC.Interop.UiLand
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports ACCOM = Autodesk.AutoCAD.Interop.Common
Imports acApp = Autodesk.AutoCAD.ApplicationServices.Application
Imports Forms = System.Windows.Forms

Imports IApplication = Autodesk.AutoCAD.Interop.IAcadApplication

Imports Autodesk.AutoCAD.Colors

Namespace C3DDLL
Public Module DataExtractorHorizontalPorEstaca
    ''' <summary>
    ''' Output table. Column 0 holds the formatted station text followed by a label, column 1 the
    ''' northing and column 2 the easting.
    ''' </summary>
    Public matrizDadosFinais(,) As Object
    Public linhaDadosFinais As Integer
    Public inicioAlinhamentoEstaca, inicioAlinhamentoNorte, inicioAlinhamentoEste, inicioAlinhamentoInsere As String
    Public fimAlinhamentoEstaca, fimAlinhamentoNorte, fimAlinhamentoEste, fimAlinhamentoInsere As String

    ''' <summary>
    ''' Counts of the key points found in range, per type. ExtractDataPontosNotaveis resets them,
    ''' and montaDadosFinais compares the opening and closing pairs to find a curve or spiral left
    ''' open at either end of the range.
    ''' </summary>
    Public controlePC, controlePT, controleTE, controleET, controleCE, controleEC As Integer

    ''' <summary>
    ''' Working table with columns 0 to 3 in use: station, northing, easting and a label ("" for a
    ''' regular station). linhaTodosPontos is the next free row, which is also the count of filled
    ''' rows.
    ''' </summary>
    Public matrizTodosPontos(,) As Object
    Public linhaTodosPontos As Integer

    Public matrizPontosPI() As Object
    Public linhaPontosPI As Integer

    Private g_oAlignDataArr2() As Object

    Public g_staInc As Double

    Public Const nLengthValueIndex As Integer = 3
    Public Const nDirectionIndex2 As Integer = 4
    Public Const nLastIndex2 As Integer = 4
    Public Const nStationIndex As Integer = 0
    Public Const nNorthingIndex As Integer = 1
    Public Const nEastingIndex As Integer = 2
    Public Const nDirectionIndex As Integer = 3
    Public Const nLastIndex As Integer = 3

    ''' <summary>
    ''' Each of these helpers reads the alignment ambient settings from the database held by
    ''' DLLC3DDLLCommands.g_oAeccDb and passes unit, precision, rounding and sign, plus the
    ''' direction options for directions, to the matching Formata routine.
    ''' </summary>
    Public Function FormatCoordSettings(dDis As Double) As String
        Dim oAeccCoordSettings As AeccSettingsCoordinate
        oAeccCoordSettings = DLLC3DDLLCommands.g_oAeccDb.Settings.AlignmentSettings.AmbientSettings.CoordinateSettings
        FormatCoordSettings = Formata.FormatDistance(dDis, oAeccCoordSettings.Unit.Value, oAeccCoordSettings.Precision.Value, _
            oAeccCoordSettings.Rounding.Value, oAeccCoordSettings.Sign.Value, True)
    End Function

    Public Function FormatDistSettings(dDis As Double) As String
        Dim oAeccDistSettings As AeccSettingsDistance
        oAeccDistSettings = DLLC3DDLLCommands.g_oAeccDb.Settings.AlignmentSettings.AmbientSettings.DistanceSettings
        FormatDistSettings = Formata.FormatDistance(dDis, oAeccDistSettings.Unit.Value, oAeccDistSettings.Precision.Value, _
            oAeccDistSettings.Rounding.Value, oAeccDistSettings.Sign.Value, True)
    End Function

    Public Function FormatDirSettings(dDirection As Double) As String
        Dim oAeccDirSettings As AeccSettingsDirection

        oAeccDirSettings = DLLC3DDLLCommands.g_oAeccDb.Settings.AlignmentSettings.AmbientSettings. _
            DirectionSettings

        FormatDirSettings = Formata.FormatDirection(dDirection, oAeccDirSettings.Unit.Value, oAeccDirSettings.Precision.Value, _
            oAeccDirSettings.Rounding.Value, oAeccDirSettings.Format.Value, oAeccDirSettings.Direction.Value, _
            oAeccDirSettings.Capitalization.Value, oAeccDirSettings.Sign.Value, oAeccDirSettings.MeasurementType.Value, _
            oAeccDirSettings.BearingQuadrant.Value)
    End Function

    Public Sub ExtractDataPI(oAlignment As AeccAlignment, stationStart As Double, stationEnd As Double)
        Dim dX, dY, dBearing As Double
        Dim station As Double
        Dim oAlignStation As AeccAlignmentStation
        Dim oAlignStations As AeccAlignmentStations
        Dim oSettingsStation As AeccSettingsStation
        Dim stationValue As Double
        Dim i As Integer
        Dim data() As Object
        data = New Object(4) {}


        oAlignStations = oAlignment.GetStations(AeccStationType.aeccAll, 0.0, 0.0)
        oSettingsStation = DLLC3DDLLCommands.g_oAeccDb.Settings.AlignmentSettings.AmbientSettings.StationSettings

        ReDim g_oAlignDataArr2(oAlignStations.Count)

        i = 0
        stationValue = 0.0
        station = 0.0
        dX = 0.0
        dY = 0.0
        dBearing = 0.0

        ' The start and end rows are those of the chosen range. The fields are set only when the
        ' location succeeds. Otherwise they keep the values from the previous run.
        station = stationStart
        If oAlignment.PointLocationEx(station, 0, 0, dX, dY, dBearing) = AeccAlignmentReturnValue.aeccAlignPointLoc_Ok Then
            ' The Double station is converted to String on assignment. montaDadosFinais parses it
            ' back and compares it at three decimals.
            inicioAlinhamentoEstaca = station
            inicioAlinhamentoNorte = dY
            inicioAlinhamentoEste = dX
        End If

        station = stationEnd
        If oAlignment.PointLocationEx(station, 0, 0, dX, dY, dBearing) = AeccAlignmentReturnValue.aeccAlignPointLoc_Ok Then
            fimAlinhamentoEstaca = station
            fimAlinhamentoNorte = dY
            fimAlinhamentoEste = dX
        End If


        ' One row is allocated per whole unit of alignment length plus one, so an alignment from 0
        ' to 500 gets 501 rows. Rows are written without a bound check, so the regular stations
        ' and key points in range together must fit in this count.
        ReDim matrizTodosPontos(Int(oAlignment.EndingStation - oAlignment.StartingStation), 5)
        linhaTodosPontos = 0

        ' The first regular station is the first whole station after the start. With start 0
        ' and increment 20 it is Int(20 / 20) * 20 = 20. With start 1003.75 and increment 10 it
        ' is Int(1013.75 / 10) * 10 = 1010. The start itself is added as its own row in
        ' montaDadosFinais.
        stationValue = oAlignment.StationIndexIncrement * Int((oAlignment.StartingStation + oAlignment.StationIndexIncrement) / oAlignment.StationIndexIncrement)


        ' Stations are stepped as Doubles from the first regular station up to the alignment's
        ' end. The range filter is applied per station inside the loop, not through the loop
        ' bounds.
        For station = stationValue To oAlignment.EndingStation Step oAlignment.StationIndexIncrement
            ' Stations outside stationStart..stationEnd, or whose location cannot be found, are
            ' skipped. Key points are added later with the same range check.
            If station >= stationStart And station <= stationEnd Then
                ' PointLocationEx with offset 0 gives the point on the centerline. dY goes to
                ' column 1 as northing and dX to column 2 as easting, matching the key-point rows
                ' added later.
                If oAlignment.PointLocationEx(station, 0, 0, dX, dY, dBearing) = AeccAlignmentReturnValue.aeccAlignPointLoc_Ok Then
                    matrizTodosPontos(linhaTodosPontos, 0) = station
                    matrizTodosPontos(linhaTodosPontos, 1) = dY
                    matrizTodosPontos(linhaTodosPontos, 2) = dX
                    matrizTodosPontos(linhaTodosPontos, 3) = ""
                    linhaTodosPontos = linhaTodosPontos + 1
                End If
            End If

        Next station

        ' The key points are appended after the regular stations, so rows are unsorted until
        ' organizaTodosPontos runs. linhaTodosPontos carries on from where this loop stopped.
        DataExtractorHorizontalPorEstaca.ExtractDataPontosNotaveis(oAlignment, stationStart, stationEnd)

    End Sub

    Private Function GetUnitStr() As String
        Dim oUnit As Object
        Dim result As String
        result = ""
        oUnit = DLLC3DDLLCommands.g_oAeccDb.Settings.DrawingSettings.AmbientSettings.DistanceSettings.Unit

        Select Case oUnit
            Case AeccCoordinateUnitType.aeccCoordinateUnitTypeFeet
                result = "Feet"
            Case AeccCoordinateUnitType.aeccCoordinateUnitTypeMeters
                result = "Meters"
            Case Else
        End Select

        GetUnitStr = result
    End Function

    Public Sub ExtractDataPontosNotaveis(oAlignment As AeccAlignment, stationStart As Double, stationEnd As Double)
        Dim dX, dY, dBearing As Double
        Dim station As Double
        Dim oAlignStation As AeccAlignmentStation
        Dim oAlignStations As AeccAlignmentStations
        Dim oSettingsStation As AeccSettingsStation
        Dim stationValue As Double
        Dim i As Integer
        Dim data() As Object
        data = New Object(4) {}


        oAlignStations = oAlignment.GetStations(AeccStationType.aeccAll, 0.0, 0.0)
        oSettingsStation = DLLC3DDLLCommands.g_oAeccDb.Settings.AlignmentSettings.AmbientSettings.StationSettings

        ReDim g_oAlignDataArr2(oAlignStations.Count)

        i = 0
        stationValue = 0.0
        station = 0.0
        dX = 0.0
        dY = 0.0
        dBearing = 0.0


        Dim currentPointType, ultimoPC As Integer

        Dim dirTangent, length, radius As Double

        Dim formatedStation As String

        ' The counters and the start label are cleared on each run so that montaDadosFinais
        ' compares only this range's key points.
        controlePC = 0
        controlePT = 0
        controleTE = 0
        controleET = 0
        controleCE = 0
        controleEC = 0

        inicioAlinhamentoInsere = ""

        ' Stations outside the range are skipped with the same inclusive bounds used for the
        ' regular stations.
        For Each oAlignStation In oAlignStations
            If oAlignStation.Station < stationStart Or oAlignStation.Station > stationEnd Then Continue For
            With oAlignStation
                ' Each test compares GeometryPointType with a different type, so a station adds at
                ' most one row. PCC, PCR and IP rows are labelled but not counted.
                If oAlignStation.GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypePCC Then
                    matrizTodosPontos(linhaTodosPontos, 0) = oAlignStation.Station
                    matrizTodosPontos(linhaTodosPontos, 1) = oAlignStation.Northing
                    matrizTodosPontos(linhaTodosPontos, 2) = oAlignStation.Easting
                    matrizTodosPontos(linhaTodosPontos, 3) = "PCC"
                    linhaTodosPontos = linhaTodosPontos + 1
                End If

                If oAlignStation.GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypePCR Then
                    matrizTodosPontos(linhaTodosPontos, 0) = oAlignStation.Station
                    matrizTodosPontos(linhaTodosPontos, 1) = oAlignStation.Northing
                    matrizTodosPontos(linhaTodosPontos, 2) = oAlignStation.Easting
                    matrizTodosPontos(linhaTodosPontos, 3) = "PCR"
                    linhaTodosPontos = linhaTodosPontos + 1
                End If

                If oAlignStation.GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypePT Then
                    matrizTodosPontos(linhaTodosPontos, 0) = oAlignStation.Station
                    matrizTodosPontos(linhaTodosPontos, 1) = oAlignStation.Northing
                    matrizTodosPontos(linhaTodosPontos, 2) = oAlignStation.Easting
                    matrizTodosPontos(linhaTodosPontos, 3) = "PT"
                    linhaTodosPontos = linhaTodosPontos + 1
                    controlePT = controlePT + 1

                    formatedStation = Util.formataEstacaExibeHorizontalPorEstaca(oAlignment, oAlignStation.Station)
                    formatedStation = ""

                    formatedStation = oAlignment.GetStationStringWithEquations(oAlignStation.Station)
                    formatedStation = ""
                    ' A PT that arrives before any counted PC means the range began inside a
                    ' curve. On the first such PT, the curve's opening label goes to the start
                    ' row, and controlePC is raised to match so the pair counts as closed.
                    If controlePT > controlePC Then
                        If controlePT = 1 Then
                            ' At this point row 0 is still the first row added, normally the first
                            ' regular station in range. With a start of 1003.75 and row 0 at 1010,
                            ' 1003.750 < 1010.000, so the label goes to the separate start row. If
                            ' the start equals row 0's station, row 0 itself is relabelled "PC".
                            If CDbl(Format(Convert.ToDouble(inicioAlinhamentoEstaca), "0.000")) < CDbl(Format(Convert.ToDouble(matrizTodosPontos(0, 0)), "0.000")) Then
                                inicioAlinhamentoInsere = "PC"
                            Else
                                matrizTodosPontos(0, 3) = "PC"
                            End If
                            controlePC = controlePC + 1
                        End If
                    End If

                End If

                If oAlignStation.GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypePC Then
                    matrizTodosPontos(linhaTodosPontos, 0) = oAlignStation.Station
                    matrizTodosPontos(linhaTodosPontos, 1) = oAlignStation.Northing
                    matrizTodosPontos(linhaTodosPontos, 2) = oAlignStation.Easting
                    matrizTodosPontos(linhaTodosPontos, 3) = "PC"
                    linhaTodosPontos = linhaTodosPontos + 1
                    controlePC = controlePC + 1
                    formatedStation = Util.formataEstacaExibeHorizontalPorEstaca(oAlignment, oAlignStation.Station)
                    formatedStation = ""

                    formatedStation = oAlignment.GetStationStringWithEquations(oAlignStation.Station)
                    formatedStation = ""

                End If

                If oAlignStation.GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypeTE Then
                    matrizTodosPontos(linhaTodosPontos, 0) = oAlignStation.Station
                    matrizTodosPontos(linhaTodosPontos, 1) = oAlignStation.Northing
                    matrizTodosPontos(linhaTodosPontos, 2) = oAlignStation.Easting
                    matrizTodosPontos(linhaTodosPontos, 3) = "TE"
                    linhaTodosPontos = linhaTodosPontos + 1
                    controleTE = controleTE + 1
                End If

                If oAlignStation.GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypeET Then
                    matrizTodosPontos(linhaTodosPontos, 0) = oAlignStation.Station
                    matrizTodosPontos(linhaTodosPontos, 1) = oAlignStation.Northing
                    matrizTodosPontos(linhaTodosPontos, 2) = oAlignStation.Easting
                    matrizTodosPontos(linhaTodosPontos, 3) = "ET"
                    linhaTodosPontos = linhaTodosPontos + 1
                    controleET = controleET + 1
                End If


                If oAlignStation.GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypeCE Then
                    matrizTodosPontos(linhaTodosPontos, 0) = oAlignStation.Station
                    matrizTodosPontos(linhaTodosPontos, 1) = oAlignStation.Northing
                    matrizTodosPontos(linhaTodosPontos, 2) = oAlignStation.Easting
                    matrizTodosPontos(linhaTodosPontos, 3) = "CE"
                    linhaTodosPontos = linhaTodosPontos + 1
                    controleCE = controleCE + 1
                End If

                If oAlignStation.GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypeEC Then
                    matrizTodosPontos(linhaTodosPontos, 0) = oAlignStation.Station
                    matrizTodosPontos(linhaTodosPontos, 1) = oAlignStation.Northing
                    matrizTodosPontos(linhaTodosPontos, 2) = oAlignStation.Easting
                    matrizTodosPontos(linhaTodosPontos, 3) = "EC"
                    linhaTodosPontos = linhaTodosPontos + 1
                    controleEC = controleEC + 1
                End If

                ' The IP geometry point is stored with the label "PI". montaDadosFinais drops
                ' these rows while inside a curve or spiral.
                If oAlignStation.GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypeIP Then
                    matrizTodosPontos(linhaTodosPontos, 0) = oAlignStation.Station
                    matrizTodosPontos(linhaTodosPontos, 1) = oAlignStation.Northing
                    matrizTodosPontos(linhaTodosPontos, 2) = oAlignStation.Easting
                    matrizTodosPontos(linhaTodosPontos, 3) = "PI"
                    linhaTodosPontos = linhaTodosPontos + 1
                End If

            End With
        Next

        ' Sorting runs only after every row has been added, because the key points were appended
        ' after all the regular stations.
        organizaTodosPontos(oAlignment, stationStart, stationEnd)
    End Sub

    Public Sub organizaTodosPontos(oAlignment As AeccAlignment, stationStart As Double, stationEnd As Double)
        Dim i As Integer

        Dim z1, z2 As Double
        Dim c1, c2, c3, c4 As Object

        ' Bubble sort by station over rows 0 to linhaTodosPontos - 1, moving all four columns
        ' together. It swaps only on a strict >, so equal stations keep their insertion order: a
        ' regular station at 40 stays ahead of a PT at 40.
        For i = linhaTodosPontos - 1 To 1 Step -1
            For j As Integer = 0 To i - 1
                ' The station is converted to text and back to Double before the two values are
                ' compared.
                z1 = CDbl(Convert.ToDouble(matrizTodosPontos(j, 0)).ToString)
                z2 = CDbl(Convert.ToDouble(matrizTodosPontos(j + 1, 0)).ToString)
                If z1 > z2 Then
                    c1 = matrizTodosPontos(j, 0)
                    c2 = matrizTodosPontos(j, 1)
                    c3 = matrizTodosPontos(j, 2)
                    c4 = matrizTodosPontos(j, 3)
                    matrizTodosPontos(j, 0) = matrizTodosPontos(j + 1, 0)
                    matrizTodosPontos(j, 1) = matrizTodosPontos(j + 1, 1)
                    matrizTodosPontos(j, 2) = matrizTodosPontos(j + 1, 2)
                    matrizTodosPontos(j, 3) = matrizTodosPontos(j + 1, 3)
                    matrizTodosPontos(j + 1, 0) = c1
                    matrizTodosPontos(j + 1, 1) = c2
                    matrizTodosPontos(j + 1, 2) = c3
                    matrizTodosPontos(j + 1, 3) = c4
                End If
            Next
        Next

        montaDadosFinais(oAlignment, stationStart, stationEnd)

    End Sub

    Public Sub montaDadosFinais(oAlignment As AeccAlignment, stationStart As Double, stationEnd As Double)
        Dim linhaAuxiliar As Integer
        linhaAuxiliar = 0

        ' The output gets linhaTodosPontos + 301 rows, which leaves room for the start and end
        ' rows besides the copied points.
        ReDim matrizDadosFinais(linhaTodosPontos + 300, 5)
        linhaDadosFinais = 0

        Dim exibePI As Boolean
        Dim ultimoPC As Integer
        Dim ultimoPCPT As String

        ultimoPC = 0

        Dim ultimoPCPTEncontrado As String
        Dim i As Integer

        ultimoPCPTEncontrado = ""
        i = 0
        ' A closing count above its opening count gives the opening label. The later tests
        ' override the earlier ones, so a CE result replaces TE and TE replaces PC.
        If controlePC < controlePT Then
            ultimoPCPTEncontrado = "PC"
        End If

        If controleTE < controleET Then
            ultimoPCPTEncontrado = "TE"
        End If

        If controleCE < controleEC Then
            ultimoPCPTEncontrado = "CE"
        End If

        exibePI = True
        ' PI rows start hidden when the range opens inside a curve or spiral, whether that was
        ' found from the counts or from the start label.
        If ultimoPCPTEncontrado = "PC" Or ultimoPCPTEncontrado = "TE" Or inicioAlinhamentoInsere = "PC" Or inicioAlinhamentoInsere = "TE" Then
            exibePI = False
        End If

        ' The start gets its own output row 0 only when it lies before the first sorted point,
        ' compared at three decimals. Its text is the formatted station with rplDe replaced by
        ' rplPara, a space, and inicioAlinhamentoInsere.
        If CDbl(Format(Convert.ToDouble(inicioAlinhamentoEstaca), "0.000")) < CDbl(Format(CDbl(matrizTodosPontos(0, 0)), "0.000")) Then
            matrizDadosFinais(0, 0) = Util.formataEstacaExibeHorizontalPorEstaca(oAlignment, Val(inicioAlinhamentoEstaca)).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara) & " " & inicioAlinhamentoInsere
            matrizDadosFinais(0, 1) = Convert.ToDouble(inicioAlinhamentoNorte)
            matrizDadosFinais(0, 2) = Convert.ToDouble(inicioAlinhamentoEste)
            linhaDadosFinais = linhaDadosFinais + 1
        End If

        linhaAuxiliar = 0

        ' This trims the inclusive loop bound below so the loop visits the N filled rows once
        ' each. With no start row it tests row N, the first empty one, and lowers linhaTodosPontos
        ' to N - 1. With a start row it tests row N - 1, which is filled, and the loop from 1 to N
        ' also runs N times.
        If matrizTodosPontos(linhaTodosPontos - linhaDadosFinais, 0) = Nothing Then
            linhaTodosPontos = linhaTodosPontos - 1
        End If

        Dim linhaDadosFinais2 As Integer

        linhaDadosFinais2 = linhaDadosFinais

        ' i only counts iterations. linhaAuxiliar reads the sorted rows and advances exactly once
        ' per pass, and linhaDadosFinais2 is the output row, which stays equal to
        ' linhaDadosFinais.
        For i = linhaDadosFinais To linhaTodosPontos Step 1
            ' PC or TE hides the PI rows that follow it, and PT or ET shows them again. For rows
            ' 112.3 PC, 130 PI, 151.7 PT and 160 PI, the PI at 130 is dropped and the PI at 160 is
            ' written.
            If matrizTodosPontos(linhaAuxiliar, 3) = "PC" Or matrizTodosPontos(linhaAuxiliar, 3) = "TE" Then
                exibePI = False
            Else
                If matrizTodosPontos(linhaAuxiliar, 3) = "PT" Or matrizTodosPontos(linhaAuxiliar, 3) = "ET" Then
                    exibePI = True
                End If
            End If
            If matrizTodosPontos(linhaAuxiliar, 3) = "PI" And exibePI = True Then
                ' The text is the formatted station, a space and the label, with rplDe replaced by
                ' rplPara in both. A regular station therefore ends with a trailing space.
                matrizDadosFinais(linhaDadosFinais2, 0) = Util.formataEstacaExibeHorizontalPorEstaca(oAlignment, Val(matrizTodosPontos(linhaAuxiliar, 0))).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara) & " " & matrizTodosPontos(linhaAuxiliar, 3).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara)
                matrizDadosFinais(linhaDadosFinais2, 1) = CDbl(matrizTodosPontos(linhaAuxiliar, 1))
                matrizDadosFinais(linhaDadosFinais2, 2) = CDbl(matrizTodosPontos(linhaAuxiliar, 2))
                linhaDadosFinais = linhaDadosFinais + 1
                linhaAuxiliar = linhaAuxiliar + 1
                linhaDadosFinais2 = linhaDadosFinais2 + 1
            Else
                If matrizTodosPontos(linhaAuxiliar, 3) <> "PI" Then
                    matrizDadosFinais(linhaDadosFinais2, 0) = Util.formataEstacaExibeHorizontalPorEstaca(oAlignment, Val(matrizTodosPontos(linhaAuxiliar, 0))).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara) & " " & matrizTodosPontos(linhaAuxiliar, 3).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara)
                    matrizDadosFinais(linhaDadosFinais2, 1) = CDbl(matrizTodosPontos(linhaAuxiliar, 1))
                    matrizDadosFinais(linhaDadosFinais2, 2) = CDbl(matrizTodosPontos(linhaAuxiliar, 2))
                    linhaDadosFinais = linhaDadosFinais + 1
                    linhaAuxiliar = linhaAuxiliar + 1
                    linhaDadosFinais2 = linhaDadosFinais2 + 1
                ElseIf matrizTodosPontos(linhaAuxiliar, 3) = "PI" And exibePI = False Then
                    linhaAuxiliar = linhaAuxiliar + 1
                End If
            End If

        Next

        ultimoPCPTEncontrado = ""
        ' An opening count above its closing count means the range ends inside a curve or spiral,
        ' and the end row gets the closing label. EC overrides ET, and ET overrides PT.
        If controlePC > controlePT Then
            ultimoPCPTEncontrado = "PT"
        End If

        If controleTE > controleET Then
            ultimoPCPTEncontrado = "ET"
        End If

        If controleCE > controleEC Then
            ultimoPCPTEncontrado = "EC"
        End If

        If ultimoPCPTEncontrado = "PT" Or ultimoPCPTEncontrado = "ET" Then
            exibePI = True
        End If

        ' The end row goes into the next free output row when the end lies past the last point
        ' read, compared as the start is, or when it carries a closing label, which then follows
        ' a station at the end as notable points do. After this, matrizDadosFinais holds rows 0
        ' to linhaDadosFinais - 1.
        If CDbl(Format(Convert.ToDouble(fimAlinhamentoEstaca), "0.000")) > CDbl(Format(CDbl(matrizTodosPontos(linhaAuxiliar - 1, 0)), "0.000")) Or ultimoPCPTEncontrado <> "" Then
            matrizDadosFinais(linhaDadosFinais2, 0) = Util.formataEstacaExibeHorizontalPorEstaca(oAlignment, Val(fimAlinhamentoEstaca)).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara) & " " & ultimoPCPTEncontrado
            matrizDadosFinais(linhaDadosFinais2, 1) = Convert.ToDouble(fimAlinhamentoNorte)
            matrizDadosFinais(linhaDadosFinais2, 2) = Convert.ToDouble(fimAlinhamentoEste)
            linhaDadosFinais = linhaDadosFinais + 1
        End If

    End Sub
End Module
End Namespace
