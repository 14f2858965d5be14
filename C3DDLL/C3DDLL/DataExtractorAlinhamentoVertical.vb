Imports Autodesk.AECC.Interop.Land

Namespace C3DDLL
''' <summary>
''' Vertical curve table of a profile for ReportWriter.AppendReportAlinhamentoVertical. Every call
''' reallocates the public fields below, so results from an earlier profile are lost.
''' </summary>
Public Module DataExtractorAlinhamentoVertical

    ''' <summary>
    ''' Three rows per vertical curve (PCV, PIV, PTV) with ten columns: 0 curve number, 1 point,
    ''' 2 station, 3 elevation, 4 grade, 5 L1, 6 L2, 7 Fmáx, 8 K1, 9 K2.
    ''' </summary>
    Public matrizDadosFinais As Object(,)
    ''' <summary>
    ''' Same shape as matrizDadosFinais; 3 makes a cell span the three rows of its curve.
    ''' </summary>
    Public matrizDadosFinaisRowSpan As Integer(,)
    Public linhaDadosFinais As Integer

    ''' <summary>
    ''' Lists every vertical curve of the profile that reaches into stationStart..stationEnd, whole,
    ''' numbered by its place among the profile's curves. L1 and L2 are the lengths before and after
    ''' the PIV, Fmáx = |g1 - g2| * L1 * L2 / (2 (L1 + L2)), and K1 = L1 * L / (L2 * |g1 - g2|%),
    ''' K2 = L2 * L / (L1 * |g1 - g2|%), both L / |g1 - g2|% on a symmetric curve.
    ''' </summary>
    Public Function ExtractDataAlinhamentoVertical(ByVal oProfile As AeccProfile, ByVal stationStart As Double, ByVal stationEnd As Double) As Boolean
        Dim oPVI As AeccProfilePVI
        Dim oCurve As AeccProfilePVICurve
        Dim i As Integer
        Dim nCurva As Integer = 0
        Dim L1, L2, L, A As Double
        Dim linha As Integer

        ReDim matrizDadosFinais(oProfile.PVIs.Count * 3, 9)
        ReDim matrizDadosFinaisRowSpan(oProfile.PVIs.Count * 3, 9)
        linhaDadosFinais = 0

        ' The first and last PVIs end the profile and carry no curve.
        For i = 1 To oProfile.PVIs.Count - 2
            oPVI = oProfile.PVIs.Item(i)
            If TypeOf oPVI Is AeccProfilePVICurve Then
                oCurve = oPVI
                nCurva = nCurva + 1
                If oCurve.EndStation >= stationStart And oCurve.BeginStation <= stationEnd Then
                    L1 = oCurve.Station - oCurve.BeginStation
                    L2 = oCurve.EndStation - oCurve.Station
                    L = L1 + L2
                    A = Math.Abs(oCurve.GradeOut - oCurve.GradeIn)
                    linha = linhaDadosFinais

                    matrizDadosFinais(linha, 0) = nCurva
                    matrizDadosFinaisRowSpan(linha, 0) = 3

                    PreencheLinha(oProfile, linha, "PCV", oCurve.BeginStation, oCurve.BeginElevation, DataExtractorVerticalPorEstaca.FormatGradSettings(oCurve.GradeIn))
                    PreencheLinha(oProfile, linha + 1, "PIV", oCurve.Station, oCurve.Elevation, "")
                    PreencheLinha(oProfile, linha + 2, "PTV", oCurve.EndStation, oCurve.EndElevation, DataExtractorVerticalPorEstaca.FormatGradSettings(oCurve.GradeOut))

                    matrizDadosFinais(linha, 5) = Texto(DataExtractorVerticalPorEstaca.FormatDistSettings(L1))
                    matrizDadosFinais(linha, 6) = Texto(DataExtractorVerticalPorEstaca.FormatDistSettings(L2))
                    matrizDadosFinais(linha, 7) = Texto(DataExtractorVerticalPorEstaca.FormatElevSettings(A * L1 * L2 / (2 * L)))
                    ' A level change of grade has no K.
                    If A > 0 Then
                        matrizDadosFinais(linha, 8) = Texto(DataExtractorVerticalPorEstaca.FormatDistSettings(L1 * L / (L2 * A * 100)))
                        matrizDadosFinais(linha, 9) = Texto(DataExtractorVerticalPorEstaca.FormatDistSettings(L2 * L / (L1 * A * 100)))
                    Else
                        matrizDadosFinais(linha, 8) = ""
                        matrizDadosFinais(linha, 9) = ""
                    End If
                    For j As Integer = 5 To 9
                        matrizDadosFinaisRowSpan(linha, j) = 3
                        matrizDadosFinais(linha + 1, j) = ""
                        matrizDadosFinais(linha + 2, j) = ""
                    Next
                    matrizDadosFinais(linha + 1, 0) = ""
                    matrizDadosFinais(linha + 2, 0) = ""

                    linhaDadosFinais = linhaDadosFinais + 3
                End If
            End If
        Next

        Return True
    End Function

    ''' <summary>Point name, station label, elevation and grade of one row.</summary>
    Private Sub PreencheLinha(ByVal oProfile As AeccProfile, ByVal linha As Integer, ByVal ponto As String,
                              ByVal estaca As Double, ByVal cota As Double, ByVal declividade As String)
        matrizDadosFinais(linha, 1) = ponto
        matrizDadosFinais(linha, 2) = Texto(Util.formataEstacaExibeAlinhVertical(oProfile, estaca))
        matrizDadosFinais(linha, 3) = Texto(DataExtractorVerticalPorEstaca.FormatElevSettings(cota))
        matrizDadosFinais(linha, 4) = Texto(declividade)
    End Sub

    ''' <summary>Writes the number with the system decimal separator, as the other reports do.</summary>
    Private Function Texto(ByVal valor As String) As String
        Return valor.Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara)
    End Function

End Module
End Namespace
