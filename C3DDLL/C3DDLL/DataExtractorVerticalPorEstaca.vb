' Builds a station-by-station vertical listing of a Civil 3D profile. ExtractData records the
' profile's start and end and appends a row for regular stations inside the requested range. It
' then calls ExtractDataPontosNotaveis, which appends horizontal geometry points and vertical
' curve points; organizaTodosPontos then sorts all rows by station, and montaDadosFinais writes
' the labelled output rows. The stages share module-level state: matrizTodosPontos with its row
' count linhaTodosPontos, the start and end values, and the PC/PT, TE/ET and CE/EC counters. They
' must therefore run in that order, and callers read the result from matrizDadosFinais and
' linhaDadosFinais afterwards. The Format functions turn numbers into text using the drawing's
' profile ambient settings.
Imports System.Runtime.CompilerServices

Imports Autodesk.AECC.Interop.Land

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Interop
Imports Autodesk.AutoCAD.Interop.Common

Namespace C3DDLL
''' <summary>
''' Holds no instance state: every value passes between the stages through the fields below, so each
''' new extraction overwrites the previous one.
''' </summary>
Public Module DataExtractorVerticalPorEstaca

    'AEC
    Private g_oAlignDataArr2() As Object

    'INFORMAÇÕES
    Public matrizDadosFinais As Object(,)
    ''' <summary>
    ''' Count of filled rows in matrizDadosFinais once montaDadosFinais ends; each output row has
    ''' the formatted station and label in column 0 and the elevation as a Double in column 1.
    ''' </summary>
    Public linhaDadosFinais As Integer
    Public inicioAlinhamentoEstaca As String
    Public inicioAlinhamentoElevacao As String
    ''' <summary>
    ''' Set to "PC" by ExtractDataPontosNotaveis when a curve that began before the profile start
    ''' must be named on the separate start row; montaDadosFinais appends it to that row's label.
    ''' </summary>
    Public inicioAlinhamentoInsere As String
    Public fimAlinhamentoEstaca As String
    Public fimAlinhamentoElevacao As String
    ''' <summary>
    ''' Counts of opening (PC, TE, CE) and closing (PT, ET, EC) points met in range; a gap between a
    ''' pair tells montaDadosFinais an element was open at the start or still open at the end.
    ''' Example: a PC count of 2 against a PT count of 1 makes the end row read PT.
    ''' </summary>
    Public controlePC As Integer
    Public controlePT As Integer
    Public controleTE As Integer
    Public controleET As Integer
    Public controleCE As Integer
    Public controleEC As Integer

    ' TODOS OS PONTOS
    Public matrizTodosPontos As Object(,)
    ''' <summary>
    ''' Number of rows filled in matrizTodosPontos and the index of the next row to write; every
    ''' stage appends at this index, and ExtractData resets it to 0.
    ''' </summary>
    Public linhaTodosPontos As Integer

    ''' <summary>
    ''' Station spacing used to estimate the size of the scratch array in ExtractData; it must be
    ''' set before that call, since the estimate divides by it.
    ''' </summary>
    Public g_staInc As Double
    ''' <summary>
    ''' Slot positions for four-element point arrays like oPntLast in ExtractData, where slot 0
    ''' takes the station, 1 the elevation and 2 is set to 0.0; nLastIndex equals the top slot, 3.
    ''' </summary>
    Public Const nStationIndex As Integer = 0
    Public Const nElevationIndex As Integer = 1
    Public Const nGradeIndex As Integer = 2
    Public Const nLocIndex As Integer = 3
    Public Const nLastIndex As Integer = 3

    Public g_oProfileDataArr() As Object

    ''' <summary>
    ''' Reads the profile's ambient elevation settings on each call and passes unit, precision,
    ''' rounding and sign to Formata.FormatDistance, so the text follows the drawing's current
    ''' settings; FormatDistSettings does the same with the distance settings.
    ''' </summary>
    Public Function FormatElevSettings(ByVal dDis As Double) As String
        Dim oAeccElvSettings As AeccSettingsElevation
        oAeccElvSettings = DLLC3DDLLCommands.g_oAeccDb.Settings.ProfileSettings.AmbientSettings.ElevationSettings

        Return Formata.FormatDistance(dDis,
                                      oAeccElvSettings.Unit.Value,
                                      oAeccElvSettings.Precision.Value,
                                      oAeccElvSettings.Rounding.Value,
                                      oAeccElvSettings.Sign.Value,
                                      True)
    End Function

    Public Function FormatDistSettings(ByVal dDis As Double) As String
        Dim oAeccDistSettings As AeccSettingsDistance
        oAeccDistSettings = DLLC3DDLLCommands.g_oAeccDb.Settings.ProfileSettings.AmbientSettings.DistanceSettings

        Return Formata.FormatDistance(dDis,
                                      oAeccDistSettings.Unit.Value,
                                      oAeccDistSettings.Precision.Value,
                                      oAeccDistSettings.Rounding.Value,
                                      oAeccDistSettings.Sign.Value,
                                      True)
    End Function

    ''' <summary>
    ''' Grade counterpart: passes the grade/slope format in place of a unit, and no final flag, to
    ''' Formata.FormatGrade.
    ''' </summary>
    Public Function FormatGradSettings(ByVal dGrad As Double) As String
        Dim oAeccGrdSettings As AeccSettingsGradeSlope
        oAeccGrdSettings = DLLC3DDLLCommands.g_oAeccDb.Settings.ProfileSettings.AmbientSettings.GradeSlopeSettings
        Return Formata.FormatGrade(dGrad, oAeccGrdSettings.Format.Value, oAeccGrdSettings.Precision.Value, oAeccGrdSettings.Rounding.Value, oAeccGrdSettings.Sign.Value)
    End Function

    ''' <summary>
    ''' Entry point of the chain: fills matrizTodosPontos with regular stations between stationStart
    ''' and stationEnd, both inclusive, stores the profile's start and end, then calls
    ''' ExtractDataPontosNotaveis. Under On Error Resume Next a failing statement is skipped rather
    ''' than raised, so True comes back even when some steps did not run.
    ''' </summary>
    Public Function ExtractData(ByVal oProfile As AeccProfile, ByVal stationStart As Double, ByVal stationEnd As Double) As Boolean

        Dim countTotal As Int64
        Dim vNextPoint As Double
        Dim vPrevPoint As Double
        Dim vPoint As Double
        Dim dEasting As Double
        Dim dNorthing As Double
        Dim sNameStart As String
        Dim sNameEnd As String
        Dim dBearing As Double
        Dim oPnt(3) As Object
        Dim oPntLast(3) As Object

        Dim vCounter As Int64
        Dim vCounterInt As Int64
        Dim vLastLoop As Int64 = 0
        Dim oPntNextArr() As Object
        Dim i As Double
        Dim x As Int64
        Dim j As Integer
        Dim bExists As Boolean
        Dim totalvoltas As Integer
        Dim stationStartInt As Double
        Dim stationStartInc As Double


        On Error Resume Next
        j = 0

        ' Size estimate for oPntNextArr: profile length over g_staInc, plus three slots per PVI
        ' and one more. Example: a profile from 0 to 1000 with g_staInc 20 and 4 PVIs gives 50 +
        ' 12 + 1 = 63, and the ReDim below adds 1000 spare slots for an upper bound of 1063.
        countTotal = Int((oProfile.EndingStation - oProfile.StartingStation) / g_staInc)

        countTotal = countTotal + (oProfile.PVIs.Count * 3) + 1

        ReDim oPntNextArr(countTotal + 1000)

        oPntLast(2) = 0.0

        'MONTA MATRIZ COM TODOS OS PONTOS E ESTACAS
        '##############################################
        ReDim matrizTodosPontos(Int(oProfile.Alignment.EndingStation - oProfile.Alignment.StartingStation), 10)
        ' Rows are one per whole unit of alignment length plus one. Example: an alignment from 0
        ' to 1250.4 gives Int 1250, so rows 0 to 1250 with 11 columns; column 0 holds the station,
        ' 1 the elevation and 2 the label.
        Dim ipontos As Integer = 0
        Dim jpontos As Integer = 0

        ' Cells start as "" so a regular station's label cell reads as empty text later, which
        ' montaDadosFinais lists as a non-PI row; the loop stops one row short of the upper bound.
        For ipontos = 0 To Int(oProfile.Alignment.EndingStation - oProfile.Alignment.StartingStation) - 1
            For jpontos = 0 To 10
                matrizTodosPontos(ipontos, jpontos) = ""
            Next
        Next
        linhaTodosPontos = 0

        'INICIO DA NOTA VERTICAL POR ESTACA
        vPoint = Format(oProfile.StartingStation, "#0.00")

        ' The start station rounded to two decimals must locate on the alignment at offset 0; only
        ' then are the start station and elevation recorded.
        If oProfile.Alignment.PointLocationEx(vPoint, 0.0, 0.0, dEasting, dNorthing, dBearing) = AeccAlignmentReturnValue.aeccAlignPointLoc_Ok Then

            inicioAlinhamentoEstaca = oProfile.StartingStation
            inicioAlinhamentoElevacao = oProfile.ElevationAt(vPoint)

        End If

        'FIM DA NOTA VERTICAL POR ESTACA
        vPoint = Format(oProfile.EndingStation, "#0.00")

        sNameEnd = vPoint

        ' The end test uses the unrounded EndingStation, while the start test used the two-decimal
        ' value in vPoint.
        If oProfile.Alignment.PointLocationEx(oProfile.EndingStation(), 0.0, 0.0, dEasting, dNorthing, dBearing) = AeccAlignmentReturnValue.aeccAlignPointLoc_Ok Then

            fimAlinhamentoEstaca = oProfile.EndingStation
            fimAlinhamentoElevacao = oProfile.ElevationAt(oProfile.EndingStation)
        End If

        vCounter = vLastLoop - 1

        'ADICIONA OS PONTOS NAS MATRIZES, INICIANDO NA ESTACA INICIAL
        On Error Resume Next

        ' Worked numbers: if this quotient is 61.7 with an increment of 20, Int gives 61, and the
        ' first regular station is (61 + 1) × 20 = 1240, the first whole station after the start.
        stationStartInt = Double.Parse(Util.pegaInteiro(oProfile.StartingStation) / oProfile.Alignment.StationIndexIncrement)

        totalvoltas = Int(stationStartInt)

        stationStartInc = Double.Parse((totalvoltas + 1) * oProfile.Alignment.StationIndexIncrement)

        ' Steps by the alignment's StationIndexIncrement, not g_staInc, from the first whole
        ' station after the start up to the profile end; the start and end stations themselves get
        ' their own rows in montaDadosFinais.
        For i = stationStartInc To oProfile.EndingStation Step oProfile.Alignment.StationIndexIncrement


            bExists = False

            For vCounterInt = 0 To vCounter
                Dim oTempPnts As Object
                oTempPnts = oPntNextArr(vCounterInt)
                If oTempPnts(0) = i Then
                    bExists = True
                    vCounterInt = vCounter
                End If
            Next 'vCounterInt
            ' Only stations inside the inclusive requested range become rows; such a row has
            ' station and elevation but keeps the "" label.
            If bExists = False And i >= stationStart And i <= stationEnd Then

                matrizTodosPontos(linhaTodosPontos, 0) = i
                matrizTodosPontos(linhaTodosPontos, 1) = oProfile.ElevationAt(i)
                linhaTodosPontos = linhaTodosPontos + 1

                oPntLast(0) = i
                oPntLast(1) = oProfile.ElevationAt(i)
                oPntLast(2) = 0.0
                oPntLast(3) = Nothing
                oPntNextArr(vLastLoop) = oPntLast

                vLastLoop = vLastLoop + 1

            End If
        Next 'For i
        ' The rest of the chain (notable points, sort, final rows) runs inside this call before
        ' ExtractData returns.
        ExtractDataPontosNotaveis(oProfile, stationStart, stationEnd)
        Return True


    End Function
    ''' <summary>
    ''' Maps the drawing's ambient distance unit to "Feet" or "Meters"; any other unit gives the
    ''' empty string.
    ''' </summary>
    Private Function GetUnitStr() As String

        Dim strUnit As String = ""
        Dim oUnits As Object

        oUnits = DLLC3DDLLCommands.g_oAeccDb.Settings.DrawingSettings.AmbientSettings.DistanceSettings.Unit

        If oUnits = AeccCoordinateUnitType.aeccCoordinateUnitFoot Then
            strUnit = "Feet"
        ElseIf oUnits = AeccCoordinateUnitType.aeccCoordinateUnitMeter Then
            strUnit = "Meters"

        End If

        Return strUnit


    End Function
    ''' <summary>
    ''' Appends the alignment's geometry points and the profile's vertical curve points after the
    ''' regular stations, then hands on to organizaTodosPontos. Rows stay unsorted until then, so a
    ''' geometry point can share its station with a regular station row.
    ''' </summary>
    Public Function ExtractDataPontosNotaveis(ByVal oProfile As AeccProfile, ByVal stationStart As Double, ByVal stationEnd As Double) As Boolean
        Dim oStations As AeccAlignmentStations
        Dim oStation As AeccAlignmentStation
        Dim oObj As AeccAlignmentStation
        Dim vHiStation As Double
        Dim vLowStation As Double
        Dim deltaStation As Double
        Dim counter As Integer


        oStations = oProfile.Alignment.GetStations()


        Dim stationSettings As AeccSettingsStation
        stationSettings = DLLC3DDLLCommands.g_oAeccDb.Settings.AlignmentSettings.AmbientSettings.StationSettings

        ReDim g_oAlignDataArr2(oStations.Count)

        counter = 0

        deltaStation = 0.0
        vLowStation = 0.0
        vHiStation = 0.0

        ' Counters and inicioAlinhamentoInsere restart on each run, so montaDadosFinais sees only
        ' points from this extraction.
        controlePC = 0
        controlePT = 0
        controleTE = 0
        controleET = 0
        controleCE = 0
        controleEC = 0

        inicioAlinhamentoInsere = ""

        For Each oStation In oStations

            oObj = oStation

            ' GetStations covers the whole alignment, so only points within the profile's start
            ' and end stations and within the chosen range are kept.
            If (oObj.Station >= oProfile.StartingStation) And (oObj.Station <= oProfile.EndingStation()) And oObj.Station >= stationStart And oObj.Station <= stationEnd Then

                ' Each recognised geometry type adds one row with station, elevation and its label.
                ' The counters track how many of each open and close inside the range.
                If oObj.GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypePCC Then

                    ' PCC and PCR, like PI, add a row but change no counter, so they never affect
                    ' the start and end labels.
                    matrizTodosPontos(linhaTodosPontos, 0) = oObj.Station
                    matrizTodosPontos(linhaTodosPontos, 1) = oProfile.ElevationAt(oObj.Station)
                    matrizTodosPontos(linhaTodosPontos, 2) = "PCC"
                    linhaTodosPontos = linhaTodosPontos + 1
                End If
                If oObj.GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypePCR Then

                    matrizTodosPontos(linhaTodosPontos, 0) = oObj.Station
                    matrizTodosPontos(linhaTodosPontos, 1) = oProfile.ElevationAt(oObj.Station)
                    matrizTodosPontos(linhaTodosPontos, 2) = "PCR"
                    linhaTodosPontos = linhaTodosPontos + 1
                End If

                If oObj.GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypePT Then

                    matrizTodosPontos(linhaTodosPontos, 0) = oObj.Station
                    matrizTodosPontos(linhaTodosPontos, 1) = oProfile.ElevationAt(oObj.Station)
                    matrizTodosPontos(linhaTodosPontos, 2) = "PT"
                    linhaTodosPontos = linhaTodosPontos + 1

                    ' A PT with no PC counted before it closes a curve that began before the
                    ' range.
                    controlePT = controlePT + 1

                    ' Only the first such PT is handled. When the start row will precede row 0,
                    ' the curve is named through inicioAlinhamentoInsere; otherwise row 0 itself
                    ' takes the PC label. controlePC is raised so the pair balances and the count
                    ' gap does not label the start a second time.
                    If controlePT > controlePC Then
                        If controlePT = 1 Then
                            ' Both sides are rounded to three decimals and compared as numbers.
                            ' Row 0 at this point is still the first regular station, because
                            ' sorting happens later.
                            If CDbl(Format(Convert.ToDouble(inicioAlinhamentoEstaca), "0.000")) < CDbl(Format(Convert.ToDouble(matrizTodosPontos(0, 0)), "0.000")) Then
                                inicioAlinhamentoInsere = "PC"
                            Else
                                matrizTodosPontos(0, 2) = "PC"
                            End If
                            controlePC = controlePC + 1
                        End If
                    End If
                End If


                If oObj.GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypePC Then

                    matrizTodosPontos(linhaTodosPontos, 0) = oObj.Station
                    matrizTodosPontos(linhaTodosPontos, 1) = oProfile.ElevationAt(oObj.Station)
                    matrizTodosPontos(linhaTodosPontos, 2) = "PC"
                    linhaTodosPontos = linhaTodosPontos + 1

                    controlePC = controlePC + 1
                End If
                If oObj.GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypeTE Then

                    matrizTodosPontos(linhaTodosPontos, 0) = oObj.Station
                    matrizTodosPontos(linhaTodosPontos, 1) = oProfile.ElevationAt(oObj.Station)
                    matrizTodosPontos(linhaTodosPontos, 2) = "TE"
                    linhaTodosPontos = linhaTodosPontos + 1
                    ' TE/ET and CE/EC are only counted; unlike PT, an ET with no TE before it is
                    ' not balanced here, so the start-row label in montaDadosFinais comes from the
                    ' count gap.
                    controleTE = controleTE + 1
                End If
                If oObj.GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypeET Then

                    matrizTodosPontos(linhaTodosPontos, 0) = oObj.Station
                    matrizTodosPontos(linhaTodosPontos, 1) = oProfile.ElevationAt(oObj.Station)
                    matrizTodosPontos(linhaTodosPontos, 2) = "ET"
                    linhaTodosPontos = linhaTodosPontos + 1
                    controleET = controleET + 1
                End If
                If oObj.GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypeCE Then

                    matrizTodosPontos(linhaTodosPontos, 0) = oObj.Station
                    matrizTodosPontos(linhaTodosPontos, 1) = oProfile.ElevationAt(oObj.Station)
                    matrizTodosPontos(linhaTodosPontos, 2) = "CE"
                    linhaTodosPontos = linhaTodosPontos + 1
                    controleCE = controleCE + 1
                End If
                If oObj.GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypeEC Then

                    matrizTodosPontos(linhaTodosPontos, 0) = oObj.Station
                    matrizTodosPontos(linhaTodosPontos, 1) = oProfile.ElevationAt(oObj.Station)
                    matrizTodosPontos(linhaTodosPontos, 2) = "EC"
                    linhaTodosPontos = linhaTodosPontos + 1
                    controleEC = controleEC + 1
                End If
                If oObj.GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypeIP Then

                    matrizTodosPontos(linhaTodosPontos, 0) = oObj.Station
                    matrizTodosPontos(linhaTodosPontos, 1) = oProfile.ElevationAt(oObj.Station)
                    ' IP points are stored under the label PI, which montaDadosFinais hides while
                    ' inside a curve or spiral.
                    matrizTodosPontos(linhaTodosPontos, 2) = "PI"
                    linhaTodosPontos = linhaTodosPontos + 1
                End If

            End If

            oObj = Nothing

        Next oStation

        ' The profile's own points: a PIV at each inner PVI, with its PCV and PTV when it has a
        ' curve; each is listed when its own station lies in the chosen range.
        For Each oPVI As AeccProfilePVI In oProfile.PVIs
            If oPVI.Station > oProfile.StartingStation And oPVI.Station < oProfile.EndingStation Then
                If TypeOf oPVI Is AeccProfilePVICurve Then AdicionaPontoVertical(oProfile, CType(oPVI, AeccProfilePVICurve).BeginStation, "PCV", stationStart, stationEnd)
                AdicionaPontoVertical(oProfile, oPVI.Station, "PIV", stationStart, stationEnd)
                If TypeOf oPVI Is AeccProfilePVICurve Then AdicionaPontoVertical(oProfile, CType(oPVI, AeccProfilePVICurve).EndStation, "PTV", stationStart, stationEnd)
            End If
        Next

        ' The sort covers every row added by both functions; the final rows are built from it.
        organizaTodosPontos(oProfile, stationStart, stationEnd)

    End Function 'ExtractDataPontosNotaveis
    ''' <summary>
    ''' Appends one labelled profile point when its station lies in the inclusive range. Example: a
    ''' PCV at 480 with range 500 to 800 is dropped, while its PIV at 520 is kept.
    ''' </summary>
    Private Sub AdicionaPontoVertical(ByVal oProfile As AeccProfile, ByVal station As Double, ByVal nome As String, ByVal stationStart As Double, ByVal stationEnd As Double)
        If station < stationStart Or station > stationEnd Then Exit Sub
        matrizTodosPontos(linhaTodosPontos, 0) = station
        matrizTodosPontos(linhaTodosPontos, 1) = oProfile.ElevationAt(station)
        matrizTodosPontos(linhaTodosPontos, 2) = nome
        linhaTodosPontos = linhaTodosPontos + 1
    End Sub
    ''' <summary>
    ''' Bubble sort of the filled rows by column 0 as numbers. Swapping only on strictly greater
    ''' keeps rows with equal stations in insertion order, so a regular station stays ahead of a
    ''' geometry or PIV label at the same station. Columns 0, 1, 2, 7, 8 and 9 move together; the
    ''' other columns stay in place.
    ''' </summary>
    Sub organizaTodosPontos(ByVal oProfile As AeccProfile, ByVal stationStart As Double, ByVal stationEnd As Double)
        Dim i As Integer
        Dim j As Integer
        Dim sta1 As String
        Dim ele1 As String
        Dim tipo1 As String
        Dim x1 As String
        Dim y1 As String
        Dim idPt1 As String

        Dim sta2 As String
        Dim ele2 As String
        Dim dir2 As String
        Dim x2 As String
        Dim y2 As String
        Dim idPt2 As String

        For i = linhaTodosPontos - 1 To 1 Step -1
            For j = 0 To i - 1


                If Convert.ToDouble(matrizTodosPontos(j, 0)) > Convert.ToDouble(matrizTodosPontos(j + 1, 0)) Then
                    sta1 = CType(matrizTodosPontos(j, 0), String)
                    ele1 = CType(matrizTodosPontos(j, 1), String)
                    tipo1 = CType(matrizTodosPontos(j, 2), String)
                    x1 = CType(matrizTodosPontos(j, 7), String)
                    y1 = CType(matrizTodosPontos(j, 8), String)
                    idPt1 = CType(matrizTodosPontos(j, 9), String)


                    matrizTodosPontos(j, 0) = matrizTodosPontos(j + 1, 0)
                    matrizTodosPontos(j, 1) = matrizTodosPontos(j + 1, 1)
                    matrizTodosPontos(j, 2) = matrizTodosPontos(j + 1, 2)
                    matrizTodosPontos(j, 7) = matrizTodosPontos(j + 1, 7)
                    matrizTodosPontos(j, 8) = matrizTodosPontos(j + 1, 8)
                    matrizTodosPontos(j, 9) = matrizTodosPontos(j + 1, 9)

                    matrizTodosPontos(j + 1, 0) = sta1
                    matrizTodosPontos(j + 1, 1) = ele1
                    matrizTodosPontos(j + 1, 2) = tipo1
                    matrizTodosPontos(j + 1, 7) = x1
                    matrizTodosPontos(j + 1, 8) = y1
                    matrizTodosPontos(j + 1, 9) = idPt1

                End If
            Next
        Next

        montaDadosFinais(oProfile, stationStart, stationEnd)

    End Sub
    ''' <summary>
    ''' Turns the sorted rows into matrizDadosFinais: an optional start row, one row per listed
    ''' point with the formatted station and its label, and an optional end row. Station and label
    ''' text pass through Replace(rplDe, rplPara) before storage.
    ''' </summary>
    Sub montaDadosFinais(ByVal oProfile As AeccProfile, ByVal stationStart As Double, ByVal stationEnd As Double)


        Dim k As Integer
        Dim z As Integer
        Dim linhaMatrizFinal As Integer
        Dim rotuloExtremo As String
        Dim exibePI As Boolean
        Dim rodou As Integer

        linhaMatrizFinal = 0

        ' 300 spare rows above the point count leave room for the start and end rows.
        ReDim matrizDadosFinais(linhaTodosPontos + 300, 5)

        linhaDadosFinais = 0


        k = 0
        z = 0

        ' Fewer opening than closing points means an element was open at the profile start, so the
        ' start row takes the opening label. Later checks win, so CE beats TE, which beats PC. A
        ' curve open at the start that balanced the counts labels it through
        ' inicioAlinhamentoInsere. If none apply, the start row ends with just a space.
        If controlePC < controlePT Then rotuloExtremo = "PC"
        If controleTE < controleET Then rotuloExtremo = "TE"
        If controleCE < controleEC Then rotuloExtremo = "CE"

        exibePI = True
        ' exibePI False means the walk starts inside a curve or spiral. While it is False, PI
        ' rows are skipped, so a PI is listed only on a tangent.
        If rotuloExtremo = "PC" Or rotuloExtremo = "TE" Or inicioAlinhamentoInsere = "PC" Or inicioAlinhamentoInsere = "TE" Then exibePI = False

        ' The start row is added only when the start station precedes the first sorted point.
        ' stationStart and stationEnd filter it, as they filter every point.
        If Convert.ToDouble(inicioAlinhamentoEstaca) < CDbl(matrizTodosPontos(0, 0)) Then
            If (CDbl(inicioAlinhamentoEstaca) >= stationStart And CDbl(inicioAlinhamentoEstaca) <= stationEnd) Then
                matrizDadosFinais(0, 0) = Util.formataEstacaExibeVerticalPorEstaca(oProfile.Alignment, Val(inicioAlinhamentoEstaca)).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara) + " " + rotuloExtremo + inicioAlinhamentoInsere
                ' The start elevation is converted back from the text stored by ExtractData.
                matrizDadosFinais(0, 1) = Convert.ToDouble(inicioAlinhamentoElevacao)
                linhaDadosFinais = linhaDadosFinais + 1
            End If
        End If


        ' Trims the loop count so it runs once per sorted point; an empty or unset cell compares
        ' equal to Nothing. Example: with 5 points and no start row, row 5 is empty, the count
        ' drops to 4 and k runs 0 to 4; with a start row, row 4 holds a point, so k runs 1 to 5,
        ' again five passes.
        If matrizTodosPontos(linhaTodosPontos - linhaDadosFinais, 0) = Nothing Then
            linhaTodosPontos = linhaTodosPontos - 1

        End If


        ' z reads matrizTodosPontos from row 0 whatever the start row did, while rodou writes
        ' after the start row, so the two indexes differ by one when a start row exists.
        z = 0
        rodou = linhaDadosFinais
        For k = linhaDadosFinais To linhaTodosPontos

            ' PC and TE open an element and PT and ET close it. CE and EC never change exibePI.
            If matrizTodosPontos(z, 2) = "PC" Or matrizTodosPontos(z, 2) = "TE" Then
                exibePI = False
            ElseIf matrizTodosPontos(z, 2) = "PT" Or matrizTodosPontos(z, 2) = "ET" Then
                exibePI = True

            End If


            ' Both listing branches write station text plus the label after one space and advance
            ' the read and write indexes together.
            If matrizTodosPontos(z, 2) = "PI" And exibePI = True Then 'Reto
                matrizDadosFinais(rodou, 0) = Util.formataEstacaExibeVerticalPorEstaca(oProfile.Alignment, Val(matrizTodosPontos(z, 0))).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara) + " " & matrizTodosPontos(z, 2).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara)

                matrizDadosFinais(rodou, 1) = CDbl(matrizTodosPontos(z, 1))

                linhaDadosFinais = linhaDadosFinais + 1

                z = z + 1
                rodou = rodou + 1

            ElseIf matrizTodosPontos(z, 2) <> "PI" Then

                ' Every non-PI row is listed, including regular stations whose label is "", which
                ' come out as the station followed by a space.
                matrizDadosFinais(rodou, 0) = Util.formataEstacaExibeVerticalPorEstaca(oProfile.Alignment, Val(matrizTodosPontos(z, 0))).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara) + " " + matrizTodosPontos(z, 2).ToString.Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara)

                matrizDadosFinais(rodou, 1) = CDbl(matrizTodosPontos(z, 1))

                linhaDadosFinais = linhaDadosFinais + 1

                z = z + 1
                rodou = rodou + 1

            ElseIf matrizTodosPontos(z, 2) = "PI" And exibePI = False Then
                ' A hidden PI advances only the read index, so the output has one row fewer than
                ' the points read.
                z = z + 1

            End If

        Next

        ' At the end the test runs the other way: more openings than closings means an element is
        ' still open, so the end row takes the closing label, with EC over ET over PT.
        rotuloExtremo = ""
        If controlePC > controlePT Then rotuloExtremo = "PT"
        If controleTE > controleET Then rotuloExtremo = "ET"
        If controleCE > controleEC Then rotuloExtremo = "EC"

        'ULTIMO PONTO
        If CDbl(fimAlinhamentoEstaca) > CDbl(matrizTodosPontos(z - 1, 0)) And CDbl(fimAlinhamentoEstaca) <= stationEnd Then
            ' The end row is formatted with GetStationStringWithEquations, unlike the other rows,
            ' and is added only when the end station lies in the range and beyond the last point
            ' listed.
            matrizDadosFinais(rodou, 0) = oProfile.Alignment.GetStationStringWithEquations(Val(fimAlinhamentoEstaca)).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara) + " " + rotuloExtremo
            matrizDadosFinais(rodou, 1) = CDbl(fimAlinhamentoElevacao)
            rodou = rodou + 1
        End If


        ' Final row count read by callers, including the start and end rows when they were added.
        linhaDadosFinais = rodou


    End Sub
    ''' <summary>
    ''' Alternative build of matrizDadosFinais with the same steps as montaDadosFinais, except that
    ''' the start row's label omits inicioAlinhamentoInsere and the end row is tested differently.
    ''' </summary>
    Sub montaDadosFinais11111(ByVal oProfile As AeccProfile, ByVal stationStart As Double, ByVal stationEnd As Double)

        Dim k As Integer
        Dim z As Integer
        Dim linhaMatrizFinal As Integer
        Dim rotuloExtremo As String
        Dim exibePI As Boolean
        Dim rodou As Integer

        linhaMatrizFinal = 0

        ReDim matrizDadosFinais(linhaTodosPontos + 300, 5)

        linhaDadosFinais = 0


        k = 0
        z = 0

        If controlePC < controlePT Then rotuloExtremo = "PC"
        If controleTE < controleET Then rotuloExtremo = "TE"
        If controleCE < controleEC Then rotuloExtremo = "CE"

        exibePI = True
        If rotuloExtremo = "PC" Or rotuloExtremo = "TE" Or inicioAlinhamentoInsere = "PC" Or inicioAlinhamentoInsere = "TE" Then exibePI = False

        'estaca inicial
        If Convert.ToDouble(inicioAlinhamentoEstaca) < CDbl(matrizTodosPontos(0, 0)) Then
            If (CDbl(inicioAlinhamentoEstaca) >= stationStart And CDbl(inicioAlinhamentoEstaca) <= stationEnd) Then
                ' Only the count-based label is appended here, so a curve flagged through
                ' inicioAlinhamentoInsere gets no name on the start row.
                matrizDadosFinais(0, 0) = Util.formataEstacaExibeVerticalPorEstaca(oProfile.Alignment, Val(inicioAlinhamentoEstaca)).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara) + " " + rotuloExtremo
                matrizDadosFinais(0, 1) = Convert.ToDouble(inicioAlinhamentoElevacao)
                linhaDadosFinais = linhaDadosFinais + 1
            End If
        End If


        ' Same loop-count trim as in montaDadosFinais: the loop runs once per sorted point whether
        ' or not a start row was written.
        If matrizTodosPontos(linhaTodosPontos - linhaDadosFinais, 0) = Nothing Then
            linhaTodosPontos = linhaTodosPontos - 1

        End If


        z = 0
        rodou = linhaDadosFinais
        For k = linhaDadosFinais To linhaTodosPontos

            If matrizTodosPontos(z, 2) = "PC" Or matrizTodosPontos(z, 2) = "TE" Then
                exibePI = False
            ElseIf matrizTodosPontos(z, 2) = "PT" Or matrizTodosPontos(z, 2) = "ET" Then
                exibePI = True

            End If


            If matrizTodosPontos(z, 2) = "PI" And exibePI = True Then 'Reto
                matrizDadosFinais(rodou, 0) = Util.formataEstacaExibeVerticalPorEstaca(oProfile.Alignment, Val(matrizTodosPontos(z, 0))).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara) + " " & matrizTodosPontos(z, 2).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara)

                matrizDadosFinais(rodou, 1) = CDbl(matrizTodosPontos(z, 1))

                linhaDadosFinais = linhaDadosFinais + 1

                z = z + 1
                rodou = rodou + 1

            ElseIf matrizTodosPontos(z, 2) <> "PI" Then

                matrizDadosFinais(rodou, 0) = Util.formataEstacaExibeVerticalPorEstaca(oProfile.Alignment, Val(matrizTodosPontos(z, 0))).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara) + " " + matrizTodosPontos(z, 2).ToString.Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara)

                matrizDadosFinais(rodou, 1) = CDbl(matrizTodosPontos(z, 1))

                linhaDadosFinais = linhaDadosFinais + 1

                z = z + 1
                rodou = rodou + 1

            ElseIf matrizTodosPontos(z, 2) = "PI" And exibePI = False Then
                z = z + 1

            End If

        Next

        ' Closing label for the end row, chosen from the count gaps as in montaDadosFinais.
        rotuloExtremo = ""
        If controlePC > controlePT Then rotuloExtremo = "PT"
        If controleTE > controleET Then rotuloExtremo = "ET"
        If controleCE > controleEC Then rotuloExtremo = "EC"

        'ULTIMO PONTO
        If fimAlinhamentoEstaca > matrizTodosPontos(rodou, 0) Then
            ' Reached when the end station is greater than the cell at row rodou of
            ' matrizTodosPontos; unlike montaDadosFinais there is no stationEnd check.
            matrizDadosFinais(rodou, 0) = oProfile.Alignment.GetStationStringWithEquations(Val(fimAlinhamentoEstaca)).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara) + " " + rotuloExtremo
            matrizDadosFinais(rodou, 1) = CDbl(fimAlinhamentoElevacao)
            rodou = rodou + 1
        End If


        ' Output count includes the end row when it was added.
        linhaDadosFinais = rodou

    End Sub

End Module
End Namespace
