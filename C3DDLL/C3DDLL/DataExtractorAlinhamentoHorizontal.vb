' Turns a Civil 3D horizontal alignment into report tables held in the module's public fields.
' ExtractDataPIAlinhHorizontal records the alignment's start and end station and coordinates.
' ExtractDataPontosNotaveis then walks the geometry points and entities, sorts the collected rows
' with the organiza routines and merges them by station into matrizTodasEstruturas. It lays that
' merge out as Y/X row pairs in dadosfinais, with row spans in dadosfinaisRowSpan.
' ExtractDataPIAlinhHorizComplementar does the same start and end setup, then
' ExtractDataPontosNotaveisAlinhHorizontalComplementar fills listaDados and a per-curve table in
' matrizFinalPE; both paths report their row count through linhaFinal, and the Format helpers turn
' numbers into text using the drawing's alignment settings or fixed angle settings.
Imports Autodesk.AECC.Interop.Land

Namespace C3DDLL

    Public Module DataExtractorAlinhamentoHorizontal
        ''' <summary>
        ''' One row per stretch between geometry points: columns 0 to 2 hold the start station,
        ''' northing and easting, 3 to 5 the end, 6 to 8 the EC point, 9 to 11 the CE point, and 29
        ''' a text label. linhaPontosNotaveis is the row being written; rows behind it have been
        ''' closed.
        ''' </summary>
        Public matrizPontosNotaveis As Object(,)

        ''' <summary>
        ''' Rows for each PI point (label "PI") and IP point (label "CPI"), with station, northing,
        ''' easting and label in columns 0 to 3. linhaPIsOK counts them and organizaPIsOK sorts them
        ''' by station. Their coordinates later fill the PI columns of merged rows that got none
        ''' from a tangent.
        ''' </summary>
        Public matrizPIsOK As Object(,)
        Public linhaPIsOK As Integer
        Public linhaPontosNotaveis As Integer

        ''' <summary>
        ''' Station, northing and easting of every End, IP, PI and SPI point, with no label, counted
        ''' by linhaPIs and sorted by organizaPIs.
        ''' </summary>
        Public matrizPIs As Object(,)
        Public linhaPIs As Integer
        ''' <summary>
        ''' One row per tangent entity: start station, end station, direction text from
        ''' FormatDirSettings2, and the tangent's PI northing and easting in columns 0 to 4.
        ''' </summary>
        Public matrizAzimute As Object(,)
        ''' <summary>
        ''' One row per arc entity: start station, end station, center northing and center easting
        ''' in columns 0 to 3.
        ''' </summary>
        Public matrizCurva As Object(,)
        ''' <summary>
        ''' Spiral-curve-spiral groups described by their inner arc, in the same four columns as
        ''' matrizCurva, so the arc start can be matched against a merged row's EC station.
        ''' </summary>
        Public matrizEspiralCurvaEspiral As Object(,)

        ''' <summary>
        ''' Row counts for matrizAzimute, matrizCurva and matrizEspiralCurvaEspiral.
        ''' ExtractDataPontosNotaveis later reuses linhaAZM as the row cursor for the azimuth column
        ''' of dadosfinais, so after that method it no longer holds the tangent count.
        ''' </summary>
        Public linhaAZM As Integer
        Public linhaCurva As Integer
        Public linhaSCS As Integer

        ''' <summary>
        ''' Station-ordered merge of point rows and tangent rows, 31 columns wide. Columns 0 to 11
        ''' copy matrizPontosNotaveis and 12 to 16 copy matrizAzimute; 15 and 16 can instead take PI
        ''' coordinates when no tangent filled them. Columns 17 to 20 hold the matched arc's start,
        ''' end and center.
        ''' </summary>
        Public matrizTodasEstruturas As Object(,)
        ''' <summary>
        ''' Report table in which every entry takes two rows, northings in the first (marked "Y")
        ''' and eastings in the second (marked "X"). Columns: 0 number or INÍCIO/FIM, 2 PI, 3
        ''' azimuth, 4 curve center, 5 start point, 6 EC point, 7 CE point, 8 end point, and 9 to 12
        ''' the start, EC, CE and end station texts.
        ''' </summary>
        Public dadosfinais As Object(,)
        ''' <summary>
        ''' Same shape as dadosfinais. A 2 marks a cell meant to cover its own row and the next one,
        ''' a 1 a single row, and the default 0 a cell for which no span was written.
        ''' </summary>
        Public dadosfinaisRowSpan As Integer(,)
        ''' <summary>
        ''' Holds the merged row count while ExtractDataPontosNotaveis builds dadosfinais, and on
        ''' return the number of dadosfinais rows in use.
        ''' ExtractDataPontosNotaveisAlinhHorizontalComplementar overwrites it with the
        ''' matrizFinalPE row count.
        ''' </summary>
        Public linhaFinal As Integer

        ''' <summary>
        ''' Alignment start and end station, northing and easting, stored as text by the two PI
        ''' entry points. The extractors read them back to fill a missing start of the first row and
        ''' a missing end of the last row. They keep their earlier values when PointLocationEx does
        ''' not succeed.
        ''' </summary>
        Public inicioAlinhamentoEstaca As String
        Public inicioAlinhamentoNorte As String
        Public inicioAlinhamentoEste As String
        Public fimAlinhamentoEstaca As String
        Public fimAlinhamentoNorte As String
        Public fimAlinhamentoEste As String
        Public g_staInc As Double
        Public Const nDirectionIndex2 As Integer = 4
        Public Const nLastIndex2 As Integer = 4

        ''' <summary>
        ''' Formats a value with the ambient alignment coordinate settings. Unit, precision,
        ''' rounding and sign are read from the drawing on each call and handed to FormatDistance,
        ''' with True as the last argument.
        ''' </summary>
        Public Function FormatCoordSettings(dDis As Double) As String
            Dim oCoord As AeccSettingsCoordinate
            oCoord = DLLC3DDLLCommands.g_oAeccDb.Settings.AlignmentSettings.AmbientSettings.CoordinateSettings
            FormatCoordSettings = FormatDistance(dDis, oCoord.Unit.Value, oCoord.Precision.Value,
                    oCoord.Rounding.Value, oCoord.Sign.Value, True)
        End Function
        ''' <summary>
        ''' Same as FormatCoordSettings but reads the ambient distance settings, so lengths follow
        ''' their own unit and precision rather than the coordinate ones.
        ''' </summary>
        Public Function FormatDistSettings(dDis As Double) As String
            Dim oDist As AeccSettingsDistance
            oDist = DLLC3DDLLCommands.g_oAeccDb.Settings.AlignmentSettings.AmbientSettings.DistanceSettings
            FormatDistSettings = FormatDistance(dDis, oDist.Unit.Value, oDist.Precision.Value,
                    oDist.Rounding.Value, oDist.Sign.Value, True)
        End Function
        ''' <summary>
        ''' Passes a direction and every ambient direction setting (unit, precision, rounding,
        ''' format, direction type, capitalization, sign, measurement type and bearing quadrant) to
        ''' FormatDirection, so the text follows the drawing's configuration.
        ''' </summary>
        Public Function FormatDirSettings(dDirection As Double) As String
            Dim oDir As AeccSettingsDirection
            oDir = DLLC3DDLLCommands.g_oAeccDb.Settings.AlignmentSettings.AmbientSettings.DirectionSettings
            FormatDirSettings = FormatDirection(dDirection, oDir.Unit.Value, oDir.Precision.Value,
                    oDir.Rounding.Value, oDir.Format.Value, oDir.Direction.Value,
                    oDir.Capitalization.Value, oDir.Sign.Value, oDir.MeasurementType.Value,
                    oDir.BearingQuadrant.Value)
        End Function
        Public Function FormatDirSettings2(dAngle As Double) As String
            Dim oAngle As AeccSettingsAngle
            Dim nUnit As AeccAngleUnitType
            Dim nPrecision As Integer
            Dim nRounding As AeccRoundingType
            Dim nFormat As AeccFormatType
            Dim nSign As AeccSignType

            oAngle = DLLC3DDLLCommands.g_oAeccDb.Settings.AlignmentSettings.AmbientSettings.AngleSettings
            ' Fixed settings: every angle from this function comes out in decimal degrees with six
            ' places, rounded to nearest and signed with a plus, whatever the drawing's angle
            ' settings say. Tangent directions and the angles in matrizFinalPE go through here.
            nUnit = AeccAngleUnitType.aeccAngleUnitTypeDegreesDecimal
            nPrecision = 6
            nRounding = AeccRoundingType.aeccRoundingTypeClosest
            nFormat = AeccFormatType.aeccFormatTypeDegree
            nSign = AeccSignType.aeccSignTypePlus

            Return FormatAngle(dAngle, nUnit, nPrecision, nRounding, nFormat, nSign)
        End Function
        Public g_oAlignDataArr() As Object

        Public g_oAlignDataArr2() As Object
        ''' <summary>
        ''' Write cursor into dadosfinais. It moves by two per entry because each entry spans a Y
        ''' row and an X row.
        ''' </summary>
        Public linha As Integer
        Public matrizPontosExtras As Object(,)
        Public linhaPontosExtras As Integer
        ''' <summary>
        ''' Per-curve table written by ExtractDataPontosNotaveisAlinhHorizontalComplementar: one row
        ''' per arc or spiral-curve-spiral group. matrizFinalPERowSpan is sized alongside it, and
        ''' linhaFinalPE holds the row count.
        ''' </summary>
        Public matrizFinalPE As Object(,)
        Public matrizFinalPERowSpan As Integer(,)
        Public linhaFinalPE As Integer
        Public matrizTeste As Object(,)
        Public linhaMTeste As Integer
        ''' <summary>
        ''' One ViaPermanente per alignment entity, in entity order, rebuilt on each call of
        ''' ExtractDataPontosNotaveisAlinhHorizontalComplementar.
        ''' </summary>
        Public listaDados As New List(Of ViaPermanente)
        '-----------------
        'functions

        Public Function ExtractDataPIAlinhHorizontal(ByVal oAlignment As AeccAlignment,
                                        ByVal stationStart As Double,
                                        ByVal stationEnd As Double) As Boolean
            Dim retval As Boolean
            Dim oStationData As Object() = New Object(4) {}

            Dim oAlignStation As AeccAlignmentStation


            Dim stations As AeccAlignmentStations
            Dim oSettings As AeccSettingsStation

            stations = oAlignment.GetStations(AeccStationType.aeccAll)


            oSettings = DLLC3DDLLCommands.g_oAeccDb.Settings.AlignmentSettings.AmbientSettings.StationSettings

            ReDim g_oAlignDataArr2(stations.Count)

            Dim nIndex As Integer = 0

            Dim dNorthing As Double = 0
            Dim dEasting As Double = 0
            Dim dStation As Double = 0
            Dim ndStationStart As Double
            Dim ndStationEnd As Double
            Dim dBearing As Double

            ' Start and end are located with PointLocationEx at zero offset. The station comes
            ' from the alignment itself and the coordinates from the returned northing and
            ' easting, all converted to text by assignment.
            ndStationStart = oAlignment.StartingStation
            If oAlignment.PointLocationEx(ndStationStart, 0, 0, dEasting, dNorthing, dBearing) = AeccAlignmentReturnValue.aeccSuccess Then
                inicioAlinhamentoEstaca = oAlignment.StartingStation
                inicioAlinhamentoNorte = dNorthing
                inicioAlinhamentoEste = dEasting
            End If

            ndStationEnd = oAlignment.EndingStation
            If oAlignment.PointLocationEx(ndStationEnd, 0, 0, dEasting, dNorthing, dBearing) = AeccAlignmentReturnValue.aeccSuccess Then
                fimAlinhamentoEstaca = oAlignment.EndingStation
                fimAlinhamentoNorte = dNorthing
                fimAlinhamentoEste = dEasting
            End If
            ' The inicio and fim fields must be set before the extraction that follows, because it
            ' uses them to fill the first row's start and the last row's end. The lookups' success
            ' does not change the returned value.
            retval = True

            '============Chamada do ExtractData para os Pontos Notáveis=============='
            ExtractDataPontosNotaveis(oAlignment, stationStart, stationEnd)
            Return retval
        End Function

        Public Function ExtractDataPIAlinhHorizComplementar(ByVal oAlignment As AeccAlignment,
                                        ByVal stationStart As Double,
                                        ByVal stationEnd As Double) As Boolean
            Dim retval As Boolean
            Dim oStationData As Object() = New Object(4) {}

            Dim oAlignStation As AeccAlignmentStation


            Dim stations As AeccAlignmentStations
            Dim oSettings As AeccSettingsStation

            stations = oAlignment.GetStations(AeccStationType.aeccAll)


            oSettings = DLLC3DDLLCommands.g_oAeccDb.Settings.AlignmentSettings.AmbientSettings.StationSettings

            ReDim g_oAlignDataArr2(stations.Count)

            Dim nIndex As Integer = 0

            Dim dNorthing As Double = 0
            Dim dEasting As Double = 0
            Dim dStation As Double = 0
            Dim ndStationStart As Double
            Dim ndStationEnd As Double
            Dim dBearing As Double

            ' Same start and end lookup as ExtractDataPIAlinhHorizontal, so the fields are current
            ' before the complementary extraction runs.
            ndStationStart = oAlignment.StartingStation
            If oAlignment.PointLocationEx(ndStationStart, 0, 0, dEasting, dNorthing, dBearing) = AeccAlignmentReturnValue.aeccSuccess Then
                inicioAlinhamentoEstaca = oAlignment.StartingStation
                inicioAlinhamentoNorte = dNorthing
                inicioAlinhamentoEste = dEasting
            End If

            ndStationEnd = oAlignment.EndingStation
            If oAlignment.PointLocationEx(ndStationEnd, 0, 0, dEasting, dNorthing, dBearing) = AeccAlignmentReturnValue.aeccSuccess Then
                fimAlinhamentoEstaca = oAlignment.EndingStation
                fimAlinhamentoNorte = dNorthing
                fimAlinhamentoEste = dEasting
            End If
            retval = True

            ' The complementary extractor's return value is not used; this method returns True
            ' regardless.
            ExtractDataPontosNotaveisAlinhHorizontalComplementar(oAlignment, stationStart, stationEnd)
            Return retval
        End Function
        Private Function GetUnitStr() As String
            Dim unitStr As String = ""
            Dim x As Object
            x = DLLC3DDLLCommands.g_oAeccDb.Settings.DrawingSettings.AmbientSettings.DistanceSettings.Unit
            ' The drawing's distance unit is compared against the coordinate unit enumeration. Any
            ' unit other than feet or meters yields an empty string.
            If x = AeccCoordinateUnitType.aeccCoordinateUnitTypeFeet Then
                unitStr = "Feet"
            ElseIf x = AeccCoordinateUnitType.aeccCoordinateUnitTypeMeters Then
                unitStr = "Meters"
            End If
            Return unitStr
        End Function
        ''' <summary>
        ''' Builds matrizTodasEstruturas and dadosfinais in four stages: point rows from geometry
        ''' points, tangent, arc and spiral-group rows from entities, a station-ordered merge, and
        ''' the two-row report layout with INÍCIO and FIM entries. It reads the inicioAlinhamento
        ''' and fimAlinhamento fields, so ExtractDataPIAlinhHorizontal must set them first. It
        ''' recreates every module table it fills, so a second call replaces the first call's
        ''' results.
        ''' </summary>
        Public Function ExtractDataPontosNotaveis(ByVal oAlignment As AeccAlignment,
                                        ByVal stationStart As Double,
                                        ByVal stationEnd As Double) As Boolean
            Dim retval As Boolean
            Dim oStationData As Object() = New Object(4) {}
            Dim oAlignStation As AeccAlignmentStation
            Dim stations As AeccAlignmentStations
            Dim oSettings As AeccSettingsStation
            stations = oAlignment.GetStations(AeccStationType.aeccAll)
            oSettings = DLLC3DDLLCommands.g_oAeccDb.Settings.AlignmentSettings.AmbientSettings.StationSettings
            ReDim g_oAlignDataArr2(stations.Count)
            Dim nIndex As Integer = 0
            Dim dNorthing As Double = 0
            Dim dEasting As Double = 0
            Dim dStation As Double = 0

            ' ptsC3D keeps the first Begin point and ptsC3D2 the last End point seen, as station,
            ' northing and easting in row 0. They feed the standalone INÍCIO entry and the
            ' appended FIM entry.
            Dim ptsC3D(1, 3) As Object 'Pontos da linha
            Dim ptsC3D2(1, 3) As Object
            ' Rows run from 0 to stations.Count. Each station moves the row cursor forward by at
            ' most one, so there is room for one row per station plus the row the end check below
            ' may close.
            matrizPontosNotaveis = New Object(stations.Count, 30) {}
            linhaPontosNotaveis = 0

            matrizPIs = New Object(stations.Count, 5) {}
            matrizPIsOK = New Object(stations.Count, 5) {}
            linhaPIsOK = 0
            linhaPIs = 0

            For Each oAlignStation In stations
                With oAlignStation
                    ' Only stations within the alignment's own start and end are used. Each point
                    ' type writes into the row at linhaPontosNotaveis, which stays open until a
                    ' PCC, PCR, PT or ET closes it and moves the cursor on.
                    If (.Station >= oAlignment.StartingStation And .Station <= oAlignment.EndingStation) Then
                        ' Later code and the report read the label written in column 29, not the
                        ' point type.
                        If .GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypePCC Then

                            ' A PCC ends one curve and starts the next. If the current row is
                            ' open, it is closed here and a new row opens at the same point. If
                            ' the current row is still empty, the previous row's end is first
                            ' copied in as its start. Example: a row closed at 200, then a PCC at
                            ' 260 on the empty row, gives a row from 200 to 260 and a new row
                            ' opening at 260.
                            If Not matrizPontosNotaveis(linhaPontosNotaveis, 0) Is Nothing And matrizPontosNotaveis(linhaPontosNotaveis, 3) Is Nothing Then

                                matrizPontosNotaveis(linhaPontosNotaveis, 3) = .Station
                                matrizPontosNotaveis(linhaPontosNotaveis, 4) = .Northing
                                matrizPontosNotaveis(linhaPontosNotaveis, 5) = .Easting
                                matrizPontosNotaveis(linhaPontosNotaveis, 29) = "PCC"
                                linhaPontosNotaveis = linhaPontosNotaveis + 1

                                matrizPontosNotaveis(linhaPontosNotaveis, 0) = .Station
                                matrizPontosNotaveis(linhaPontosNotaveis, 1) = .Northing
                                matrizPontosNotaveis(linhaPontosNotaveis, 2) = .Easting

                            ElseIf matrizPontosNotaveis(linhaPontosNotaveis, 3) Is Nothing And matrizPontosNotaveis(linhaPontosNotaveis, 0) Is Nothing Then
                                matrizPontosNotaveis(linhaPontosNotaveis, 0) = matrizPontosNotaveis(linhaPontosNotaveis - 1, 3)
                                matrizPontosNotaveis(linhaPontosNotaveis, 1) = matrizPontosNotaveis(linhaPontosNotaveis - 1, 4)
                                matrizPontosNotaveis(linhaPontosNotaveis, 2) = matrizPontosNotaveis(linhaPontosNotaveis - 1, 5)

                                matrizPontosNotaveis(linhaPontosNotaveis, 3) = .Station
                                matrizPontosNotaveis(linhaPontosNotaveis, 4) = .Northing
                                matrizPontosNotaveis(linhaPontosNotaveis, 5) = .Easting
                                matrizPontosNotaveis(linhaPontosNotaveis, 29) = "PCC"
                                linhaPontosNotaveis = linhaPontosNotaveis + 1

                                matrizPontosNotaveis(linhaPontosNotaveis, 0) = .Station
                                matrizPontosNotaveis(linhaPontosNotaveis, 1) = .Northing
                                matrizPontosNotaveis(linhaPontosNotaveis, 2) = .Easting
                            End If
                        End If
                        ' PCR points follow the same two cases as PCC and differ only in the
                        ' label.
                        If .GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypePCR Then

                            If Not matrizPontosNotaveis(linhaPontosNotaveis, 0) Is Nothing And matrizPontosNotaveis(linhaPontosNotaveis, 3) Is Nothing Then


                                matrizPontosNotaveis(linhaPontosNotaveis, 3) = .Station
                                matrizPontosNotaveis(linhaPontosNotaveis, 4) = .Northing
                                matrizPontosNotaveis(linhaPontosNotaveis, 5) = .Easting
                                matrizPontosNotaveis(linhaPontosNotaveis, 29) = "PCR"
                                linhaPontosNotaveis = linhaPontosNotaveis + 1

                                matrizPontosNotaveis(linhaPontosNotaveis, 0) = .Station
                                matrizPontosNotaveis(linhaPontosNotaveis, 1) = .Northing
                                matrizPontosNotaveis(linhaPontosNotaveis, 2) = .Easting

                            ElseIf matrizPontosNotaveis(linhaPontosNotaveis, 3) Is Nothing And matrizPontosNotaveis(linhaPontosNotaveis, 0) Is Nothing Then
                                matrizPontosNotaveis(linhaPontosNotaveis, 0) = matrizPontosNotaveis(linhaPontosNotaveis - 1, 3)
                                matrizPontosNotaveis(linhaPontosNotaveis, 1) = matrizPontosNotaveis(linhaPontosNotaveis - 1, 4)
                                matrizPontosNotaveis(linhaPontosNotaveis, 2) = matrizPontosNotaveis(linhaPontosNotaveis - 1, 5)

                                matrizPontosNotaveis(linhaPontosNotaveis, 3) = .Station
                                matrizPontosNotaveis(linhaPontosNotaveis, 4) = .Northing
                                matrizPontosNotaveis(linhaPontosNotaveis, 5) = .Easting
                                matrizPontosNotaveis(linhaPontosNotaveis, 29) = "PCR"
                                linhaPontosNotaveis = linhaPontosNotaveis + 1

                                matrizPontosNotaveis(linhaPontosNotaveis, 0) = .Station
                                matrizPontosNotaveis(linhaPontosNotaveis, 1) = .Northing
                                matrizPontosNotaveis(linhaPontosNotaveis, 2) = .Easting
                            End If
                        End If

                        ' A PT closes the current row and advances. When nothing opened the first
                        ' row, the alignment start becomes its start and the label changes from PT
                        ' to PC, so a curve that begins at the alignment start still gets a
                        ' complete row.
                        If .GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypePT Then 'Ponto Tangente
                            matrizPontosNotaveis(linhaPontosNotaveis, 3) = .Station
                            matrizPontosNotaveis(linhaPontosNotaveis, 4) = .Northing
                            matrizPontosNotaveis(linhaPontosNotaveis, 5) = .Easting
                            matrizPontosNotaveis(linhaPontosNotaveis, 29) = "PT"
                            If linhaPontosNotaveis = 0 And matrizPontosNotaveis(linhaPontosNotaveis, 0) Is Nothing And matrizPontosNotaveis(linhaPontosNotaveis, 1) Is Nothing And matrizPontosNotaveis(linhaPontosNotaveis, 2) Is Nothing Then
                                matrizPontosNotaveis(linhaPontosNotaveis, 0) = inicioAlinhamentoEstaca
                                matrizPontosNotaveis(linhaPontosNotaveis, 1) = inicioAlinhamentoNorte
                                matrizPontosNotaveis(linhaPontosNotaveis, 2) = inicioAlinhamentoEste
                                matrizPontosNotaveis(linhaPontosNotaveis, 29) = "PC"
                            End If
                            linhaPontosNotaveis = linhaPontosNotaveis + 1
                        End If


                        ' PC opens the current row without advancing; the next PT, ET, PCC or PCR
                        ' closes it.
                        If .GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypePC Then
                            matrizPontosNotaveis(linhaPontosNotaveis, 0) = .Station
                            matrizPontosNotaveis(linhaPontosNotaveis, 1) = .Northing
                            matrizPontosNotaveis(linhaPontosNotaveis, 2) = .Easting
                            matrizPontosNotaveis(linhaPontosNotaveis, 29) = "PC"

                        End If

                        ' TE opens the current row in the same way, under its own label, again
                        ' without advancing.
                        If .GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypeTE Then
                            matrizPontosNotaveis(linhaPontosNotaveis, 0) = .Station
                            matrizPontosNotaveis(linhaPontosNotaveis, 1) = .Easting
                            matrizPontosNotaveis(linhaPontosNotaveis, 2) = .Northing
                            matrizPontosNotaveis(linhaPontosNotaveis, 29) = "TE"
                        End If

                        ' ET closes the current row and advances, like PT.
                        If .GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypeET Then
                            matrizPontosNotaveis(linhaPontosNotaveis, 3) = .Station
                            matrizPontosNotaveis(linhaPontosNotaveis, 4) = .Northing
                            matrizPontosNotaveis(linhaPontosNotaveis, 5) = .Easting
                            matrizPontosNotaveis(linhaPontosNotaveis, 29) = "ET"
                            linhaPontosNotaveis = linhaPontosNotaveis + 1
                        End If

                        ' CE and EC fill the junction columns of the still-open row without moving
                        ' the cursor, so a single row can hold TE, EC, CE and ET together.
                        If .GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypeCE Then
                            matrizPontosNotaveis(linhaPontosNotaveis, 9) = .Station
                            matrizPontosNotaveis(linhaPontosNotaveis, 10) = .Northing
                            matrizPontosNotaveis(linhaPontosNotaveis, 11) = .Easting
                            matrizPontosNotaveis(linhaPontosNotaveis, 29) = "CE"
                        End If

                        If .GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypeEC Then
                            matrizPontosNotaveis(linhaPontosNotaveis, 6) = .Station
                            matrizPontosNotaveis(linhaPontosNotaveis, 7) = .Northing
                            matrizPontosNotaveis(linhaPontosNotaveis, 8) = .Easting
                            matrizPontosNotaveis(linhaPontosNotaveis, 29) = "EC"
                        End If

                        ' Each End point overwrites ptsC3D2, so the last one seen stays. Because
                        ' of the Is Nothing test, Begin is kept only the first time.
                        If .GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypeEnd Then
                            ptsC3D2(0, 0) = .Station
                            ptsC3D2(0, 1) = .Northing
                            ptsC3D2(0, 2) = .Easting
                        End If

                        If .GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypeBegin And ptsC3D(0, 0) Is Nothing Then
                            ptsC3D(0, 0) = .Station
                            ptsC3D(0, 1) = .Northing
                            ptsC3D(0, 2) = .Easting
                        End If

                        ' PI and IP points go to matrizPIsOK labelled PI and CPI. The later PI
                        ' lookups use that label to choose between rows with spiral junctions and
                        ' plain rows.
                        If .GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypePI Then

                            matrizPIsOK(linhaPIsOK, 0) = .Station
                            matrizPIsOK(linhaPIsOK, 1) = .Northing
                            matrizPIsOK(linhaPIsOK, 2) = .Easting

                            matrizPIsOK(linhaPIsOK, 3) = "PI"
                            linhaPIsOK = linhaPIsOK + 1
                        End If
                        If .GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypeIP Then
                            matrizPIsOK(linhaPIsOK, 0) = .Station
                            matrizPIsOK(linhaPIsOK, 1) = .Northing
                            matrizPIsOK(linhaPIsOK, 2) = .Easting
                            matrizPIsOK(linhaPIsOK, 3) = "CPI"
                            linhaPIsOK = linhaPIsOK + 1
                        End If
                        ' matrizPIs takes End, IP, PI and SPI points as station and coordinates
                        ' only.
                        If .GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypeEnd Or .GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypeIP Or .GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypePI Or .GeometryPointType = AeccGeometryPointType.aeccGeometryPointTypeSPI Then
                            matrizPIs(linhaPIs, 0) = .Station
                            matrizPIs(linhaPIs, 1) = .Northing
                            matrizPIs(linhaPIs, 2) = .Easting
                            linhaPIs = linhaPIs + 1
                        End If
                    End If

                End With
            Next
            ' A first row that was closed but never opened takes the alignment start as its start,
            ' provided the alignment start is not after that row's end.
            If matrizPontosNotaveis(0, 0) Is Nothing And Not matrizPontosNotaveis(0, 3) Is Nothing And inicioAlinhamentoEstaca <= matrizPontosNotaveis(0, 3) Then
                matrizPontosNotaveis(0, 0) = inicioAlinhamentoEstaca
                matrizPontosNotaveis(0, 1) = inicioAlinhamentoNorte
                matrizPontosNotaveis(0, 2) = inicioAlinhamentoEste
            End If
            ' A row left open at the cursor is closed at the alignment end and counted, so the
            ' trailing stretch becomes a full row.
            If matrizPontosNotaveis(linhaPontosNotaveis, 3) Is Nothing And Not matrizPontosNotaveis(linhaPontosNotaveis, 0) Is Nothing And fimAlinhamentoEstaca >= matrizPontosNotaveis(linhaPontosNotaveis, 0) Then
                matrizPontosNotaveis(linhaPontosNotaveis, 3) = fimAlinhamentoEstaca
                matrizPontosNotaveis(linhaPontosNotaveis, 4) = fimAlinhamentoNorte
                matrizPontosNotaveis(linhaPontosNotaveis, 5) = fimAlinhamentoEste
                linhaPontosNotaveis = linhaPontosNotaveis + 1
            End If

            'Montando matriz de azimute
            matrizAzimute = New Object(stations.Count, 10) {}

            ' The entity tables are rebuilt with the same row bound and filled in entity order;
            ' the sorts below put them in station order.
            matrizCurva = New Object(stations.Count, 10) {}
            matrizEspiralCurvaEspiral = New Object(stations.Count, 10) {}

            linhaAZM = 0
            linhaCurva = 0
            linhaSCS = 0

            Dim i, j, m As Integer
            Dim alignEnts As AeccAlignmentEntities
            Dim alignEnt As AeccAlignmentEntity
            alignEnts = oAlignment.Entities
            ' Only tangents, arcs and spiral-curve-spiral groups are recorded. Any other entity
            ' type, such as a lone spiral or a spiral-curve group, leaves no row here.
            For i = 0 To alignEnts.Count - 1
                alignEnt = alignEnts.Item(i)
                Select Case alignEnt.Type


                    Case AeccAlignmentEntityType.aeccAlignmentTangent
                        Dim oTangent As AeccAlignmentTangent
                        oTangent = alignEnts.Item(i)
                        matrizAzimute(linhaAZM, 0) = (oTangent.StartingStation)
                        matrizAzimute(linhaAZM, 1) = (oTangent.EndingStation)
                        ' The direction is stored already formatted as text, which is why the
                        ' report later calls Replace on it directly.
                        matrizAzimute(linhaAZM, 2) = FormatDirSettings2(oTangent.Direction)
                        matrizAzimute(linhaAZM, 3) = oTangent.PINorthing
                        matrizAzimute(linhaAZM, 4) = oTangent.PIEasting
                        linhaAZM = linhaAZM + 1

                    Case AeccAlignmentEntityType.aeccAlignmentArc
                        Dim oArc As AeccAlignmentArc
                        oArc = alignEnts.Item(i)

                        matrizCurva(linhaCurva, 0) = oArc.StartingStation
                        matrizCurva(linhaCurva, 1) = oArc.EndingStation
                        matrizCurva(linhaCurva, 2) = oArc.CenterNorthing
                        matrizCurva(linhaCurva, 3) = oArc.CenterEasting
                        linhaCurva = linhaCurva + 1

                    Case AeccAlignmentEntityType.aeccAlignmentSCSGroup
                        Dim oScsGroup As AeccAlignmentSCSGroup
                        oScsGroup = alignEnts.Item(i)

                        ' The group is stored through its inner arc, so column 0 is the arc's
                        ' start station. The spiral insertion below matches that against a row's
                        ' EC station.
                        matrizEspiralCurvaEspiral(linhaSCS, 0) = oScsGroup.Arc.StartingStation
                        matrizEspiralCurvaEspiral(linhaSCS, 1) = oScsGroup.Arc.EndingStation
                        matrizEspiralCurvaEspiral(linhaSCS, 2) = oScsGroup.Arc.CenterNorthing
                        matrizEspiralCurvaEspiral(linhaSCS, 3) = oScsGroup.Arc.CenterEasting
                        linhaSCS = linhaSCS + 1
                End Select
            Next
            ' The merge below takes rows in order from matrizAzimute and compares their start
            ' stations, so it relies on this sort having put the tangents in ascending station
            ' order.
            organizaAzimute()
            organizaCurva()
            organizaEspiralCurvaEspiral()
            organizaPIs()
            organizaPIsOK(oAlignment)

            '' Inserindo Pontos Notaveis junto ao Azimute
            matrizTodasEstruturas = New Object(stations.Count, 30) {}
            Dim achouFasePontosNotaveis, achouFaseAzimute As Boolean
            Dim g1, c, a As Integer
            achouFasePontosNotaveis = False
            achouFaseAzimute = False
            g1 = 0
            c = 0
            a = 0
            ' With at least one point row, the two lists are merged; with none, every tangent gets
            ' a row of its own in the Else branch. a is the next merged row, g1 the next tangent
            ' and c the next point row.
            If Not matrizPontosNotaveis(0, 0) Is Nothing Then

                ' Each pass places one row. A tangent that starts before the current point row
                ' shares a merged row with it when it ends exactly where that row starts (point
                ' columns 0 to 11, tangent columns 12 to 16); otherwise the tangent goes alone. A
                ' point row that starts no later than the tangent goes alone. Once one list runs
                ' out, the other's remaining rows go alone.
                While achouFasePontosNotaveis = False Or achouFaseAzimute = False
                    Dim nAz, nPn As Double
                    If achouFasePontosNotaveis = False And achouFaseAzimute = False Then
                        ' Stations are compared after rounding to four decimals through Format, so
                        ' values differing only past the fourth place count as equal. Example:
                        ' tangents 0-100, 250-400 and 500-600 with point rows 100-250 and 400-500
                        ' give merged rows [100-250 with 0-100], [400-500 with 250-400] and
                        ' [500-600 alone], so a ends at 3.
                        nAz = Format(CDbl(matrizAzimute(g1, 0)), "#0.0000")
                        nPn = Format(CDbl(matrizPontosNotaveis(c, 0)), "#0.0000")
                        If nAz < nPn Then
                            nAz = Format(CDbl(matrizAzimute(g1, 1)), "#0.0000")
                            nPn = Format(CDbl(matrizPontosNotaveis(c, 0)), "#0.0000")
                            If nAz = nPn Then
                                matrizTodasEstruturas(a, 0) = matrizPontosNotaveis(c, 0)
                                matrizTodasEstruturas(a, 1) = matrizPontosNotaveis(c, 1)
                                matrizTodasEstruturas(a, 2) = matrizPontosNotaveis(c, 2)
                                matrizTodasEstruturas(a, 3) = matrizPontosNotaveis(c, 3)
                                matrizTodasEstruturas(a, 4) = matrizPontosNotaveis(c, 4)
                                matrizTodasEstruturas(a, 5) = matrizPontosNotaveis(c, 5)
                                matrizTodasEstruturas(a, 6) = matrizPontosNotaveis(c, 6)
                                matrizTodasEstruturas(a, 7) = matrizPontosNotaveis(c, 7)
                                matrizTodasEstruturas(a, 8) = matrizPontosNotaveis(c, 8)
                                matrizTodasEstruturas(a, 9) = matrizPontosNotaveis(c, 9)
                                matrizTodasEstruturas(a, 10) = matrizPontosNotaveis(c, 10)
                                matrizTodasEstruturas(a, 11) = matrizPontosNotaveis(c, 11)

                                matrizTodasEstruturas(a, 12) = matrizAzimute(g1, 0)
                                matrizTodasEstruturas(a, 13) = matrizAzimute(g1, 1)
                                matrizTodasEstruturas(a, 14) = matrizAzimute(g1, 2)
                                matrizTodasEstruturas(a, 15) = matrizAzimute(g1, 3)
                                matrizTodasEstruturas(a, 16) = matrizAzimute(g1, 4)

                                g1 = g1 + 1
                                c = c + 1
                                a = a + 1
                            Else
                                matrizTodasEstruturas(a, 12) = matrizAzimute(g1, 0)
                                matrizTodasEstruturas(a, 13) = matrizAzimute(g1, 1)
                                matrizTodasEstruturas(a, 14) = matrizAzimute(g1, 2)
                                matrizTodasEstruturas(a, 15) = matrizAzimute(g1, 3)
                                matrizTodasEstruturas(a, 16) = matrizAzimute(g1, 4)

                                g1 = g1 + 1
                                a = a + 1
                            End If
                        Else

                            matrizTodasEstruturas(a, 0) = matrizPontosNotaveis(c, 0)
                            matrizTodasEstruturas(a, 1) = matrizPontosNotaveis(c, 1)
                            matrizTodasEstruturas(a, 2) = matrizPontosNotaveis(c, 2)
                            matrizTodasEstruturas(a, 3) = matrizPontosNotaveis(c, 3)
                            matrizTodasEstruturas(a, 4) = matrizPontosNotaveis(c, 4)
                            matrizTodasEstruturas(a, 5) = matrizPontosNotaveis(c, 5)
                            matrizTodasEstruturas(a, 6) = matrizPontosNotaveis(c, 6)
                            matrizTodasEstruturas(a, 7) = matrizPontosNotaveis(c, 7)
                            matrizTodasEstruturas(a, 8) = matrizPontosNotaveis(c, 8)
                            matrizTodasEstruturas(a, 9) = matrizPontosNotaveis(c, 9)
                            matrizTodasEstruturas(a, 10) = matrizPontosNotaveis(c, 10)
                            matrizTodasEstruturas(a, 11) = matrizPontosNotaveis(c, 11)

                            c = c + 1
                            a = a + 1
                        End If
                    End If
                    ' The exhaustion flags change only at the end of a pass, so at most one of the
                    ' three blocks places a row in any pass.
                    If achouFasePontosNotaveis = True And achouFaseAzimute = False Then
                        matrizTodasEstruturas(a, 12) = matrizAzimute(g1, 0)
                        matrizTodasEstruturas(a, 13) = matrizAzimute(g1, 1)
                        matrizTodasEstruturas(a, 14) = matrizAzimute(g1, 2)
                        matrizTodasEstruturas(a, 15) = matrizAzimute(g1, 3)
                        matrizTodasEstruturas(a, 16) = matrizAzimute(g1, 4)

                        g1 = g1 + 1
                        a = a + 1

                    End If

                    If achouFasePontosNotaveis = False And achouFaseAzimute = True Then

                        matrizTodasEstruturas(a, 0) = matrizPontosNotaveis(c, 0)
                        matrizTodasEstruturas(a, 1) = matrizPontosNotaveis(c, 1)
                        matrizTodasEstruturas(a, 2) = matrizPontosNotaveis(c, 2)
                        matrizTodasEstruturas(a, 3) = matrizPontosNotaveis(c, 3)
                        matrizTodasEstruturas(a, 4) = matrizPontosNotaveis(c, 4)
                        matrizTodasEstruturas(a, 5) = matrizPontosNotaveis(c, 5)
                        matrizTodasEstruturas(a, 6) = matrizPontosNotaveis(c, 6)
                        matrizTodasEstruturas(a, 7) = matrizPontosNotaveis(c, 7)
                        matrizTodasEstruturas(a, 8) = matrizPontosNotaveis(c, 8)
                        matrizTodasEstruturas(a, 9) = matrizPontosNotaveis(c, 9)
                        matrizTodasEstruturas(a, 10) = matrizPontosNotaveis(c, 10)
                        matrizTodasEstruturas(a, 11) = matrizPontosNotaveis(c, 11)

                        c = c + 1
                        a = a + 1

                    End If
                    If g1 = linhaAZM Then
                        achouFaseAzimute = True
                    End If

                    If c = linhaPontosNotaveis Then
                        achouFasePontosNotaveis = True
                    End If

                End While
            Else


                ' Without point rows, each tangent becomes a merged row holding only columns 12 to
                ' 16.
                While Not achouFaseAzimute

                    matrizTodasEstruturas(a, 12) = matrizAzimute(g1, 0)
                    matrizTodasEstruturas(a, 13) = matrizAzimute(g1, 1)
                    matrizTodasEstruturas(a, 14) = matrizAzimute(g1, 2)
                    matrizTodasEstruturas(a, 15) = matrizAzimute(g1, 3)
                    matrizTodasEstruturas(a, 16) = matrizAzimute(g1, 4)

                    g1 = g1 + 1
                    a = a + 1

                    If g1 = linhaAZM Then
                        achouFaseAzimute = True
                    End If

                End While
            End If
            ' linhaFinal now counts merged rows; the report loop below runs over that many.
            linhaFinal = a
            '' Inserindo Curvas
            If Not matrizCurva(0, 0) Is Nothing Then
                ' Each arc is matched to merged rows by station at four decimals. A row with an EC
                ' is matched on its EC station (column 6), any other row on its start (column 0).
                ' A match copies the arc's start, end and center into columns 17 to 20. Every
                ' matching row gets the arc, and when several arcs match one row, the last one
                ' wins.
                For n = 0 To linhaCurva - 1
                    For c = 0 To a - 1
                        Dim atStation1, atStation2 As Double
                        atStation1 = 0
                        atStation2 = 0

                        If matrizTodasEstruturas(c, 6) Is Nothing Then
                            atStation1 = Format(CDbl(matrizCurva(n, 0)), "#0.0000")
                            If Not matrizTodasEstruturas(c, 0) Is Nothing Then
                                atStation2 = Format(CDbl(matrizTodasEstruturas(c, 0)), "#0.0000")
                            End If
                            If atStation1 = atStation2 Then
                                matrizTodasEstruturas(c, 17) = matrizCurva(n, 0)
                                matrizTodasEstruturas(c, 18) = matrizCurva(n, 1)
                                matrizTodasEstruturas(c, 19) = matrizCurva(n, 2)
                                matrizTodasEstruturas(c, 20) = matrizCurva(n, 3)
                            End If

                        Else
                            atStation1 = Format(CDbl(matrizCurva(n, 0)), "#0.0000")
                            If Not matrizTodasEstruturas(c, 6) Is Nothing Then
                                atStation2 = Format(CDbl(matrizTodasEstruturas(c, 6)), "#0.0000")
                            End If
                            If atStation1 = atStation2 Then
                                matrizTodasEstruturas(c, 17) = matrizCurva(n, 0)
                                matrizTodasEstruturas(c, 18) = matrizCurva(n, 1)
                                matrizTodasEstruturas(c, 19) = matrizCurva(n, 2)
                                matrizTodasEstruturas(c, 20) = matrizCurva(n, 3)
                            End If
                        End If

                    Next


                Next

            End If


            '' Inserindo Espirais
            If Not matrizEspiralCurvaEspiral(0, 0) Is Nothing Then
                ' Spiral-curve-spiral groups use the same matching, so their inner arc lands in
                ' columns 17 to 20 of the row whose column 6 equals the arc's start.
                For n = 0 To linhaSCS - 1
                    For c = 0 To a - 1
                        Dim atStation1, atStation2 As Double
                        atStation1 = 0
                        atStation2 = 0

                        If matrizTodasEstruturas(c, 6) Is Nothing Then
                            atStation1 = Format(CDbl(matrizEspiralCurvaEspiral(n, 0)), "#0.0000")
                            If Not matrizTodasEstruturas(c, 0) Is Nothing Then
                                atStation2 = Format(CDbl(matrizTodasEstruturas(c, 0)), "#0.0000")
                            End If
                            If atStation1 = atStation2 Then
                                matrizTodasEstruturas(c, 17) = matrizEspiralCurvaEspiral(n, 0)
                                matrizTodasEstruturas(c, 18) = matrizEspiralCurvaEspiral(n, 1)
                                matrizTodasEstruturas(c, 19) = matrizEspiralCurvaEspiral(n, 2)
                                matrizTodasEstruturas(c, 20) = matrizEspiralCurvaEspiral(n, 3)
                            End If

                        Else
                            atStation1 = Format(CDbl(matrizEspiralCurvaEspiral(n, 0)), "#0.0000")
                            If Not matrizTodasEstruturas(c, 6) Is Nothing Then
                                atStation2 = Format(CDbl(matrizTodasEstruturas(c, 6)), "#0.0000")
                            End If
                            If atStation1 = atStation2 Then
                                matrizTodasEstruturas(c, 17) = matrizEspiralCurvaEspiral(n, 0)
                                matrizTodasEstruturas(c, 18) = matrizEspiralCurvaEspiral(n, 1)
                                matrizTodasEstruturas(c, 19) = matrizEspiralCurvaEspiral(n, 2)
                                matrizTodasEstruturas(c, 20) = matrizEspiralCurvaEspiral(n, 3)
                            End If
                        End If

                    Next


                Next

            End If

            Dim eStaValInesp As String
            eStaValInesp = Val(matrizTodasEstruturas(c, 0))

            Dim nPIsElo As Integer

            nPIsElo = a - 1

            For m = 0 To linhaPIsOK - 1
                If (Not matrizTodasEstruturas(c, 6) Is Nothing Or Not matrizTodasEstruturas(c, 9) Is Nothing) And matrizPIsOK(m, 3) = "PI" And (Val(matrizPIsOK(m, 0)) >= Val(matrizTodasEstruturas(c, 6)) And matrizPIsOK(m, 0) <= matrizTodasEstruturas(c, 9)) Then
                    matrizTodasEstruturas(c, 15) = matrizPIsOK(m, 1)
                    matrizTodasEstruturas(c, 16) = matrizPIsOK(m, 2)
                ElseIf matrizTodasEstruturas(c, 6) Is Nothing And matrizTodasEstruturas(c, 9) Is Nothing And matrizPIsOK(m, 3) = "CPI" And (Val(matrizPIsOK(m, 0)) >= Val(matrizTodasEstruturas(c, 0)) And Val(matrizPIsOK(m, 0)) <= Val(matrizTodasEstruturas(c, 3))) Then
                    matrizTodasEstruturas(c, 15) = matrizPIsOK(m, 1)
                    matrizTodasEstruturas(c, 16) = matrizPIsOK(m, 2)
                End If
            Next
            ' Rows still lacking PI coordinates in columns 15 and 16 take the first match in
            ' station order. A row with an EC or CE takes a PI-labelled point lying between its EC
            ' and CE stations. A row with neither takes a CPI point between its start and end
            ' stations. Rows that already hold a tangent's PI keep it.
            For g1 = 0 To linhaFinal - 1
                For m = 0 To linhaPIsOK - 1
                    If (Not matrizTodasEstruturas(g1, 6) Is Nothing Or Not matrizTodasEstruturas(g1, 9) Is Nothing) And matrizPIsOK(m, 3) = "PI" And (Val(matrizPIsOK(m, 0)) >= Val(matrizTodasEstruturas(g1, 6)) And matrizPIsOK(m, 0) <= matrizTodasEstruturas(g1, 9)) And matrizTodasEstruturas(g1, 15) Is Nothing And matrizTodasEstruturas(g1, 16) Is Nothing Then
                        matrizTodasEstruturas(g1, 15) = matrizPIsOK(m, 1)
                        matrizTodasEstruturas(g1, 16) = matrizPIsOK(m, 2)
                    ElseIf matrizTodasEstruturas(g1, 6) Is Nothing And matrizTodasEstruturas(g1, 9) Is Nothing And matrizPIsOK(m, 3) = "CPI" And (Val(matrizPIsOK(m, 0)) >= Val(matrizTodasEstruturas(g1, 0)) And Val(matrizPIsOK(m, 0)) <= Val(matrizTodasEstruturas(g1, 3))) And matrizTodasEstruturas(g1, 15) Is Nothing And matrizTodasEstruturas(g1, 16) Is Nothing Then
                        matrizTodasEstruturas(g1, 15) = matrizPIsOK(m, 1)
                        matrizTodasEstruturas(g1, 16) = matrizPIsOK(m, 2)
                    End If
                Next

            Next

            'Organizando a Matriz Dados Finais

            ReDim dadosfinais(2 * linhaFinal + 3, 30)
            ' Two rows per merged row, plus two for INÍCIO and two for FIM. With linhaFinal 3 the
            ' table has rows 0 to 9: header 0-1, entries 2-7 and FIM 8-9.
            ReDim dadosfinaisRowSpan(2 * linhaFinal + 3, 30)

            'Verificando e preenchendo o caso de circular e Perimetral, Final e Inicial.

            Dim cont As Integer
            Dim staPonto As String
            ' cont numbers the body entries from 1, and linha is the next Y row to write.
            cont = 1
            linha = 0
            ' estacaLinha and estacaArco start unequal, so the INÍCIO branch is taken unless the
            ' first row starts at the alignment start and its arc starts there too, compared at
            ' five decimals.
            Dim estacaLinha, estacaArco As Double
            estacaLinha = 1.0
            estacaArco = 2.0
            'Início da matrizes dados finais
            If Not matrizTodasEstruturas(0, 0) Is Nothing And matrizTodasEstruturas(0, 0) = inicioAlinhamentoEstaca Then
                estacaLinha = FormatNumber(matrizTodasEstruturas(0, 0), 5)
                estacaArco = FormatNumber(matrizTodasEstruturas(0, 17), 5)
                dadosfinais(0, 3) = ""
            End If

            If Not estacaLinha = estacaArco Then
INICIO:
                dadosfinais(0, 0) = "INÍCIO"
                ' Column 0 and each station cell get a span of 2, so one label covers both the Y
                ' and the X row of an entry.
                dadosfinaisRowSpan(0, 0) = 2
                dadosfinais(0, 1) = "Y"
                dadosfinais(1, 1) = "X"
                ' When the first recorded point differs from the first row's PI, the
                ' header stands alone at that point and the loop below starts from merged row 0.
                ' Otherwise the header is built from merged row 0 itself.
                If Not (Val(ptsC3D(0, 1)) = Val(matrizTodasEstruturas(0, 15)) And Val(ptsC3D(0, 2)) = Val(matrizTodasEstruturas(0, 16))) Then
                    ' The standalone header shows the first Begin point, the first merged row's
                    ' azimuth in the X row and the Begin station; its other cells are left blank.
                    dadosfinais(0, 2) = CDbl(ptsC3D(0, 1))
                    dadosfinais(1, 2) = CDbl(ptsC3D(0, 2))
                    dadosfinais(0, 3) = ""
                    If matrizTodasEstruturas(0, 14) Is Nothing Then
                        dadosfinais(1, 3) = ""
                    Else
                        dadosfinais(1, 3) = matrizTodasEstruturas(0, 14).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara)
                    End If
                    dadosfinaisRowSpan(1, 3) = 2
                    dadosfinais(0, 4) = ""
                    dadosfinais(1, 4) = ""
                    dadosfinais(0, 5) = ""
                    dadosfinais(1, 5) = ""
                    dadosfinais(0, 6) = ""
                    dadosfinais(1, 6) = ""

                    dadosfinais(0, 7) = ""
                    dadosfinais(1, 7) = ""

                    dadosfinais(0, 8) = ""
                    dadosfinais(1, 8) = ""
                    ' Station texts are formatted by formataEstacaExibeAlinhHorizontal, and every
                    ' occurrence of DLLC3DDLLCommands.rplDe is then replaced with rplPara. Every
                    ' station and azimuth text in this table gets the same treatment.
                    dadosfinais(0, 9) = formataEstacaExibeAlinhHorizontal(oAlignment, Val(ptsC3D(0, 0))).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara)
                    dadosfinaisRowSpan(0, 9) = 2
                    dadosfinais(0, 10) = ""
                    dadosfinaisRowSpan(0, 10) = 2
                    dadosfinais(0, 11) = ""
                    dadosfinaisRowSpan(0, 11) = 2
                    dadosfinais(0, 12) = ""
                    dadosfinaisRowSpan(0, 12) = 2

                    ' The body is driven by three cursors into matrizTodasEstruturas: linhaAZM for
                    ' the azimuth, i for the curve center and j for the points. Row 0's azimuth
                    ' has already been shown here, so linhaAZM starts at 1 while i and j start at
                    ' 0.
                    linhaAZM = 1
                    i = 0
                    j = 0
                Else
                    ' The combined header takes its columns from merged row 0: PI, curve center,
                    ' start, EC, CE and end points, and their station texts. The azimuth cell is
                    ' left blank.
                    dadosfinais(0, 2) = CDbl(matrizTodasEstruturas(0, 15))
                    dadosfinais(1, 2) = CDbl(matrizTodasEstruturas(0, 16))
                    dadosfinais(0, 3) = ""
                    dadosfinais(1, 3) = ""
                    dadosfinaisRowSpan(1, 3) = 2
                    dadosfinais(0, 4) = CDbl(matrizTodasEstruturas(0, 19))
                    dadosfinais(1, 4) = CDbl(matrizTodasEstruturas(0, 20))

                    dadosfinais(0, 5) = CDbl(matrizTodasEstruturas(0, 1)) 'Estaca Plana Successiva
                    dadosfinais(1, 5) = CDbl(matrizTodasEstruturas(0, 2))
                    If Not matrizTodasEstruturas(0, 6) Is Nothing Then

                        dadosfinais(0, 6) = CDbl(matrizTodasEstruturas(0, 7)) 'Estaca circular inicio
                        dadosfinais(1, 6) = CDbl(matrizTodasEstruturas(0, 8))
                        dadosfinais(0, 7) = CDbl(matrizTodasEstruturas(0, 10)) 'Estaca circular final
                        dadosfinais(1, 7) = CDbl(matrizTodasEstruturas(0, 11))
                    Else
                        dadosfinais(0, 6) = ""
                        dadosfinais(1, 6) = ""

                        dadosfinais(0, 7) = ""
                        dadosfinais(1, 7) = ""

                    End If

                    dadosfinais(0, 8) = CDbl(matrizTodasEstruturas(0, 4))
                    dadosfinais(1, 8) = CDbl(matrizTodasEstruturas(0, 5))
                    dadosfinais(0, 9) = formataEstacaExibeAlinhHorizontal(oAlignment, Val(matrizTodasEstruturas(0, 0))).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara)
                    dadosfinaisRowSpan(0, 9) = 2
                    ' EC and CE station texts are written when the row has no EC or has a CE, and
                    ' each falls back to an empty cell. A row with an EC but no CE gets both cells
                    ' empty.
                    If matrizTodasEstruturas(0, 6) Is Nothing Or Not (matrizTodasEstruturas(0, 9) Is Nothing) Then
                        If Not matrizTodasEstruturas(0, 6) Is Nothing Then
                            dadosfinais(0, 10) = formataEstacaExibeAlinhHorizontal(oAlignment, Val(matrizTodasEstruturas(0, 6))).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara)
                            dadosfinaisRowSpan(0, 10) = 2
                        Else
                            dadosfinais(0, 10) = ""
                            dadosfinaisRowSpan(0, 10) = 2
                        End If
                        If Not matrizTodasEstruturas(0, 9) Is Nothing Then
                            dadosfinais(0, 11) = formataEstacaExibeAlinhHorizontal(oAlignment, Val(matrizTodasEstruturas(0, 9))).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara)
                            dadosfinaisRowSpan(0, 11) = 2
                        Else
                            dadosfinais(0, 11) = ""
                            dadosfinaisRowSpan(0, 11) = 2
                        End If
                    Else
                        dadosfinais(0, 10) = ""
                        dadosfinaisRowSpan(0, 10) = 2
                        dadosfinais(0, 11) = ""
                        dadosfinaisRowSpan(0, 11) = 2
                    End If

                    dadosfinais(0, 12) = formataEstacaExibeAlinhHorizontal(oAlignment, Val(matrizTodasEstruturas(0, 3))).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara)
                    dadosfinaisRowSpan(0, 12) = 2

                    ' The header has used all of row 0 except its azimuth, so points and centers
                    ' continue from row 1 while the azimuth cursor stays at 0.
                    i = 1
                    j = 1
                    linhaAZM = 0

                End If
                ' The body starts below the two header rows.
                linha = 2
            Else
                ' Jumps into the INICIO block, so the header is written on both paths. The
                ' condition above only decides what estacaLinha and estacaArco held.
                GoTo INICIO
            End If
            ' Each merged row produces one Y/X pair numbered by cont. The PI comes from row f, the
            ' azimuth from linhaAZM, the center from i and the points from j. Each cursor moves by
            ' one per pass, so the starting cursors the header chose set the offsets between them.
            For f = 0 To linhaFinal - 1
                dadosfinais(linha, 0) = cont
                dadosfinaisRowSpan(linha, 0) = 2
                cont = cont + 1
                dadosfinais(linha, 1) = "Y"
                dadosfinais(linha + 1, 1) = "X"

                dadosfinais(linha, 2) = CDbl(matrizTodasEstruturas(f, 15))
                dadosfinais(linha + 1, 2) = CDbl(matrizTodasEstruturas(f, 16))

                ' The azimuth goes in the X row with a span of 2, so it covers this entry's X row
                ' and the next entry's Y row and sits between two PIs in the table.
                If Not matrizTodasEstruturas(linhaAZM, 14) Is Nothing Then
                    staPonto = dadosfinais(linha, 3)
                    dadosfinais(linha + 1, 3) = matrizTodasEstruturas(linhaAZM, 14).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara)
                    dadosfinaisRowSpan(linha + 1, 3) = 2
                    linhaAZM = linhaAZM + 1
                Else
                    dadosfinais(linha + 1, 3) = "" 'Azimute
                    dadosfinaisRowSpan(linha + 1, 3) = 2
                    linhaAZM = linhaAZM + 1
                End If

                ' The curve center comes from columns 19 and 20 of row i, with blanks when no arc
                ' was matched to that row.
                If Not matrizTodasEstruturas(i, 19) Is Nothing Then
                    dadosfinais(linha, 4) = CDbl(matrizTodasEstruturas(i, 19)) 'Dist. do RO
                    dadosfinais(linha + 1, 4) = CDbl(matrizTodasEstruturas(i, 20))
                    i = i + 1
                Else
                    dadosfinais(linha, 4) = "" 'Dist. do RO
                    dadosfinais(linha + 1, 4) = ""
                    i = i + 1
                End If

                ' A row with a start point fills its start and end coordinates and stations. For a
                ' row with an EC or CE, a missing junction station is shown as "." rather than
                ' left blank.
                If Not matrizTodasEstruturas(j, 0) Is Nothing Then
                    dadosfinais(linha, 5) = CDbl(matrizTodasEstruturas(j, 1))
                    dadosfinais(linha + 1, 5) = CDbl(matrizTodasEstruturas(j, 2))

                    dadosfinais(linha, 9) = formataEstacaExibeAlinhHorizontal(oAlignment, Val(matrizTodasEstruturas(j, 0))).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara)
                    dadosfinaisRowSpan(linha, 9) = 2
                    If Not (matrizTodasEstruturas(j, 6) Is Nothing) Or Not (matrizTodasEstruturas(j, 9) Is Nothing) Then
                        dadosfinais(linha, 5) = CDbl(matrizTodasEstruturas(j, 2))
                        dadosfinais(linha + 1, 5) = CDbl(matrizTodasEstruturas(j, 1))
                        dadosfinais(linha, 6) = CDbl(matrizTodasEstruturas(j, 7))
                        dadosfinais(linha + 1, 6) = CDbl(matrizTodasEstruturas(j, 8))
                        If Not matrizTodasEstruturas(j, 6) Is Nothing Then
                            dadosfinais(linha, 10) = formataEstacaExibeAlinhHorizontal(oAlignment, Val(matrizTodasEstruturas(j, 6))).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara)
                            dadosfinaisRowSpan(linha, 10) = 2
                        Else
                            dadosfinais(linha, 10) = "."
                            dadosfinaisRowSpan(linha, 10) = 2

                        End If
                        dadosfinais(linha, 7) = CDbl(matrizTodasEstruturas(j, 10))
                        dadosfinais(linha + 1, 7) = CDbl(matrizTodasEstruturas(j, 11))
                        If Not matrizTodasEstruturas(j, 9) Is Nothing Then
                            dadosfinais(linha, 11) = formataEstacaExibeAlinhHorizontal(oAlignment, Val(matrizTodasEstruturas(j, 9))).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara)
                            dadosfinaisRowSpan(linha, 11) = 2
                        Else
                            dadosfinais(linha, 11) = "."
                            dadosfinaisRowSpan(linha, 11) = 2

                        End If
                    Else
                        dadosfinais(linha, 6) = "" 'Y
                        dadosfinais(linha + 1, 6) = ""
                        dadosfinais(linha, 10) = ""
                        dadosfinaisRowSpan(linha, 10) = 2

                        dadosfinais(linha, 7) = ""
                        dadosfinais(linha + 1, 7) = ""

                        dadosfinais(linha, 11) = ""
                        dadosfinaisRowSpan(linha, 11) = 2
                    End If
                    dadosfinais(linha, 8) = CDbl(matrizTodasEstruturas(j, 4))
                    dadosfinais(linha + 1, 8) = CDbl(matrizTodasEstruturas(j, 5))

                    dadosfinais(linha, 12) = formataEstacaExibeAlinhHorizontal(oAlignment, Val(matrizTodasEstruturas(j, 3))).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara)

                    dadosfinaisRowSpan(linha, 12) = 2
                    j = j + 1
                Else
                    dadosfinais(linha, 4) = "" 'Dist. do RO
                    dadosfinais(linha + 1, 4) = ""

                    dadosfinais(linha, 5) = "" 'Estaca Plana Successiva
                    dadosfinais(linha + 1, 5) = ""
                    ' A row with neither start nor end holds a lone tangent, so its station cell
                    ' shows that tangent's end station from column 13.
                    If matrizTodasEstruturas(j, 0) Is Nothing And matrizTodasEstruturas(j, 3) Is Nothing Then
                        dadosfinais(linha, 9) = formataEstacaExibeAlinhHorizontal(oAlignment, Val(matrizTodasEstruturas(j, 13))).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara)
                        dadosfinaisRowSpan(linha, 9) = 2
                    End If

                    dadosfinais(linha, 6) = "" 'Y
                    dadosfinais(linha + 1, 6) = ""
                    dadosfinais(linha, 10) = ""
                    dadosfinaisRowSpan(linha, 10) = 2
                    dadosfinais(linha, 7) = ""
                    dadosfinais(linha + 1, 7) = ""

                    dadosfinais(linha, 11) = ""
                    dadosfinaisRowSpan(linha, 11) = 2
                    dadosfinais(linha, 8) = ""
                    dadosfinais(linha + 1, 8) = ""

                    dadosfinais(linha, 12) = ""
                    dadosfinaisRowSpan(linha, 12) = 2

                    j = j + 1
                End If
                linha = linha + 2 'contador
            Next

            'Fim da matriz dados finais
            estacaLinha = 0
            ' estacaLinha and estacaArco now hold the last row's end station and arc end at six
            ' decimals, with 0 meaning either is missing. A real station of exactly 0 would be read
            ' as missing.
            estacaArco = 0
            If Not matrizTodasEstruturas(linhaFinal - 1, 3) Is Nothing And Not matrizTodasEstruturas(linhaFinal - 1, 18) Is Nothing Then
                estacaLinha = FormatNumber(CDbl(matrizTodasEstruturas(linhaFinal - 1, 3)), 6)
                estacaArco = FormatNumber(CDbl(matrizTodasEstruturas(linhaFinal - 1, 18)), 6)
            End If
            ' When the last row's end differs from its arc's end, the last body entry itself is
            ' relabelled FIM and its azimuth cell is cleared. Where an end station cell was
            ' written, it is replaced with the alignment end station.
            If Not estacaLinha = estacaArco And Not estacaLinha = 0 And Not estacaArco = 0 Then
                dadosfinais(linha - 2, 0) = "FIM"
                dadosfinaisRowSpan(linha - 2, 0) = 2
                dadosfinais(linha - 1, 3) = ""
                If dadosfinaisRowSpan(linha - 2, 12) = 2 Then
                    dadosfinais(linha - 2, 12) = formataEstacaExibeAlinhHorizontal(oAlignment, Val(fimAlinhamentoEstaca)).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara)
                    dadosfinaisRowSpan(linha - 2, 12) = 2
                End If
            End If
            ' When the last row ends where its arc ends, a separate FIM entry with the last End
            ' point's coordinates and station is appended after the body. When both values are 0,
            ' the cursor first steps back two rows, so the FIM entry replaces the last body entry.
            ' If exactly one of them is 0, neither branch runs and no FIM is written.
            If (estacaLinha = estacaArco And Not estacaLinha = 0 And Not estacaArco = 0) Or (estacaLinha = estacaArco And estacaLinha = 0 And estacaArco = 0) Then
                If estacaLinha = estacaArco And estacaLinha = 0 And estacaArco = 0 Then
                    linha = linha - 2
                Else
                    dadosfinais(linha, 3) = ""
                End If
                dadosfinais(linha, 0) = "FIM"
                dadosfinaisRowSpan(linha, 0) = 2
                dadosfinais(linha, 1) = "Y"
                dadosfinais(linha + 1, 1) = "X"
                dadosfinais(linha, 2) = ptsC3D2(0, 1)
                dadosfinais(linha + 1, 2) = ptsC3D2(0, 2)
                dadosfinais(linha + 1, 3) = ""
                ' The X row's azimuth cell spans one row, so it does not extend past the FIM
                ' entry.
                dadosfinaisRowSpan(linha + 1, 3) = 1
                dadosfinais(linha, 4) = ""
                dadosfinais(linha + 1, 4) = ""
                dadosfinais(linha + 1, 5) = ""
                dadosfinais(linha, 6) = ""
                dadosfinais(linha + 1, 6) = ""
                dadosfinais(linha, 7) = ""
                dadosfinais(linha + 1, 7) = ""
                dadosfinais(linha, 8) = ""
                dadosfinais(linha + 1, 8) = ""
                dadosfinais(linha, 9) = ""
                dadosfinaisRowSpan(linha, 9) = 2
                dadosfinais(linha, 10) = ""
                dadosfinaisRowSpan(linha, 10) = 2
                dadosfinais(linha, 11) = ""
                dadosfinaisRowSpan(linha, 11) = 2
                dadosfinais(linha, 12) = formataEstacaExibeAlinhHorizontal(oAlignment, Val(ptsC3D2(0, 0))).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara)
                dadosfinaisRowSpan(linha, 12) = 2
                linha = linha + 2
            End If
            ' linhaFinal becomes the number of dadosfinais rows in use. Example with 3 merged
            ' rows, where the body leaves linha at 8: an appended FIM gives 10, while a replacing
            ' FIM or the relabel-only case gives 8.
            linhaFinal = linha
            Return retval
        End Function
        ''' <summary>
        ''' Fills listaDados with one ViaPermanente per alignment entity and resets
        ''' matrizPontosNotaveis, matrizPontosExtras, matrizTeste and matrizFinalPE, then fills
        ''' matrizFinalPE with one row per curve. Always returns True.
        ''' </summary>
        Public Function ExtractDataPontosNotaveisAlinhHorizontalComplementar(ByVal oAlignment As AeccAlignment,
                                                ByVal stationStart As Double,
                                                ByVal stationEnd As Double) As Boolean
            Dim retval As Boolean
            Dim oStationData As Object() = New Object(4) {}
            Dim oAlignStation As AeccAlignmentStation
            Dim stations As AeccAlignmentStations
            Dim oSettings As AeccSettingsStation
            stations = oAlignment.GetStations(AeccStationType.aeccAll)
            oSettings = DLLC3DDLLCommands.g_oAeccDb.Settings.AlignmentSettings.AmbientSettings.StationSettings
            ReDim g_oAlignDataArr2(stations.Count)
            Dim nIndex As Integer = 0
            Dim dNorthing As Double = 0
            Dim dEasting As Double = 0
            Dim dStation As Double = 0
            matrizPontosNotaveis = New Object(stations.Count, 30) {}
            linhaPontosNotaveis = 0

            If matrizPontosNotaveis(0, 0) = Nothing And matrizPontosNotaveis(0, 3) <> Nothing And inicioAlinhamentoEstaca <= matrizPontosNotaveis(0, 3) Then
                matrizPontosNotaveis(0, 0) = inicioAlinhamentoEstaca
                matrizPontosNotaveis(0, 1) = inicioAlinhamentoNorte
                matrizPontosNotaveis(0, 2) = inicioAlinhamentoEste
            End If
            If matrizPontosNotaveis(linhaPontosNotaveis, 3) = Nothing And matrizPontosNotaveis(linhaPontosNotaveis, 0) <> Nothing And fimAlinhamentoEstaca >= matrizPontosNotaveis(linhaPontosNotaveis, 0) Then
                matrizPontosNotaveis(linhaPontosNotaveis, 3) = fimAlinhamentoEstaca
                matrizPontosNotaveis(linhaPontosNotaveis, 4) = fimAlinhamentoNorte
                matrizPontosNotaveis(linhaPontosNotaveis, 5) = fimAlinhamentoEste
                linhaPontosNotaveis = linhaPontosNotaveis + 1
            End If

            'Matriz de Coordenadas
            matrizPontosExtras = New Object(stations.Count, 30) {}
            matrizTeste = New Object(stations.Count, 15) {}

            linhaPontosExtras = 0

            ' listaDados is cleared first, so repeated calls do not accumulate records.
            listaDados.Clear()
            Dim i As Integer
            Dim alignEnts As AeccAlignmentEntities
            Dim alignEnt As AeccAlignmentEntity
            alignEnts = oAlignment.Entities
            For i = 0 To alignEnts.Count - 1
                ' Every field is reset before the entity type is known. An entity type not handled
                ' below still adds a record, with an empty tipoElemento and zero values.
                Dim via As New ViaPermanente
                via.tipoElemento = ""
                via.estaca = 0.0
                via.d = 0.0
                via.azimuteT = 0.0
                via.estacaInicial = 0.0
                via.estacaFinal = 0.0
                via.tipo = ""
                via.lc = 0.0
                via.lx = 0.0
                via.yc = 0.0
                via.p = 0.0
                via.a = 0.0
                via.azimuteInicial = 0.0
                via.azimuteFinal = 0.0
                via.sc = 0.0
                via.lr = 0.0
                via.s = 0.0
                via.r = 0.0
                via.dc = 0.0
                via.tc = 0.0
                via.ac = 0.0
                via.norteInicial = 0.0
                via.norteFinal = 0.0
                via.esteInicial = 0.0
                via.esteFinal = 0.0

                via.circInicialNorteInicial = 0.0
                via.circInicialNorteFinal = 0.0
                via.circInicialEsteInicial = 0.0
                via.circInicialEsteFinal = 0.0

                via.circFinalNorteInicial = 0.0
                via.circFinalNorteFinal = 0.0
                via.circFinalEsteInicial = 0.0
                via.circFinalEsteFinal = 0.0

                via.centroEspiralNorte = 0.0
                via.centroEspiralEste = 0.0


                alignEnt = alignEnts.Item(i)
                Select Case alignEnt.Type
                    Case AeccAlignmentEntityType.aeccAlignmentTangent
                        Dim oTangent As AeccAlignmentTangent
                        oTangent = alignEnts.Item(i)
                        via.tipoElemento = "TANGENTE"
                        via.d = oTangent.Length
                        via.azimuteT = oTangent.Direction
                        via.estacaInicial = oTangent.StartingStation
                        via.estacaFinal = oTangent.EndingStation
                        via.estaca = oTangent.StartingStation
                        via.esteInicial = oTangent.StartEasting
                        via.esteFinal = oTangent.EndEasting
                        via.norteInicial = oTangent.StartNorthing
                        via.norteFinal = oTangent.EndNorthing
                        ' tipo holds the entity's Type enumeration as text, while tipoElemento
                        ' holds the label that the curve loop below filters on.
                        via.tipo = oTangent.Type.ToString

                    Case AeccAlignmentEntityType.aeccAlignmentArc
                        Dim oArc As AeccAlignmentArc
                        oArc = alignEnts.Item(i)
                        via.tipoElemento = "CURVA CIRCULAR"

                        via.r = oArc.Radius
                        via.dc = oArc.Length
                        via.tc = oArc.ExternalTangent
                        via.azimuteInicial = oArc.StartDirection
                        via.azimuteFinal = oArc.EndDirection
                        via.ac = oArc.Delta
                        via.estacaInicial = oArc.StartingStation
                        via.estacaFinal = oArc.EndingStation
                        via.norteInicial = oArc.StartNorthing
                        via.norteFinal = oArc.EndNorthing
                        via.esteInicial = oArc.StartEasting
                        via.esteFinal = oArc.EndEasting
                        via.tipo = oArc.Type.ToString
                        via.circInicialNorteInicial = oArc.CenterNorthing
                        ' For arcs, the circInicial fields ending in Inicial take the center and
                        ' those ending in Final take the PI.
                        via.circInicialNorteFinal = oArc.PINorthing
                        via.circInicialEsteInicial = oArc.CenterEasting
                        via.circInicialEsteFinal = oArc.PIEasting

                    Case AeccAlignmentEntityType.aeccAlignmentSpiral
                        Dim oSpiral As AeccAlignmentSpiral
                        oSpiral = alignEnts.Item(i)
                        via.tipoElemento = "ESPIRAL"
                        via.estaca = oSpiral.StartingStation
                        via.estacaInicial = oSpiral.StartingStation
                        via.estacaFinal = oSpiral.EndingStation
                        via.norteInicial = oSpiral.StartNorthing
                        via.norteFinal = oSpiral.EndNorthing
                        via.esteInicial = oSpiral.StartEasting
                        via.esteFinal = oSpiral.EndEasting
                        via.centroEspiralNorte = oSpiral.SPINorthing
                        via.centroEspiralEste = oSpiral.SPIEasting
                        via.lc = oSpiral.Length
                        ' Quantities that are not taken from the entity are set to -1000000000.0
                        ' rather than left at 0.
                        via.lx = -1000000000.0
                        via.yc = -1000000000.0
                        via.p = -1000000000.0
                        via.a = oSpiral.A
                        via.azimuteInicial = oSpiral.StartDirection
                        via.azimuteFinal = oSpiral.EndDirection
                        via.sc = oSpiral.Delta
                        via.lr = -1000000000.0
                        via.s = -1000000000.0
                        via.tipo = oSpiral.Type.ToString
                    Case AeccAlignmentEntityType.aeccAlignmentSCSGroup
                        Dim oScsGroup As AeccAlignmentSCSGroup
                        oScsGroup = alignEnts.Item(i)
                        via.tipoElemento = "ESPIRAL"
                        via.estaca = oScsGroup.StartingStation
                        via.estacaInicial = oScsGroup.StartingStation
                        via.estacaFinal = oScsGroup.EndingStation
                        ' A spiral-curve-spiral group takes radius, arc length, external tangent,
                        ' directions and delta from its inner arc. Because it sets r, it reaches
                        ' the per-curve table, unlike single spirals and spiral-curve or
                        ' curve-spiral groups, which leave r at 0.
                        via.r = oScsGroup.Arc.Radius
                        via.dc = oScsGroup.Arc.Length
                        via.tc = oScsGroup.Arc.ExternalTangent
                        via.azimuteInicial = oScsGroup.Arc.StartDirection
                        via.azimuteFinal = oScsGroup.Arc.EndDirection
                        via.ac = oScsGroup.Arc.Delta
                        ' The circInicial pair runs from the group start to the arc start, and the
                        ' circFinal pair from the arc end to the group end.
                        via.circInicialNorteInicial = oScsGroup.StartNorthing
                        via.circInicialNorteFinal = oScsGroup.Arc.StartNorthing
                        via.circInicialEsteInicial = oScsGroup.StartEasting
                        via.circInicialEsteFinal = oScsGroup.Arc.StartEasting

                        via.circFinalNorteInicial = oScsGroup.Arc.EndNorthing
                        via.circFinalNorteFinal = oScsGroup.EndNorthing
                        via.circFinalEsteInicial = oScsGroup.Arc.EndEasting
                        via.circFinalEsteFinal = oScsGroup.EndEasting


                        via.tipo = oScsGroup.Type.ToString
                    Case AeccAlignmentEntityType.aeccAlignmentSCGroup
                        Dim oSCGroup As AeccAlignmentSCGroup
                        oSCGroup = alignEnts.Item(i)
                        via.tipoElemento = "ESPIRAL"
                        via.estaca = oSCGroup.StartingStation
                        via.estacaInicial = oSCGroup.StartingStation
                        via.estacaFinal = oSCGroup.EndingStation
                        via.norteInicial = oSCGroup.StartNorthing
                        via.norteFinal = oSCGroup.EndNorthing
                        via.esteInicial = oSCGroup.StartEasting
                        via.esteFinal = oSCGroup.EndEasting
                        via.centroEspiralNorte = oSCGroup.PINorthing
                        via.centroEspiralEste = oSCGroup.PIEasting
                        via.lc = oSCGroup.Length
                        via.lx = -1000000000.0
                        via.yc = -1000000000.0
                        via.p = -1000000000.0
                        ' A spiral-curve group takes A from its entering spiral and the angles
                        ' from its arc. The curve-spiral case below mirrors this with its leaving
                        ' spiral and its arc.
                        via.a = oSCGroup.SpiralIn.A
                        via.azimuteInicial = oSCGroup.ArcOut.StartDirection
                        via.azimuteFinal = oSCGroup.ArcOut.EndDirection
                        via.sc = oSCGroup.ArcOut.Delta
                        via.lr = -1000000000.0
                        via.s = -1000000000.0
                        via.tipo = oSCGroup.Type.ToString
                    Case AeccAlignmentEntityType.aeccAlignmentCSGroup
                        Dim oCSGroup As AeccAlignmentCSGroup
                        oCSGroup = alignEnts.Item(i)
                        via.tipoElemento = "ESPIRAL"
                        via.estaca = oCSGroup.StartingStation
                        via.estacaInicial = oCSGroup.StartingStation
                        via.estacaFinal = oCSGroup.EndingStation
                        via.norteInicial = oCSGroup.StartNorthing
                        via.norteFinal = oCSGroup.EndNorthing
                        via.esteInicial = oCSGroup.StartEasting
                        via.esteFinal = oCSGroup.EndEasting
                        via.centroEspiralNorte = oCSGroup.PINorthing
                        via.centroEspiralEste = oCSGroup.PIEasting
                        via.lc = oCSGroup.Length
                        via.lx = -1000000000.0
                        via.yc = -1000000000.0
                        via.p = -1000000000.0
                        via.a = oCSGroup.SpiralOut.A
                        via.azimuteInicial = oCSGroup.ArcIn.StartDirection
                        via.azimuteFinal = oCSGroup.ArcIn.EndDirection
                        via.sc = oCSGroup.ArcIn.Delta
                        via.lr = -1000000000.0
                        via.s = -1000000000.0
                        via.tipo = oCSGroup.Type.ToString
                End Select
                ' One record per entity, added in the order of oAlignment.Entities whichever Case
                ' ran.
                listaDados.Add(via)
            Next

            ' Rows are allowed up to fifteen times the station count; the loop below writes at
            ' most one row per listaDados record.
            ReDim matrizFinalPE(stations.Count * 15, 15)
            ReDim matrizFinalPERowSpan(stations.Count * 15, 15)
            linhaFinalPE = 0

            Dim Rad = Math.PI
            Dim Cont As Integer
            Cont = 1

            ' One row per curve: number, deflection, transition (Lc, spiral angle, Xc, Yc, long,
            ' short and total tangent) and circular part (R, Ac, T, D). For a spiral group Lc is
            ' what the group length leaves beyond the arc, split between its two spirals.
            For Each via As ViaPermanente In listaDados
                ' Only records with a positive radius and a curve or spiral label get a row, which
                ' here means arcs and spiral-curve-spiral groups.
                If via.r <= 0 Or (via.tipoElemento <> "CURVA CIRCULAR" And via.tipoElemento <> "ESPIRAL") Then Continue For
                Dim lc As Double = 0
                ' Lc is half of what the stationing span leaves after the arc length r*ac,
                ' treating ac as radians. Example: a group from 1000 to 1300 with r 500 and ac 0.4
                ' gives Lc = (300 - 200) / 2 = 50 and th = 50 / 1000 = 0.05, so the deflection
                ' written is 0.4 + 0.1 = 0.5. A plain arc keeps Lc = 0 and th = 0, so its
                ' deflection equals ac.
                If via.tipoElemento = "ESPIRAL" Then lc = (via.estacaFinal - via.estacaInicial - via.r * via.ac) / 2
                Dim th As Double = lc / (2 * via.r)
                matrizFinalPE(linhaFinalPE, 0) = Cont
                matrizFinalPE(linhaFinalPE, 1) = FormatDirSettings2(via.ac + 2 * th)
                ' Only curves with transitions get columns 2 to 8; a plain arc leaves them empty.
                ' This also keeps the divisions by tan(th) and sin(th) away from th = 0.
                If lc > 0 Then
                    ' Xc and Yc come from series expansions in th. With Lc 50 and th 0.05, Xc = 50
                    ' × 0.99975 ≈ 49.9875 and Yc = 50 × 0.0166637 ≈ 0.8332.
                    Dim xc As Double = lc * (1 - th ^ 2 / 10 + th ^ 4 / 216)
                    Dim yc As Double = lc * (th / 3 - th ^ 3 / 42 + th ^ 5 / 1320)
                    matrizFinalPE(linhaFinalPE, 2) = lc
                    matrizFinalPE(linhaFinalPE, 3) = FormatDirSettings2(th)
                    matrizFinalPE(linhaFinalPE, 4) = xc
                    matrizFinalPE(linhaFinalPE, 5) = yc
                    ' Long and short tangents, traced with the example: 49.9875 - 0.8332 /
                    ' tan(0.05) ≈ 33.34, and 0.8332 / sin(0.05) ≈ 16.67.
                    matrizFinalPE(linhaFinalPE, 6) = xc - yc / Math.Tan(th)
                    matrizFinalPE(linhaFinalPE, 7) = yc / Math.Sin(th)
                    ' Total tangent, traced with the example: (500 + 0.8332 - 500 × (1 - cos
                    ' 0.05)) × tan(0.2 + 0.05) + 49.9875 - 500 × sin 0.05 ≈ 500.208 × 0.25534 +
                    ' 24.998 ≈ 152.72.
                    matrizFinalPE(linhaFinalPE, 8) = (via.r + yc - via.r * (1 - Math.Cos(th))) * Math.Tan(via.ac / 2 + th) + xc - via.r * Math.Sin(th)
                End If
                ' Circular part: the radius, the central angle as degree text, the entity's
                ' external tangent, and the arc length r × ac (200 in the example).
                matrizFinalPE(linhaFinalPE, 9) = via.r
                matrizFinalPE(linhaFinalPE, 10) = FormatDirSettings2(via.ac)
                matrizFinalPE(linhaFinalPE, 11) = via.tc
                matrizFinalPE(linhaFinalPE, 12) = via.r * via.ac
                linhaFinalPE = linhaFinalPE + 1
                Cont = Cont + 1
            Next
            ' The report reads the row count from linhaFinal.
            linhaFinal = linhaFinalPE

            Return retval
        End Function
        ''' <summary>
        ''' Bubble sort of the first linhaAZM rows by start station, ascending, each row moving with
        ''' its PI. Each pass leaves the largest remaining start at position iAzimute.
        ''' </summary>
        Public Function organizaAzimute()
            Dim variaveltemp As Object
            Dim variaveltemp2 As Object
            Dim variaveltemp3 As Object
            Dim variaveltemp4 As Object
            Dim variaveltemp5 As Object
            Dim iAzimute As Integer
            ' With linhaAZM 0 or 1, iAzimute starts at -1 or 0 and the inner loop compares
            ' nothing. Example with starts 300, 100, 200: the first pass gives 100, 200, 300 and
            ' the second pass finds nothing to swap.
            iAzimute = linhaAZM - 1
            While iAzimute >= 0
                For x = 0 To iAzimute - 1
                    If matrizAzimute(x, 0) > matrizAzimute(x + 1, 0) Then
                        variaveltemp = matrizAzimute(x, 0)
                        variaveltemp2 = matrizAzimute(x, 1)
                        variaveltemp3 = matrizAzimute(x, 2)
                        variaveltemp4 = matrizAzimute(x, 3)
                        variaveltemp5 = matrizAzimute(x, 4)
                        matrizAzimute(x, 0) = matrizAzimute(x + 1, 0)
                        matrizAzimute(x, 1) = matrizAzimute(x + 1, 1)
                        matrizAzimute(x, 2) = matrizAzimute(x + 1, 2)
                        matrizAzimute(x, 3) = matrizAzimute(x + 1, 3)
                        matrizAzimute(x, 4) = matrizAzimute(x + 1, 4)
                        matrizAzimute(x + 1, 0) = variaveltemp
                        matrizAzimute(x + 1, 1) = variaveltemp2
                        matrizAzimute(x + 1, 2) = variaveltemp3
                        matrizAzimute(x + 1, 3) = variaveltemp4
                        matrizAzimute(x + 1, 4) = variaveltemp5
                    End If
                Next
                iAzimute = iAzimute - 1
            End While

        End Function
        ''' <summary>
        ''' Bubble sort of the first linhaCurva arc rows by start station, ascending. All four
        ''' columns move together, so each arc keeps its own end and center.
        ''' </summary>
        Public Function organizaCurva()
            Dim variaveltemp As Object
            Dim variaveltemp2 As Object
            Dim variaveltemp3 As Object
            Dim variaveltemp4 As Object
            Dim iCurva As Integer
            iCurva = linhaCurva - 1
            While iCurva >= 0
                For x = 0 To iCurva - 1
                    If matrizCurva(x, 0) > matrizCurva(x + 1, 0) Then
                        variaveltemp = matrizCurva(x, 0)
                        variaveltemp2 = matrizCurva(x, 1)
                        variaveltemp3 = matrizCurva(x, 2)
                        variaveltemp4 = matrizCurva(x, 3)
                        matrizCurva(x, 0) = matrizCurva(x + 1, 0)
                        matrizCurva(x, 1) = matrizCurva(x + 1, 1)
                        matrizCurva(x, 2) = matrizCurva(x + 1, 2)
                        matrizCurva(x, 3) = matrizCurva(x + 1, 3)
                        matrizCurva(x + 1, 0) = variaveltemp
                        matrizCurva(x + 1, 1) = variaveltemp2
                        matrizCurva(x + 1, 2) = variaveltemp3
                        matrizCurva(x + 1, 3) = variaveltemp4
                    End If
                Next
                iCurva = iCurva - 1
            End While
        End Function
        ''' <summary>
        ''' Same bubble sort for the spiral-curve-spiral rows, keyed on the inner arc's start
        ''' station.
        ''' </summary>
        Public Sub organizaEspiralCurvaEspiral()
            Dim variaveltemp As Object
            Dim variaveltemp2 As Object
            Dim variaveltemp3 As Object
            Dim variaveltemp4 As Object
            Dim iESpiral As Integer
            iESpiral = linhaSCS - 1

            While iESpiral >= 0
                For x = 0 To iESpiral - 1
                    If matrizEspiralCurvaEspiral(x, 0) > matrizEspiralCurvaEspiral(x + 1, 0) Then
                        variaveltemp = matrizEspiralCurvaEspiral(x, 0)
                        variaveltemp2 = matrizEspiralCurvaEspiral(x, 1)
                        variaveltemp3 = matrizEspiralCurvaEspiral(x, 2)
                        variaveltemp4 = matrizEspiralCurvaEspiral(x, 3)
                        matrizEspiralCurvaEspiral(x, 0) = matrizEspiralCurvaEspiral(x + 1, 0)
                        matrizEspiralCurvaEspiral(x, 1) = matrizEspiralCurvaEspiral(x + 1, 1)
                        matrizEspiralCurvaEspiral(x, 2) = matrizEspiralCurvaEspiral(x + 1, 2)
                        matrizEspiralCurvaEspiral(x, 3) = matrizEspiralCurvaEspiral(x + 1, 3)
                        matrizEspiralCurvaEspiral(x + 1, 0) = variaveltemp
                        matrizEspiralCurvaEspiral(x + 1, 1) = variaveltemp2
                        matrizEspiralCurvaEspiral(x + 1, 2) = variaveltemp3
                        matrizEspiralCurvaEspiral(x + 1, 3) = variaveltemp4
                    End If
                Next
                iESpiral = iESpiral - 1
            End While
        End Sub
        ''' <summary>
        ''' Sorts the first linhaPIs rows of matrizPIs by station with the same bubble sort,
        ''' carrying the coordinates along, then writes each station to the debug output.
        ''' </summary>
        Public Function organizaPIs()
            Dim variaveltemp As Object
            Dim variaveltemp2 As Object
            Dim variaveltemp3 As Object
            Dim iCurva As Integer
            iCurva = linhaPIs - 1
            While iCurva >= 0
                For x = 0 To iCurva - 1
                    If matrizPIs(x, 0) > matrizPIs(x + 1, 0) Then
                        variaveltemp = matrizPIs(x, 0)
                        variaveltemp2 = matrizPIs(x, 1)
                        variaveltemp3 = matrizPIs(x, 2)
                        matrizPIs(x, 0) = matrizPIs(x + 1, 0)
                        matrizPIs(x, 1) = matrizPIs(x + 1, 1)
                        matrizPIs(x, 2) = matrizPIs(x + 1, 2)
                        matrizPIs(x + 1, 0) = variaveltemp
                        matrizPIs(x + 1, 1) = variaveltemp2
                        matrizPIs(x + 1, 2) = variaveltemp3
                    End If
                Next
                iCurva = iCurva - 1
            End While

            For m = 0 To linhaPIs - 1
                Debug.Print(matrizPIs(m, 0))
            Next
        End Function

        ''' <summary>
        ''' Sorts matrizPIsOK by station, carrying the PI/CPI label along, so the PI lookups in
        ''' ExtractDataPontosNotaveis meet candidates in ascending station order and take the lowest
        ''' one that matches.
        ''' </summary>
        Public Function organizaPIsOK(oAlignment As AeccAlignment)
            Dim variaveltemp As Object
            Dim variaveltemp2 As Object
            Dim variaveltemp3 As Object
            Dim variaveltemp4 As Object

            Dim iCurva As Integer
            Dim staEntAtual As String

            iCurva = linhaPIsOK - 1
            While iCurva >= 0
                For x = 0 To iCurva - 1
                    If matrizPIsOK(x, 0) > matrizPIsOK(x + 1, 0) Then
                        variaveltemp = matrizPIsOK(x, 0)
                        variaveltemp2 = matrizPIsOK(x, 1)
                        variaveltemp3 = matrizPIsOK(x, 2)
                        variaveltemp4 = matrizPIsOK(x, 3)

                        matrizPIsOK(x, 0) = matrizPIsOK(x + 1, 0)
                        matrizPIsOK(x, 1) = matrizPIsOK(x + 1, 1)
                        matrizPIsOK(x, 2) = matrizPIsOK(x + 1, 2)
                        matrizPIsOK(x, 3) = matrizPIsOK(x + 1, 3)
                        matrizPIsOK(x + 1, 0) = variaveltemp
                        matrizPIsOK(x + 1, 1) = variaveltemp2
                        matrizPIsOK(x + 1, 2) = variaveltemp3
                        matrizPIsOK(x + 1, 3) = variaveltemp4
                    End If
                Next
                iCurva = iCurva - 1
            End While

            ' Writes each entry's northing, easting and label to the debug output.
            For m = 0 To linhaPIsOK - 1
                Debug.Print(matrizPIsOK(m, 1))
                Debug.Print(matrizPIsOK(m, 2))
                Debug.Print(matrizPIsOK(m, 3))
                staEntAtual = formataEstacaExibeAlinhHorizontal(oAlignment, Val(matrizPIsOK(m, 0))).Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara)

                staEntAtual = ""
                staEntAtual = matrizPIsOK(m, 1)
                staEntAtual = ""
                staEntAtual = matrizPIsOK(m, 2)
                staEntAtual = ""
            Next
        End Function

    End Module
End Namespace
