Imports System.Globalization
Imports Autodesk.AECC.Interop.Land

Namespace C3DDLL
''' <summary>
''' Turns drawing values into report text the way the drawing's ambient settings describe: unit,
''' precision, rounding, sign, and for angles and directions the format. Numbers always use "."
''' as the decimal mark and no thousands mark, since callers Replace "." with the system decimal
''' separator or pass the text to Val.
''' </summary>
Public Module Formata

    ''' <summary>
    ''' dDis is in drawing units (the drawing's distance unit, meters when no drawing is open).
    ''' With bConvert it is converted into nUnit first.
    ''' </summary>
    Public Function FormatDistance(ByVal dDis As Double, ByVal nUnit As AeccCoordinateUnitType,
                                   ByVal nPrecision As Integer, ByVal nRounding As AeccRoundingType,
                                   ByVal nSign As AeccSignType, ByVal bConvert As Boolean) As String
        Dim dValue As Double = dDis
        If bConvert Then
            dValue = dDis * MetersPerUnit(DrawingUnit()) / MetersPerUnit(nUnit)
        End If
        Return FormatNumberText(dValue, nPrecision, nRounding, nSign)
    End Function

    ''' <summary>
    ''' dAngle in radians. Degrees are written per nFormat: decimal (123.456789), DD.MMSS
    ''' (123.2724), DD MM SS (123 27 24) or DD°MM'SS" (123°27'24"); radians and grads as decimals.
    ''' </summary>
    Public Function FormatAngle(ByVal dAngle As Double, ByVal nUnit As AeccAngleUnitType,
                                ByVal nPrecision As Integer, ByVal nRounding As AeccRoundingType,
                                ByVal nFormat As AeccFormatType, ByVal nSign As AeccSignType) As String
        Dim text As String = AngleText(Math.Abs(dAngle), nUnit, nPrecision, nRounding, nFormat)
        Return ApplySign(text, dAngle < 0 AndAlso Not IsZeroText(text), nSign)
    End Function

    ''' <summary>
    ''' dDirection in radians clockwise from north (an azimuth, as Civil 3D's directions give
    ''' them). Written as a bearing (N 45°00'00" E), a north azimuth or
    ''' a south azimuth (clockwise from south). The sign setting does not apply (directions are
    ''' never negative), nor does the bearing quadrant, which only matters to labels.
    ''' </summary>
    Public Function FormatDirection(ByVal dDirection As Double, ByVal nUnit As AeccAngleUnitType,
                                    ByVal nPrecision As Integer, ByVal nRounding As AeccRoundingType,
                                    ByVal nFormat As AeccFormatType, ByVal nDirection As AeccDirectionType,
                                    ByVal nCapitalization As AeccCapitalizationType, ByVal nSign As AeccSignType,
                                    ByVal nMeasurementType As AeccDirectionMeasurementType,
                                    ByVal nBearingQuadrant As AeccBearingQuadrantType) As String
        ' Azimuth from north, clockwise, in [0, 2*PI).
        Dim az As Double = Normalize(dDirection)
        Select Case nMeasurementType
            Case AeccDirectionMeasurementType.aeccDirectionMeasurementNorthAzimuth
                Return AngleText(az, nUnit, nPrecision, nRounding, nFormat, True)
            Case AeccDirectionMeasurementType.aeccDirectionMeasurementSouthAzimuth
                Return AngleText(Normalize(az + Math.PI), nUnit, nPrecision, nRounding, nFormat, True)
        End Select

        Dim ns As String = "N", ew As String = "E"
        Dim b As Double = az
        If az > Math.PI / 2 And az <= Math.PI Then
            ns = "S" : b = Math.PI - az
        ElseIf az > Math.PI And az <= 3 * Math.PI / 2 Then
            ns = "S" : ew = "W" : b = az - Math.PI
        ElseIf az > 3 * Math.PI / 2 Then
            ew = "W" : b = 2 * Math.PI - az
        End If
        Dim angle As String = AngleText(b, nUnit, nPrecision, nRounding, nFormat)
        Dim sep As String = ""
        If nDirection = AeccDirectionType.aeccDirectionShortNameSpaced Or
           nDirection = AeccDirectionType.aeccDirectionLongNameSpaced Then sep = " "
        Return CompassName(ns, nDirection, nCapitalization) & sep & angle & sep &
               CompassName(ew, nDirection, nCapitalization)
    End Function

    ''' <summary>
    ''' dGrad is rise over run (0.025 for 2.5 %). Percent gives "2.50%", per mille "25.00‰",
    ''' decimal "0.03", rise:run "1:40.00" and run:rise "40.00:1"; a level grade has an endless
    ''' run, written "∞".
    ''' </summary>
    Public Function FormatGrade(ByVal dGrad As Double, ByVal nFormat As AeccGradeSlopeFormatType,
                                ByVal nPrecision As Integer, ByVal nRounding As AeccRoundingType,
                                ByVal nSign As AeccSignType) As String
        Select Case nFormat
            Case AeccGradeSlopeFormatType.aeccGradeSlopeFormatPercent
                Return FormatNumberText(dGrad * 100, nPrecision, nRounding, nSign) & "%"
            Case AeccGradeSlopeFormatType.aeccGradeSlopeFormatPerMille
                Return FormatNumberText(dGrad * 1000, nPrecision, nRounding, nSign) & ChrW(&H2030)
            Case AeccGradeSlopeFormatType.aeccGradeSlopeFormatRunRise, AeccGradeSlopeFormatType.aeccGradeSlopeFormatRiseRun
                Dim run As String
                If dGrad = 0 Then
                    run = ChrW(&H221E)
                Else
                    run = FormatNumberText(1 / Math.Abs(dGrad), nPrecision, nRounding, AeccSignType.aeccSignNegative)
                End If
                Dim text As String
                If nFormat = AeccGradeSlopeFormatType.aeccGradeSlopeFormatRunRise Then
                    text = run & ":1"
                Else
                    text = "1:" & run
                End If
                Return ApplySign(text, dGrad < 0, nSign)
            Case Else
                Return FormatNumberText(dGrad, nPrecision, nRounding, nSign)
        End Select
    End Function

    '----------------- helpers

    Private Function FormatNumberText(ByVal dValue As Double, ByVal nPrecision As Integer,
                                      ByVal nRounding As AeccRoundingType, ByVal nSign As AeccSignType) As String
        Dim p As Integer = ClampPrecision(nPrecision)
        Dim r As Decimal = RoundTo(Math.Abs(dValue), p, nRounding)
        Return ApplySign(r.ToString("F" & p, CultureInfo.InvariantCulture), dValue < 0 And r <> 0, nSign)
    End Function

    Private Function ClampPrecision(ByVal nPrecision As Integer) As Integer
        Return Math.Max(0, Math.Min(12, nPrecision))
    End Function

    ''' <summary>Rounds a non-negative value to p decimals: normal (half away from zero), up
    ''' (away from zero) or truncate (toward zero).</summary>
    Private Function RoundTo(ByVal dValue As Double, ByVal p As Integer, ByVal nRounding As AeccRoundingType) As Decimal
        Dim v As Decimal = CDec(dValue)
        Dim f As Decimal = CDec(10 ^ p)
        Select Case nRounding
            Case AeccRoundingType.aeccRoundingUp
                Return Decimal.Ceiling(v * f) / f
            Case AeccRoundingType.aeccRoundingTruncate
                Return Decimal.Truncate(v * f) / f
            Case Else
                Return Decimal.Round(v, p, MidpointRounding.AwayFromZero)
        End Select
    End Function

    ''' <summary>Negative: -x; bracket negative: (x); always: +x or -x.</summary>
    Private Function ApplySign(ByVal text As String, ByVal negative As Boolean, ByVal nSign As AeccSignType) As String
        Select Case nSign
            Case AeccSignType.aeccSignBracketNegative
                If negative Then Return "(" & text & ")"
            Case AeccSignType.aeccSignAlways
                If negative Then Return "-" & text
                Return "+" & text
            Case Else
                If negative Then Return "-" & text
        End Select
        Return text
    End Function

    Private Function IsZeroText(ByVal text As String) As Boolean
        For Each c As Char In text
            If Char.IsDigit(c) AndAlso c <> "0"c Then Return False
        Next
        Return True
    End Function

    ''' <summary>A non-negative angle in radians as text (no sign). With wrap, a value that rounds
    ''' to a full circle is written as 0.</summary>
    Private Function AngleText(ByVal dAngle As Double, ByVal nUnit As AeccAngleUnitType, ByVal nPrecision As Integer,
                               ByVal nRounding As AeccRoundingType, ByVal nFormat As AeccFormatType,
                               Optional ByVal wrap As Boolean = False) As String
        Dim p As Integer = ClampPrecision(nPrecision)
        Select Case nUnit
            Case AeccAngleUnitType.aeccAngleUnitRadian
                Return WrapNumber(RoundTo(dAngle, p, nRounding), CDec(2 * Math.PI), wrap).ToString("F" & p, CultureInfo.InvariantCulture)
            Case AeccAngleUnitType.aeccAngleUnitGrad
                Return WrapNumber(RoundTo(dAngle * 200 / Math.PI, p, nRounding), 400D, wrap).ToString("F" & p, CultureInfo.InvariantCulture)
        End Select
        Dim deg As Double = dAngle * 180 / Math.PI
        If nFormat = AeccFormatType.aeccFormatDecimal Then
            Return WrapNumber(RoundTo(deg, p, nRounding), 360D, wrap).ToString("F" & p, CultureInfo.InvariantCulture)
        End If

        ' Sexagesimal: precision counts the digits after the degrees as in DD.MMSSss, so 0 rounds
        ' to whole degrees, 2 to minutes, 4 to seconds, 5 and up to fractions of a second.
        Dim secDecimals As Integer = Math.Max(0, p - 4)
        Dim stepSec As Decimal
        Select Case p
            Case 0 : stepSec = 3600D
            Case 1 : stepSec = 600D
            Case 2 : stepSec = 60D
            Case 3 : stepSec = 10D
            Case Else : stepSec = CDec(10 ^ -secDecimals)
        End Select
        Dim totalSec As Decimal = CDec(deg * 3600)
        Dim units As Decimal = totalSec / stepSec
        Select Case nRounding
            Case AeccRoundingType.aeccRoundingUp : units = Decimal.Ceiling(Decimal.Round(units, 9))
            Case AeccRoundingType.aeccRoundingTruncate : units = Decimal.Truncate(Decimal.Round(units, 9))
            Case Else : units = Decimal.Round(units, 0, MidpointRounding.AwayFromZero)
        End Select
        totalSec = WrapNumber(units * stepSec, 1296000D, wrap)
        Dim d As Decimal = Decimal.Truncate(totalSec / 3600D)
        Dim m As Decimal = Decimal.Truncate((totalSec - d * 3600D) / 60D)
        Dim s As Decimal = totalSec - d * 3600D - m * 60D
        Dim dText As String = d.ToString("0", CultureInfo.InvariantCulture)
        Dim mText As String = m.ToString("00", CultureInfo.InvariantCulture)
        Dim sText As String = s.ToString("00" & If(secDecimals > 0, "." & New String("0"c, secDecimals), ""), CultureInfo.InvariantCulture)

        Select Case nFormat
            Case AeccFormatType.aeccFormatMinuteSecond
                ' DD.MMSSss cut to p digits after the point.
                Dim digits As String = (mText & sText.Replace(".", "")).Substring(0, p)
                If p = 0 Then Return dText
                Return dText & "." & digits
            Case AeccFormatType.aeccFormatMinuteSecondSpaced
                If p = 0 Then Return dText
                If p <= 2 Then Return dText & " " & mText
                Return dText & " " & mText & " " & sText
            Case Else
                If p = 0 Then Return dText & "°"
                If p <= 2 Then Return dText & "°" & mText & "'"
                Return dText & "°" & mText & "'" & sText & """"
        End Select
    End Function

    Private Function WrapNumber(ByVal value As Decimal, ByVal full As Decimal, ByVal wrap As Boolean) As Decimal
        If wrap AndAlso value >= full Then Return value - full
        Return value
    End Function

    Private Function Normalize(ByVal a As Double) As Double
        a = a Mod (2 * Math.PI)
        If a < 0 Then a += 2 * Math.PI
        Return a
    End Function

    Private Function CompassName(ByVal letter As String, ByVal nDirection As AeccDirectionType,
                                 ByVal nCapitalization As AeccCapitalizationType) As String
        Dim name As String = letter
        If nDirection = AeccDirectionType.aeccDirectionLongName Or
           nDirection = AeccDirectionType.aeccDirectionLongNameSpaced Then
            Select Case letter
                Case "N" : name = "North"
                Case "S" : name = "South"
                Case "E" : name = "East"
                Case Else : name = "West"
            End Select
        End If
        Select Case nCapitalization
            Case AeccCapitalizationType.aeccCapitalizationUpperCase : Return name.ToUpperInvariant()
            Case AeccCapitalizationType.aeccCapitalizationLowerCase : Return name.ToLowerInvariant()
            Case Else : Return name
        End Select
    End Function

    ''' <summary>The drawing's distance unit; meters when no drawing is open.</summary>
    Private Function DrawingUnit() As AeccCoordinateUnitType
        If DLLC3DDLLCommands.g_oAeccDb Is Nothing Then Return AeccCoordinateUnitType.aeccCoordinateUnitMeter
        Return DLLC3DDLLCommands.g_oAeccDb.Settings.DrawingSettings.AmbientSettings.DistanceSettings.Unit.Value
    End Function

    Private Function MetersPerUnit(ByVal nUnit As AeccCoordinateUnitType) As Double
        Select Case nUnit
            Case AeccCoordinateUnitType.aeccCoordinateUnitKilometer : Return 1000
            Case AeccCoordinateUnitType.aeccCoordinateUnitDecimeter : Return 0.1
            Case AeccCoordinateUnitType.aeccCoordinateUnitCentimeter : Return 0.01
            Case AeccCoordinateUnitType.aeccCoordinateUnitMillimeter : Return 0.001
            Case AeccCoordinateUnitType.aeccCoordinateUnitFoot : Return 0.3048
            Case AeccCoordinateUnitType.aeccCoordinateUnitInch : Return 0.0254
            Case AeccCoordinateUnitType.aeccCoordinateUnitYard : Return 0.9144
            Case AeccCoordinateUnitType.aeccCoordinateUnitMile : Return 1609.344
            Case Else : Return 1
        End Select
    End Function

End Module
End Namespace
