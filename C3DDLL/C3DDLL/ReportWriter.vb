' Writes alignment, profile and service-note reports into one Excel workbook through Excel COM
' interop, reading road-design data from AECC interop objects. WriteReportHeader creates and saves
' the workbook with a title and an optional logo. Each AppendReport function then reopens that
' file and runs a DataExtractor module that fills shared arrays. It writes a labelled table from
' the row it is given, saves, quits Excel and returns, as text, the row for the next table or an
' exception message, so callers pass each result into the next call. The service-note report
' builds every station block in the matrizExcel buffer through AppendSingleTable and
' WriteStationBlock, and only then does preencheExcel write the buffer, lining up each block's
' axis column. These steps share module-level arrays and counters, so each report call must finish
' before the next one starts.
Imports System.IO
Imports Autodesk.AECC.Interop.Land
Imports Autodesk.AECC.Interop.Roadway
Imports Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices
Namespace C3DDLL

Public Module ReportWriter
    ''' <summary>
    ''' Buffer for the service-note sheet, indexed by sheet row, buffer column and layer. Layer 0
    ''' holds the cell text and layer 1 a tag read by preencheCells and preencheExcel: "C" for the
    ''' station label, "D" for the station value, "E" for the point-code row, and "B" in column 0
    ''' for each row of a bordered four-row block. Buffer rows match sheet rows one to one; columns
    ''' are shifted only when written.
    ''' </summary>
    Public matrizExcel(65535, 256, 1) As String
    ''' <summary>
    ''' First row after the blank row that follows the latest service-note block; preencheExcel
    ''' writes buffer rows 4 through this value.
    ''' </summary>
    Public matrizExcelLastLin As Long = 0
    ''' <summary>
    ''' Largest buffer column where any station's EIXO cell was placed; preencheExcel shifts each
    ''' row so its EIXO lands just right of this column, which lines up the axis of all stations.
    ''' </summary>
    Public matrizExcelLastCol1 As Integer = 0
    ''' <summary>
    ''' Largest matriz2 column index seen over all stations; preencheExcel adds one to turn it into
    ''' the last buffer column, and one more for the merge and border width.
    ''' </summary>
    Public matrizExcelLastCol2 As Integer = 0

    Dim matriz(1000, 10) As String
    Dim matrizEstacas(10000, 4) As String
    Dim matrizPis(10000, 4) As String

    Dim mesclaDados(10000, 24) As String
    Public mesclaDados2(10000, 25) As String

    ''' <summary>
    ''' Next sheet row for a service-note block. It starts at the caller's row, advances five rows
    ''' per station in WriteStationBlock and is returned to the caller as text.
    ''' </summary>
    Public local_Lastrow As Long = 0

    Dim g_tlbHeadArr As String()
    Dim minhaLinha As Integer
    Dim g_tlbHeadArr2 As String()


    ''' <summary>
    ''' Fills entries 0 to 2 of estilos: a bold 20-point title style and two 1-point plain styles
    ''' that differ only in their alignment value, 1 and 3. Entries 3 to 5 keep their default
    ''' values. Every report function calls this before writing, while the tables below set their
    ''' fonts directly on the ranges.
    ''' </summary>
    Private Sub PreencheEstilos()
        ReportWriter.estilos(0).fonte = "Arial Unicode"
        ReportWriter.estilos(0).fonteAlinhamento = 1
        ReportWriter.estilos(0).fonteBold = True
        ' fonteColor is a String field, so the Integer from RGB is stored as text and converted
        ' back when MesclaCelulas assigns it to Font.Color.
        ReportWriter.estilos(0).fonteColor = RGB(0, 0, 0)
        ReportWriter.estilos(0).fonteSize = 20
        ReportWriter.estilos(1).fonte = "Arial"
        ReportWriter.estilos(1).fonteAlinhamento = 1
        ReportWriter.estilos(1).fonteBold = False
        ReportWriter.estilos(1).fonteColor = RGB(0, 0, 0)
        ReportWriter.estilos(1).fonteSize = 1
        ReportWriter.estilos(2).fonte = "Arial"
        ReportWriter.estilos(2).fonteAlinhamento = 3
        ReportWriter.estilos(2).fonteBold = False
        ReportWriter.estilos(2).fonteColor = RGB(0, 0, 0)
        ReportWriter.estilos(2).fonteSize = 1
    End Sub

    ''' <summary>
    ''' Applies one estilo to the top-left cell of the rectangle from RowIni,ColIni to rowFin,colFin
    ''' and then merges the rectangle. Excel keeps only the top-left cell's value and formatting in
    ''' a merge, so styling that one cell first is enough.
    ''' </summary>
    Private Sub MesclaCelulas(ByRef xlWorkSheet As Worksheet,
                ByVal RowIni As Integer, ByVal ColIni As Integer,
                ByVal rowFin As Integer, ByVal colFin As Integer,
                ByVal estilo As estilo)
        Dim range As Microsoft.Office.Interop.Excel.Range
        With xlWorkSheet
            .Cells(RowIni, ColIni).HorizontalAlignment = estilo.fonteAlinhamento
            .Cells(RowIni, ColIni).Font.Name = estilo.fonte
            .Cells(RowIni, ColIni).Font.Size = estilo.fonteSize
            .Cells(RowIni, ColIni).Font.Color = estilo.fonteColor
            .Cells(RowIni, ColIni).Font.Bold = estilo.fonteBold
            range = .Range(.Cells(RowIni, ColIni), .Cells(rowFin, colFin))
            range.Merge()
        End With

    End Sub

    ''' <summary>
    ''' Releases the COM wrapper of an Excel object and then forces a garbage collection, so that
    ''' the Excel process started by a report function can end after Quit. Any exception from the
    ''' release is swallowed, so cleanup in the Finally blocks goes on for the remaining objects.
    ''' </summary>
    Private Sub releaseObject(ByVal obj As Object)
        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            obj = Nothing
        Catch ex As Exception
            obj = Nothing
        Finally
            GC.Collect()
        End Try
    End Sub

    ''' <summary>
    ''' Reports whether arq is locked. It tries to open an existing file for reading with
    ''' FileShare.None, which fails while another process such as Excel holds the file open. Returns
    ''' True only when that open throws; a missing file or a successful open gives False.
    ''' </summary>
    Public Function CheckFile(ByVal arq As String) As Boolean
        Dim myFileStream As FileStream
        Dim isReadable As Boolean = True

        Try
            If IO.File.Exists(arq) Then
                myFileStream = File.Open(arq, FileMode.Open,
                                       FileAccess.Read, FileShare.None)
                myFileStream.Close()
            End If
            Return False
        Catch ex As Exception
            Return True
        End Try

    End Function

    ''' <summary>
    ''' Creates a new workbook, writes the report title in A2, inserts logotipo.jpg from the
    ''' assembly folder when it exists and sizes row 1 to fit it, then saves to rptName. The title
    ''' is picked from origem compared in upper case; an unknown origem leaves it empty. Returns the
    ''' in-use message when CheckFile finds rptName locked and the exception message on failure. On
    ''' success nothing is assigned to the function result, so it returns Nothing. The Append
    ''' functions reopen this file afterwards.
    ''' </summary>
    Public Function WriteReportHeader(ByVal rptName As String,
                                      ByVal origem As String,
                                      Optional ByVal oCorridorName As String = "") As String
        Dim oXLApp As Microsoft.Office.Interop.Excel.Application
        Dim oXLWb As Workbook
        Dim oXLWs As Worksheet
        Dim MissingInfo As Object

        Dim titulo As String = ""
        Dim subTitulo As String = ""

        Select Case origem.ToUpper
            Case "ALINHAMENTOHORIZONTAL"
                titulo = "Relatório de Alinhamento Horizontal"
            Case "ALINHAMENTOVERTICAL"
                titulo = "Relatório de Alinhamento Vertical"
            Case "HORIZONTALPORESTACA"
                titulo = "Relatório de Alinhamento Horizontal por Estaca"
            Case "VERTICALPORESTACA"
                titulo = "Relatório de Alinhamento Vertical por Estaca"
            Case "ALINHAMENTOHORIZONTALCOMPLEMENTAR"
                titulo = "Relatório de Alinhamento Horizontal Complementar"
            Case "NOTADESERVICOCANAL"
                titulo = "Nota de Serviço - " & oCorridorName
        End Select

        ' Checked before Excel is started, so a locked file returns at once without creating an
        ' Excel instance.
        If CheckFile(rptName) Then
            WriteReportHeader = "O arquivo já está sendo usado em outro processo."
            Exit Function
        End If

        MissingInfo = System.Reflection.Missing.Value

        Try
            'Create instance of Excel
            oXLApp = New Microsoft.Office.Interop.Excel.Application
            oXLWb = oXLApp.Workbooks.Add(MissingInfo)
            ' The title goes on the first sheet, and every Append function also writes to
            ' Worksheets(1) of the reopened file.
            oXLWs = oXLWb.Sheets(1)

            'Inserindo o Label do bloco de titulo
            PreencheEstilos()

            With oXLWs
                ' Row 2, column A holds the title, with row 2 raised to 40 points; row 1 is kept
                ' for the logo.
                .Cells(2, 1).FormulaR1C1 = titulo
                .Cells(2, 1).HorizontalAlignment = 2
                .Cells(2, 1).Font.Name = "Arial Unicode"
                .Cells(2, 1).Font.Size = 20
                .Cells(2, 1).Font.Color = RGB(0, 0, 0)
                .Cells(2, 1).Font.Bold = True
                .Cells(2, 1).RowHeight = 40
            End With

            'Insere logotipo
            ' Folder of the assembly, without the trailing backslash.
            Dim oPath As String = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            Dim logo As String = oPath & "/logotipo.jpg"

            If IO.File.Exists(logo) Then
                ' Pictures of the active sheet of the new workbook; Item(1) below is read as the
                ' logo just inserted.
                Dim pics As Pictures = oXLApp.ActiveSheet.Pictures(System.Type.Missing)
                pics.Insert(logo)
                Dim largura As Double
                Dim altura As Double

                ' The picture's size is already in points, the unit of the row height.
                largura = pics.Item(1).Width
                altura = pics.Item(1).Height

                If altura > 400 Then
                    altura = 400
                End If

                With oXLWs
                    ' Row 1 is merged across columns A to J and gets the picture height plus an
                    ' 8-point margin. A 120-point picture gives a 128-point row, and any picture
                    ' taller than 400 points gives 408. Convert.ToInt16 first rounds the height to
                    ' a whole number.
                    Dim xrange = .Range(.Cells(1, 1), .Cells(1, 10))
                    xrange.Merge()
                    xrange.Cells.RowHeight = Convert.ToInt16(altura) + 8
                End With
            End If

            oXLApp.DisplayAlerts = True
            'Salva em disco
            oXLWs.SaveAs(rptName)

        Catch e As Exception
            WriteReportHeader = e.Message

        Finally
            'Libera recursos
            oXLWb.Close()
            oXLApp.Quit()
            releaseObject(oXLApp)
            releaseObject(oXLWb)
            releaseObject(oXLWs)
        End Try

    End Function

    ''' <summary>
    ''' Reopens rptName and writes, from row lastrow, the profile name, then an Estaca/Cota header
    ''' two rows below it, then one row per entry of
    ''' DataExtractorVerticalPorEstaca.matrizDadosFinais for stationStart to stationEnd. Returns as
    ''' text the row for the next table, three rows past the last data row, or the exception
    ''' message. The Finally block saves whatever was written before an exception.
    ''' </summary>
    Public Function AppendReportVerticalPorEstaca(ByVal oProfile As AeccProfile,
                                               ByVal stationStart As Double,
                                               ByVal stationEnd As Double,
                                               ByVal rptName As String,
                                               ByVal lastrow As Long) As String

        Dim oXLApp As Microsoft.Office.Interop.Excel.Application
        Dim oXLWb As Workbook
        Dim oXLWs As Worksheet
        Dim MissingInfo As Object = System.Reflection.Missing.Value

        Try
            'Create instance of Excel
            oXLApp = New Microsoft.Office.Interop.Excel.Application
            oXLApp.Workbooks.Open(rptName)
            oXLWb = oXLApp.Workbooks(1)
            oXLWs = oXLWb.Worksheets(1)

            PreencheEstilos()

            Dim i As Integer

            ' ------------ Insere o label da tabela VERTICAL POR ESTACA
            'Vamos inserir o label do alinhamento
            With oXLWs
                .Cells(lastrow, 1).FormulaR1C1 = oProfile.Name
                .Cells(lastrow, 1).HorizontalAlignment = 2
                ' The name row, then one blank row, then the header: with lastrow 10 the name is
                ' in row 10 and the header in row 12.
                lastrow = lastrow + 2
                .Cells(lastrow, 1).FormulaR1C1 = "Estaca"
                .Cells(lastrow, 2).FormulaR1C1 = "Cota"

                Dim range = .Range(.Cells(lastrow, 1), .Cells(lastrow, 2))
                range.Borders.Color = RGB(0, 0, 0)
                range.Interior.Color = RGB(211, 211, 211)
                range.Font.Size = 10
                range.Font.Name = "Arial Unicode MS"
                range.Font.Bold = True
                range.HorizontalAlignment = 3
            End With

            '------------ Insere a tabela ESTACA - COTA
            DataExtractorVerticalPorEstaca.ExtractData(oProfile, stationStart, stationEnd)

            ' ExtractData above fills the module-level matrizDadosFinais and linhaDadosFinais,
            ' which the loop reads, so it must run first. lastrow now points at the first data
            ' row, one below the header.
            lastrow = lastrow + 1

            ' Each data row copies entries 0 to 2 into columns A to C with a four-decimal number
            ' format; column A is also centred here.
            For i = 0 To DataExtractorVerticalPorEstaca.linhaDadosFinais - 1
                For j = 0 To 2
                    Dim xrange = oXLWs.Cells(i + lastrow, j + 1)
                    xrange.FormulaR1C1 = DataExtractorVerticalPorEstaca.matrizDadosFinais(i, j)
                    xrange.Font.Size = 10                           ' tamanho fonte 10
                    xrange.Font.Name = "Arial Unicode MS"
                    xrange.NumberFormat = "#,##0.0000"  'Formatacao como número

                    If j = 0 Then ' formata a primeira coluna para centralizado
                        xrange.HorizontalAlignment = 3
                    End If
                Next
            Next

            ' range2 spans from the header row (lastrow - 1) to the last data row in columns A and
            ' B. It gets inner borders, a medium outline and column width 12.
            Dim range2 = oXLWs.Range(oXLWs.Cells(lastrow - 1, 1), oXLWs.Cells(lastrow + DataExtractorVerticalPorEstaca.linhaDadosFinais - 1, 2))

            range2.Borders.Color = RGB(0, 0, 0)

            range2.BorderAround(XlLineStyle.xlContinuous, XlBorderWeight.xlMedium, XlColorIndex.xlColorIndexAutomatic, XlColorIndex.xlColorIndexAutomatic)
            range2.HorizontalAlignment = 3
            range2.Cells.ColumnWidth = 12

            ' Gridlines are hidden so that only the drawn borders show.
            oXLApp.ActiveWindow.DisplayGridlines = False

            ' Next table row = first data row + row count + 3. Example: lastrow 10 puts the header
            ' in 12 and the data from 13; with 5 rows the data fills 13 to 17 and 21 is returned,
            ' leaving rows 18 to 20 empty.
            AppendReportVerticalPorEstaca = CStr(lastrow + DataExtractorVerticalPorEstaca.linhaDadosFinais + 3)

        Catch e As Exception
            AppendReportVerticalPorEstaca = e.Message

        Finally
            ' DisplayAlerts is turned off so Save, Close and Quit run without prompts. Save keeps
            ' whatever was written, also when an exception was caught above.
            oXLApp.DisplayAlerts = False
            oXLWb.Save()
            oXLWb.Close()
            oXLApp.Quit()
            releaseObject(oXLApp)
            releaseObject(oXLWb)
            releaseObject(oXLWs)

        End Try

    End Function

    ''' <summary>
    ''' Reopens rptName and writes, from row lastrow, the profile name and then a ten-column,
    ''' two-row header for finished-grade profiles. It then writes the rows of
    ''' DataExtractorAlinhamentoVertical.matrizDadosFinais, merging cells downward where
    ''' matrizDadosFinaisRowSpan asks for it. An existing-ground profile gets a message box instead
    ''' of a header, and any other profile type gets no header, but the data rows are extracted and
    ''' written for every type. Returns the next table row as text, or the exception message.
    ''' </summary>
    Public Function AppendReportAlinhamentoVertical(ByVal oProfile As AeccProfile,
                                           ByVal stationStart As Double,
                                           ByVal stationEnd As Double,
                                           ByVal rptName As String,
                                           ByVal lastrow As Long) As String


        Dim oXLApp As Microsoft.Office.Interop.Excel.Application
        Dim oXLWb As Workbook
        Dim oXLWs As Worksheet

        Dim MissingInfo As Object = System.Reflection.Missing.Value

        Try
            'Create instance of Excel
            oXLApp = New Microsoft.Office.Interop.Excel.Application
            oXLApp.Workbooks.Open(rptName)
            oXLWb = oXLApp.Workbooks(1)
            oXLWs = oXLWb.Worksheets(1)

            'Inserindo o Label do bloco de titulo
            PreencheEstilos()
            ' ------------ Insere o label da tabela ALINHAMENTO VERTICAL
            'Vamos inserir o label do alinhamento
            Dim titulo As String = ""

            With oXLWs
                .Cells(lastrow, 1).FormulaR1C1 = oProfile.Name
            End With

            'Insere a tabela
            lastrow = lastrow + 2

            'Primeiro inserimos os títulos
            If oProfile.Type = AeccProfileType.aeccExistingGround Then
                MsgBox("Solicitar desenvolvimento para ExistingGround")
            ElseIf oProfile.Type = AeccProfileType.aeccFinishedGrade Then

                'para o primeiro título, primeira coluna, linha 1 até linha 2
                Dim range As Microsoft.Office.Interop.Excel.Range
                Dim j As Integer
                For j = 1 To 5
                    Select Case j
                        Case 1
                            titulo = " Curva Nº "
                        Case 2
                            titulo = " Ponto "
                        Case 3
                            titulo = " Estaca "
                        Case 4
                            titulo = " Cota "
                        Case 5
                            titulo = " Declividade "
                    End Select

                    range = oXLWs.Range(oXLWs.Cells(lastrow, j), oXLWs.Cells(lastrow + 1, j))
                    range.Interior.Color = RGB(211, 211, 211)
                    range.Merge()
                    range.FormulaR1C1 = titulo
                    range.HorizontalAlignment = 3
                    range.Borders.Color = RGB(0, 0, 0)
                Next

                'Para o segundo título, começa na coluna 6, linha 1, até a coluna 7, linha 1
                range = oXLWs.Range(oXLWs.Cells(lastrow, 6), oXLWs.Cells(lastrow, 7))
                range.Interior.Color = RGB(211, 211, 211)
                range.Merge()
                range.FormulaR1C1 = " Comprimento "
                range.HorizontalAlignment = 3
                range.Borders.Color = RGB(0, 0, 0)

                range = oXLWs.Range(oXLWs.Cells(lastrow + 1, 6), oXLWs.Cells(lastrow + 1, 6))
                range.Interior.Color = RGB(211, 211, 211)
                range.Merge()
                range.FormulaR1C1 = " L1 "
                range.HorizontalAlignment = 3
                range.Borders.Color = RGB(0, 0, 0)

                range = oXLWs.Range(oXLWs.Cells(lastrow + 1, 7), oXLWs.Cells(lastrow + 1, 7))
                range.Interior.Color = RGB(211, 211, 211)
                range.Merge()
                range.FormulaR1C1 = " L2 "
                range.HorizontalAlignment = 3
                range.Borders.Color = RGB(0, 0, 0)

                range = oXLWs.Range(oXLWs.Cells(lastrow, 8), oXLWs.Cells(lastrow + 1, 8))
                range.Interior.Color = RGB(211, 211, 211)
                range.Merge()
                range.FormulaR1C1 = "Fmáx(m)"
                range.HorizontalAlignment = 3
                range.Borders.Color = RGB(0, 0, 0)


                range = oXLWs.Range(oXLWs.Cells(lastrow, 9), oXLWs.Cells(lastrow, 10))
                range.Interior.Color = RGB(211, 211, 211)
                range.Merge()
                range.FormulaR1C1 = " Constante K "
                range.HorizontalAlignment = 3
                range.Borders.Color = RGB(0, 0, 0)

                range = oXLWs.Range(oXLWs.Cells(lastrow + 1, 9), oXLWs.Cells(lastrow + 1, 9))
                range.Interior.Color = RGB(211, 211, 211)
                range.Merge()
                range.FormulaR1C1 = " K1 "
                range.HorizontalAlignment = 3
                range.Borders.Color = RGB(0, 0, 0)

                range = oXLWs.Range(oXLWs.Cells(lastrow + 1, 10), oXLWs.Cells(lastrow + 1, 10))
                range.Interior.Color = RGB(211, 211, 211)
                range.Merge()
                range.FormulaR1C1 = " K2 "
                range.HorizontalAlignment = 3
                range.Borders.Color = RGB(0, 0, 0)

            End If


            '------------ Insere a tabela ALINHAMENTO VERTICAL
            DataExtractorAlinhamentoVertical.ExtractDataAlinhamentoVertical(oProfile, stationStart, stationEnd)
            ' The extraction above fills the shared matrices read below. Adding 2 skips the two
            ' header rows, so lastrow is now the first data row; the table border below starts at
            ' lastrow - 2 to take in the header.
            lastrow = lastrow + 2

            'Measure span traço de queda - INICIO
            Dim qualRows As Integer = 0
            Dim costureLinha As Integer = -1 'Inicializa esta variável - Flag
            'Measure span traço de queda - FIM

            Dim i As Integer

            For i = 0 To DataExtractorAlinhamentoVertical.linhaDadosFinais - 1
                ' Columns A to J of each row. Nothing entries in the shared extractor matrices are
                ' replaced in place by "" and 0 before use, so later reads of those arrays also
                ' see the filled values.
                For j = 0 To 9

                    'ROW SPAN - INICIO
                    'Faz validação para remover o bug de não preenchimento 
                    If IsNothing(DataExtractorAlinhamentoVertical.matrizDadosFinais(i, j)) Then
                        DataExtractorAlinhamentoVertical.matrizDadosFinais(i, j) = ""
                    End If

                    If IsNothing(DataExtractorAlinhamentoVertical.matrizDadosFinaisRowSpan(i, j)) Then
                        DataExtractorAlinhamentoVertical.matrizDadosFinaisRowSpan(i, j) = 0
                    End If

                    ' A span of n rows becomes n - 1 extra rows below the current one, so 0 and 1
                    ' both mean a single cell. Example: span 3 at data row i merges rows lastrow+i
                    ' to lastrow+i+2 in that column, and the value is written once into the merged
                    ' cell.
                    qualRows = DataExtractorAlinhamentoVertical.matrizDadosFinaisRowSpan(i, j)

                    If qualRows > 0 Then
                        qualRows = qualRows - 1
                    End If
                    'ROW SPAN - FIM

                    Dim xrange = oXLWs.Range(oXLWs.Cells(lastrow + i, j + 1), oXLWs.Cells(lastrow + i + qualRows, j + 1))

                    'ROW SPAN - INICIO
                    If qualRows > 0 Then
                        xrange.Merge()
                    End If

                    xrange.FormulaR1C1 = DataExtractorAlinhamentoVertical.matrizDadosFinais(i, j)
                    'ROW SPAN - FIM


                    xrange.Font.Size = 10                           ' tamanho fonte 10
                    xrange.Font.Name = "Arial Unicode MS"           ' fonte utilizada Arial Unicode MS
                    xrange.HorizontalAlignment = 3
                    Select Case j
                        Case 0, 5, 6
                            xrange.NumberFormat = "0" 'Formatacao como número     
                        Case 3, 4, 7, 8, 9 'demais colunas
                            xrange.NumberFormat = "#,##0.0000" 'Formatacao como número
                    End Select

                Next
            Next

            Dim range3 As Microsoft.Office.Interop.Excel.Range
            ' range3 covers both header rows and all data rows of columns A to J. With 24 as the
            ' first data row and 4 rows, it is A22:J27.
            range3 = oXLWs.Range(oXLWs.Cells(lastrow - 2, 1), oXLWs.Cells(lastrow + DataExtractorAlinhamentoVertical.linhaDadosFinais - 1, 10))
            range3.Borders.Color = RGB(0, 0, 0)

            range3.BorderAround(XlLineStyle.xlContinuous, XlBorderWeight.xlMedium, XlColorIndex.xlColorIndexAutomatic, XlColorIndex.xlColorIndexAutomatic)
            range3.HorizontalAlignment = 3
            range3.Cells.ColumnWidth = 14


            oXLApp.ActiveWindow.DisplayGridlines = False


            ' Same next-row rule: first data row + row count + 3. With the name in row 20, header
            ' rows 22 and 23, data from 24 and 4 rows, 31 is returned.
            AppendReportAlinhamentoVertical = CStr(lastrow + DataExtractorAlinhamentoVertical.linhaDadosFinais + 3)

        Catch e As Exception
            AppendReportAlinhamentoVertical = e.Message

        Finally
            oXLApp.DisplayAlerts = False
            oXLWb.Save()
            oXLWb.Close()
            oXLApp.Quit()
            releaseObject(oXLApp)
            releaseObject(oXLWb)
            releaseObject(oXLWs)

        End Try

    End Function

    ''' <summary>
    ''' Writes the alignment name, an Estaca/Norte/Este header two rows below it, and the rows of
    ''' DataExtractorHorizontalPorEstaca.matrizDadosFinais as filled by ExtractDataPI. The row
    ''' layout and next-row rule are the same as in AppendReportVerticalPorEstaca, with three
    ''' bordered columns of width 15.
    ''' </summary>
    Public Function AppendReportHorizontalPorEstaca(ByVal oAlignment As AeccAlignment,
                                               ByVal stationStart As Double,
                                               ByVal stationEnd As Double,
                                               ByVal rptName As String,
                                               ByVal lastrow As Long) As String

        Dim oXLApp As Microsoft.Office.Interop.Excel.Application
        Dim oXLWb As Workbook
        Dim oXLWs As Worksheet
        Dim MissingInfo As Object = System.Reflection.Missing.Value

        Try
            'Create instance of Excel
            oXLApp = New Microsoft.Office.Interop.Excel.Application
            oXLApp.Workbooks.Open(rptName)
            oXLWb = oXLApp.Workbooks(1)
            oXLWs = oXLWb.Worksheets(1)

            'Inserindo o Label do bloco de titulo
            PreencheEstilos()

            ' ------------ Insere o label da tabela HORIZONTAL POR ESTACA
            'Vamos inserir o label do alinhamento

            With oXLWs
                .Cells(lastrow, 1).FormulaR1C1 = "Alinhamento: " & oAlignment.Name
                lastrow = lastrow + 2
                .Cells(lastrow, 1).FormulaR1C1 = "Estaca"
                .Cells(lastrow, 2).FormulaR1C1 = "Norte"
                .Cells(lastrow, 3).FormulaR1C1 = "Este"
                Dim range = .Range(.Cells(lastrow, 1), .Cells(lastrow, 3))
                range.Borders.Color = RGB(0, 0, 0)
                range.Interior.Color = RGB(211, 211, 211)
                range.Font.Size = 10
                range.Font.Name = "Arial Unicode MS"
                range.Font.Bold = True
                range.HorizontalAlignment = 3
            End With

            '------------ Insere a tabela ESTACA - NORTE - LESTE
            DataExtractorHorizontalPorEstaca.ExtractDataPI(oAlignment, stationStart, stationEnd)

            ' ExtractDataPI must run first, because linhaDadosFinais and matrizDadosFinais are
            ' shared module state. The first data row is one below the header.
            lastrow = lastrow + 1

            ' Each row fills columns A to C with four decimals, and the station column is also
            ' centred.
            For i = 0 To DataExtractorHorizontalPorEstaca.linhaDadosFinais - 1
                For j = 0 To 2
                    Dim xrange = oXLWs.Cells(i + lastrow, j + 1)
                    xrange.FormulaR1C1 = DataExtractorHorizontalPorEstaca.matrizDadosFinais(i, j)
                    xrange.Font.Size = 10                           ' tamanho fonte 10
                    xrange.Font.Name = "Arial Unicode MS"
                    xrange.NumberFormat = "#,##0.0000"  'Formatacao como número

                    If j = 0 Then ' formata a primeira coluna para centralizado
                        xrange.HorizontalAlignment = 3
                    End If

                Next
            Next

            ' Border range from the header row to the last data row, columns A to C.
            Dim range2 = oXLWs.Range(oXLWs.Cells(lastrow - 1, 1), oXLWs.Cells(lastrow + DataExtractorHorizontalPorEstaca.linhaDadosFinais - 1, 3))

            range2.Borders.Color = RGB(0, 0, 0)

            range2.BorderAround(XlLineStyle.xlContinuous, XlBorderWeight.xlMedium, XlColorIndex.xlColorIndexAutomatic, XlColorIndex.xlColorIndexAutomatic)
            range2.HorizontalAlignment = 3
            range2.Cells.ColumnWidth = 15

            oXLApp.ActiveWindow.DisplayGridlines = False

            ' Example: lastrow 30 puts the header in 32 and the data from 33; 12 rows fill 33 to
            ' 44, and 48 is returned.
            AppendReportHorizontalPorEstaca = CStr(lastrow + DataExtractorHorizontalPorEstaca.linhaDadosFinais + 3)

        Catch e As Exception
            AppendReportHorizontalPorEstaca = e.Message

        Finally
            oXLApp.DisplayAlerts = False
            oXLWb.Save()
            oXLWb.Close()
            oXLApp.Quit()
            releaseObject(oXLApp)
            releaseObject(oXLWb)
            releaseObject(oXLWs)

        End Try

    End Function

    ''' <summary>
    ''' Writes the alignment name and a thirteen-column, two-row header: curve number, PI
    ''' coordinates, azimuth, five coordinate columns and four station columns. It then writes the
    ''' rows of DataExtractorAlinhamentoHorizontal.dadosfinais from ExtractDataPIAlinhHorizontal,
    ''' merging cells downward by dadosfinaisRowSpan. Returns the next table row as text, or the
    ''' exception message.
    ''' </summary>
    Public Function AppendReportAlinhamentoHorizontal(ByVal oAlignment As AeccAlignment,
                                               ByVal stationStart As Double,
                                               ByVal stationEnd As Double,
                                               ByVal rptName As String,
                                               ByVal lastrow As Long) As String
        Dim oXLApp As Microsoft.Office.Interop.Excel.Application
        Dim oXLWb As Workbook
        Dim oXLWs As Worksheet
        Dim MissingInfo As Object = System.Reflection.Missing.Value

        Try
            'Create instance of Excel
            oXLApp = New Microsoft.Office.Interop.Excel.Application
            oXLApp.Workbooks.Open(rptName)
            oXLWb = oXLApp.Workbooks(1)
            oXLWs = oXLWb.Worksheets(1)

            'Inserindo o Label do bloco de titulo
            PreencheEstilos()

            ' ------------ Insere o label da tabela ALINHAMENTO HORIZONTAL
            'Vamos inserir o label do alinhamento
            Dim titulo As String = ""

            With oXLWs
                .Cells(lastrow, 1).FormulaR1C1 = "Alinhamento: " & oAlignment.Name
            End With

            'Insere a tabela
            lastrow = lastrow + 2

            'Primeiro inserimos os títulos
            Dim range As Microsoft.Office.Interop.Excel.Range
            ' The curve-number header spans columns A and B over both header rows; C and D are
            ' each merged over both rows.
            range = oXLWs.Range(oXLWs.Cells(lastrow, 1), oXLWs.Cells(lastrow + 1, 2))
            range.Interior.Color = RGB(211, 211, 211)
            range.Merge()
            range.FormulaR1C1 = " CURVA Nº "
            range.HorizontalAlignment = 3
            range.Borders.Color = RGB(0, 0, 0)

            range = oXLWs.Range(oXLWs.Cells(lastrow, 3), oXLWs.Cells(lastrow + 1, 3))
            range.Interior.Color = RGB(211, 211, 211)
            range.Merge()
            range.FormulaR1C1 = " COORDENADAS PI "
            range.HorizontalAlignment = 3
            range.Borders.Color = RGB(0, 0, 0)


            range = oXLWs.Range(oXLWs.Cells(lastrow, 4), oXLWs.Cells(lastrow + 1, 4))
            range.Interior.Color = RGB(211, 211, 211)
            range.Merge()
            range.FormulaR1C1 = " AZIMUTE "
            range.HorizontalAlignment = 3
            range.Borders.Color = RGB(0, 0, 0)

            range = oXLWs.Range(oXLWs.Cells(lastrow, 5), oXLWs.Cells(lastrow, 9))
            range.Interior.Color = RGB(211, 211, 211)
            range.Merge()
            range.FormulaR1C1 = " COORDENADAS "
            range.HorizontalAlignment = 3
            range.Borders.Color = RGB(0, 0, 0)

            range = oXLWs.Range(oXLWs.Cells(lastrow, 10), oXLWs.Cells(lastrow, 13))
            range.Interior.Color = RGB(211, 211, 211)
            range.Merge()
            range.FormulaR1C1 = " ESTACA "
            range.HorizontalAlignment = 3
            range.Borders.Color = RGB(0, 0, 0)

            Dim j As Integer
            For j = 5 To 13
                Select Case j
                    Case 5
                        titulo = " CC "
                    Case 6
                        titulo = " TE ou PC "
                    Case 7
                        titulo = " EC "
                    Case 8
                        titulo = " CE "
                    Case 9
                        titulo = " ET ou PT "
                    Case 10
                        titulo = " INICIAL/TE/PC "
                    Case 11
                        titulo = " EC "
                    Case 12
                        titulo = " CE "
                    Case 13
                        titulo = " ET/PT/FIM "
                End Select

                range = oXLWs.Range(oXLWs.Cells(lastrow + 1, j), oXLWs.Cells(lastrow + 1, j))
                range.Interior.Color = RGB(211, 211, 211)
                range.FormulaR1C1 = titulo
                range.HorizontalAlignment = 3
                range.Borders.Color = RGB(0, 0, 0)
            Next

            '------------ Insere a tabela ALINHAMENTO HORIZONTAL
            DataExtractorAlinhamentoHorizontal.ExtractDataPIAlinhHorizontal(oAlignment, stationStart, stationEnd)
            ' The header rows are skipped, so lastrow is the first data row. linhaFinal is shared
            ' with ExtractDataPIAlinhHorizComplementar, so it holds this table's row count only
            ' because this extraction has just run.
            lastrow = lastrow + 2


            'Measure span traço de queda - INICIO
            Dim qualRows As Integer = 0
            Dim costureLinha As Integer = -1 'Inicializa esta variável - Flag
            'Measure span traço de queda - FIM

            For i = 0 To DataExtractorAlinhamentoHorizontal.linhaFinal - 1
                ' Columns A to M. Nothing entries of the shared matrices become "" and 0 in place,
                ' and a span of n rows merges n rows downward, as in
                ' AppendReportAlinhamentoVertical.
                For j = 0 To 12

                    'ROW SPAN - INICIO
                    'Faz validação para remover o bug de não preenchimento 
                    If IsNothing(DataExtractorAlinhamentoHorizontal.dadosfinais(i, j)) Then
                        DataExtractorAlinhamentoHorizontal.dadosfinais(i, j) = ""
                    End If

                    If IsNothing(DataExtractorAlinhamentoHorizontal.dadosfinaisRowSpan(i, j)) Then
                        DataExtractorAlinhamentoHorizontal.dadosfinaisRowSpan(i, j) = 0
                    End If

                    qualRows = DataExtractorAlinhamentoHorizontal.dadosfinaisRowSpan(i, j)

                    If qualRows > 0 Then
                        qualRows = qualRows - 1
                    End If


                    Dim xrange = oXLWs.Range(oXLWs.Cells(lastrow + i, j + 1), oXLWs.Cells(lastrow + i + qualRows, j + 1))
                    'ROW SPAN

                    If qualRows > 0 Then
                        xrange.Merge()
                    End If

                    xrange.FormulaR1C1 = DataExtractorAlinhamentoHorizontal.dadosfinais(i, j)
                    xrange.Font.Size = 10                           ' tamanho fonte 10
                    xrange.Font.Name = "Arial Unicode MS"
                    xrange.HorizontalAlignment = 3

                    Select Case j + 1
                        Case 1
                            'Não altera o formato
                        Case 3, 5, 6, 7, 8, 9 'demais colunas
                            xrange.NumberFormat = "#,##0.0000"  'Formatacao como número
                    End Select
                Next
            Next

            Dim range3 As Microsoft.Office.Interop.Excel.Range
            ' Every column gets width 14; then column C, holding the PI coordinates, is widened to
            ' 18 over the same rows.
            range3 = oXLWs.Range(oXLWs.Cells(lastrow - 2, 1), oXLWs.Cells(lastrow + DataExtractorAlinhamentoHorizontal.linhaFinal - 1, 13))
            range3.Borders.Color = RGB(0, 0, 0)

            range3.BorderAround(XlLineStyle.xlContinuous, XlBorderWeight.xlMedium, XlColorIndex.xlColorIndexAutomatic, XlColorIndex.xlColorIndexAutomatic)
            range3.HorizontalAlignment = 3
            range3.Cells.ColumnWidth = 14

            range3 = oXLWs.Range(oXLWs.Cells(lastrow - 2, 3), oXLWs.Cells(lastrow + DataExtractorAlinhamentoHorizontal.linhaFinal - 1, 3))
            range3.Cells.ColumnWidth = 18


            oXLApp.ActiveWindow.DisplayGridlines = False


            ' First data row + row count + 3, as in the other tables.
            AppendReportAlinhamentoHorizontal = CStr(lastrow + DataExtractorAlinhamentoHorizontal.linhaFinal + 3)

        Catch e As Exception
            AppendReportAlinhamentoHorizontal = e.Message

        Finally
            oXLApp.DisplayAlerts = False
            oXLWb.Save()
            oXLWb.Close()
            oXLApp.Quit()
            releaseObject(oXLApp)
            releaseObject(oXLWb)
            releaseObject(oXLWs)

        End Try
    End Function

    ''' <summary>
    ''' Writes the alignment name and a two-row header, then the rows of
    ''' DataExtractorAlinhamentoHorizontal.matrizFinalPE from ExtractDataPIAlinhHorizComplementar,
    ''' merging cells downward by matrizFinalPERowSpan. In the header, curve number and deflection
    ''' span both rows, seven transition-curve columns fill C to I, and four circular-curve columns
    ''' fill J to M. Returns the next table row as text, or the exception message.
    ''' </summary>
    Public Function AppendReportAlinhamentoHorizontalComplementar(ByVal oAlignment As AeccAlignment,
                                                           ByVal stationStart As Double,
                                                           ByVal stationEnd As Double,
                                                           ByVal rptName As String,
                                                           ByVal lastrow As Long) As String

        Dim oXLApp As Microsoft.Office.Interop.Excel.Application
        Dim oXLWb As Workbook
        Dim oXLWs As Worksheet
        Dim MissingInfo As Object = System.Reflection.Missing.Value

        Try
            'Create instance of Excel
            oXLApp = New Microsoft.Office.Interop.Excel.Application
            oXLApp.Workbooks.Open(rptName)
            oXLWb = oXLApp.Workbooks(1)
            oXLWs = oXLWb.Worksheets(1)

            'Inserindo o Label do bloco de titulo
            PreencheEstilos()

            'Insere o label da tabela
            Dim titulo As String = ""

            With oXLWs
                .Cells(lastrow, 1).FormulaR1C1 = "Alinhamento: " & oAlignment.Name
            End With

            lastrow = lastrow + 2

            'Primeiro inserimos os títulos
            Dim range As Microsoft.Office.Interop.Excel.Range
            range = oXLWs.Range(oXLWs.Cells(lastrow, 1), oXLWs.Cells(lastrow + 1, 1))
            range.Interior.Color = RGB(211, 211, 211)
            range.Merge()
            range.FormulaR1C1 = " Curva Nº "
            range.HorizontalAlignment = 3
            range.Borders.Color = RGB(0, 0, 0)

            range = oXLWs.Range(oXLWs.Cells(lastrow, 2), oXLWs.Cells(lastrow + 1, 2))
            range.Interior.Color = RGB(211, 211, 211)
            range.Merge()
            range.FormulaR1C1 = " Deflexão "
            range.HorizontalAlignment = 3
            range.Borders.Color = RGB(0, 0, 0)

            range = oXLWs.Range(oXLWs.Cells(lastrow, 3), oXLWs.Cells(lastrow, 9))
            range.Interior.Color = RGB(211, 211, 211)
            range.Merge()
            range.FormulaR1C1 = " Curva de Transição "
            range.HorizontalAlignment = 3
            range.Borders.Color = RGB(0, 0, 0)

            range = oXLWs.Range(oXLWs.Cells(lastrow, 10), oXLWs.Cells(lastrow, 13))
            range.Interior.Color = RGB(211, 211, 211)
            range.Merge()
            range.FormulaR1C1 = " Curva Circular "
            range.HorizontalAlignment = 3
            range.Borders.Color = RGB(0, 0, 0)

            Dim j As Integer
            For j = 3 To 13
                Select Case j
                    Case 3
                        titulo = " Lc "
                    Case 4
                        titulo = " Ang. Espiral "
                    Case 5
                        titulo = " Xc "
                    Case 6
                        titulo = " Yc "
                    Case 7
                        titulo = " TI "
                    Case 8
                        titulo = " Tc "
                    Case 9
                        titulo = " Ts "
                    Case 10
                        titulo = " R "
                    Case 11
                        titulo = " Ac "
                    Case 12
                        titulo = " T "
                    Case 13
                        titulo = " D "
                End Select

                range = oXLWs.Range(oXLWs.Cells(lastrow + 1, j), oXLWs.Cells(lastrow + 1, j))
                range.Interior.Color = RGB(211, 211, 211)
                range.FormulaR1C1 = titulo
                range.HorizontalAlignment = 3
                range.Borders.Color = RGB(0, 0, 0)
            Next

            '------------ Insere a tabela ALINHAMENTO HORIZONTAL COMPLEMENTAR
            DataExtractorAlinhamentoHorizontal.ExtractDataPIAlinhHorizComplementar(oAlignment, stationStart, stationEnd)
            ' lastrow is now the first data row. linhaFinal was just set by
            ' ExtractDataPIAlinhHorizComplementar, not by the other horizontal extraction that
            ' shares it.
            lastrow = lastrow + 2

            'Measure span traço de queda - INICIO
            Dim qualRows As Integer = 0
            Dim costureLinha As Integer = -1 'Inicializa esta variável - Flag
            'Measure span traço de queda - FIM

            For i = 0 To DataExtractorAlinhamentoHorizontal.linhaFinal - 1
                ' Each row writes matrizFinalPE entries 0 to 14 into sheet columns A to O, with
                ' the same Nothing handling and row spans as the other tables.
                For j = 0 To 14

                    'ROW SPAN - INICIO
                    'Faz validação para remover o bug de não preenchimento 
                    If IsNothing(DataExtractorAlinhamentoHorizontal.matrizFinalPE(i, j)) Then
                        DataExtractorAlinhamentoHorizontal.matrizFinalPE(i, j) = ""
                    End If

                    If IsNothing(DataExtractorAlinhamentoHorizontal.matrizFinalPERowSpan(i, j)) Then
                        DataExtractorAlinhamentoHorizontal.matrizFinalPERowSpan(i, j) = 0
                    End If

                    qualRows = DataExtractorAlinhamentoHorizontal.matrizFinalPERowSpan(i, j)

                    If qualRows > 0 Then
                        qualRows = qualRows - 1
                    End If


                    Dim xrange = oXLWs.Range(oXLWs.Cells(lastrow + i, j + 1), oXLWs.Cells(lastrow + i + qualRows, j + 1))
                    'ROW SPAN

                    If qualRows > 0 Then
                        xrange.Merge()
                    End If

                    xrange.FormulaR1C1 = DataExtractorAlinhamentoHorizontal.matrizFinalPE(i, j)
                    xrange.Font.Size = 10                           ' tamanho fonte 10
                    xrange.Font.Name = "Arial Unicode MS"
                    xrange.HorizontalAlignment = 3

                    Select Case j + 1
                        Case 1, 3
                            xrange.NumberFormat = "0" 'Formatacao como número
                        Case 5, 6, 7, 8, 10, 12, 13 'demais colunas
                            xrange.NumberFormat = "#,##0.000"  'Formatacao como número
                        Case 9
                            xrange.NumberFormat = "#,##0.00"  'Formatacao como número
                    End Select
                Next
            Next

            Dim range3 As Microsoft.Office.Interop.Excel.Range
            ' Borders and width 12 over the header and data rows, columns A to M.
            range3 = oXLWs.Range(oXLWs.Cells(lastrow - 2, 1), oXLWs.Cells(lastrow + DataExtractorAlinhamentoHorizontal.linhaFinal - 1, 13))
            range3.Borders.Color = RGB(0, 0, 0)

            range3.BorderAround(XlLineStyle.xlContinuous, XlBorderWeight.xlMedium, XlColorIndex.xlColorIndexAutomatic, XlColorIndex.xlColorIndexAutomatic)
            range3.HorizontalAlignment = 3
            range3.Cells.ColumnWidth = 12


            oXLApp.ActiveWindow.DisplayGridlines = False


            ' First data row + row count + 3, as in the other tables.
            AppendReportAlinhamentoHorizontalComplementar = CStr(lastrow + DataExtractorAlinhamentoHorizontal.linhaFinal + 3)

        Catch e As Exception
            AppendReportAlinhamentoHorizontalComplementar = e.Message

        Finally
            oXLApp.DisplayAlerts = False
            oXLWb.Save()
            oXLWb.Close()
            oXLApp.Quit()
            releaseObject(oXLApp)
            releaseObject(oXLWb)
            releaseObject(oXLWs)

        End Try

    End Function

    ''' <summary>
    ''' Builds one service-note block per key of g_oSlopeStakeData in the matrizExcel buffer, then
    ''' writes the whole buffer to the sheet in one pass. Returns, as text, the next free row, or
    ''' the exception message on failure.
    ''' </summary>
    Public Function AppendReportNotaDeServicoCanal(ByVal oCorridor As AeccCorridor,
                                                    ByVal oBaseline As AeccBaseline,
                                                    ByVal oSampleLineGroup As AeccSampleLineGroup,
                                               ByVal stationStart As Double,
                                               ByVal stationEnd As Double,
                                               ByVal rptName As String,
                                               ByVal sCodeName As String,
                                               ByVal lastrow As Long) As String


        Dim oXLApp As Microsoft.Office.Interop.Excel.Application
        Dim oXLWb As Workbook
        Dim oXLWs As Worksheet

        Dim MissingInfo As Object = System.Reflection.Missing.Value

        Try

            ' Reset on each call, because WriteStationBlock only ever raises these values, and the
            ' buffer too, since a previous call's cells and tags would show in this report.
            matrizExcelLastCol1 = 0
            matrizExcelLastCol2 = 0
            matrizExcelLastLin = 0
            Array.Clear(matrizExcel, 0, matrizExcel.Length)

            'Create instance of Excel
            oXLApp = New Microsoft.Office.Interop.Excel.Application
            oXLApp.Workbooks.Open(rptName)
            oXLWb = oXLApp.Workbooks(1)
            oXLWs = oXLWb.Worksheets(1)

            'Inserindo o Label do bloco de titulo
            PreencheEstilos()

            ' ------------ Insere o label da tabela NOTA DE SERVIÇO
            Dim titulo As String = ""

            ' local_Lastrow carries the row through WriteStationBlock. Each station takes five
            ' rows: the station label, three data rows and a blank row. With lastrow 10 and three
            ' stations, the blocks start at 10, 15 and 20, and 25 is returned.
            local_Lastrow = lastrow
            lastrow = lastrow + 2
            Dim oAlignment As AeccAlignment = oCorridor.Baselines.Item(0).Alignment

            '----------- CANAL
            ' ------------ Insere a tabela NOTA DE SERVIÇO


            DataExtractorNotaDeServico.ExtractDataNSCanal(oCorridor, oBaseline, oSampleLineGroup, stationStart, stationEnd, sCodeName)

            Dim targetStation As Double
            Dim controle As Integer

            ' Keys is read once and indexed by position. Each key is a station used to fetch that
            ' station's data in AppendSingleTable, so the blocks appear in key order.
            Dim estacas As Object = DataExtractorNotaDeServico.g_oSlopeStakeData.Keys()

            For controle = 0 To DataExtractorNotaDeServico.g_oSlopeStakeData.Count - 1
                targetStation = CDbl(estacas(controle))
                ' Each call appends one block to matrizExcel and advances local_Lastrow; oXLWs is
                ' passed along, but the sheet is written only by preencheExcel.
                AppendSingleTable(oCorridor, targetStation, oXLWs)
            Next

            ' Nothing reaches the sheet until every station is in the buffer, because
            ' preencheExcel needs the widest axis column over all stations to line the blocks up.
            preencheExcel(oXLWs)
            oXLApp.ActiveWindow.DisplayGridlines = False

            AppendReportNotaDeServicoCanal = local_Lastrow.ToString

        Catch e As Exception
            AppendReportNotaDeServicoCanal = e.Message

        Finally
            oXLApp.DisplayAlerts = False
            oXLWb.Save()
            oXLWb.Close()
            oXLApp.Quit()
            releaseObject(oXLApp)
            releaseObject(oXLWb)
            releaseObject(oXLWs)

        End Try

    End Function

    ''' <summary>
    ''' Writes one station of g_oSlopeStakeData as matrizNSExcel rows 0 to 2 (point code, distance
    ''' and elevation, each with its unit "m", left to right) and hands them to WriteStationBlock
    ''' with the station label. When no point lies on the axis, one is added at "0m" with the
    ''' section's elevation there, taken between its two neighbours. Each row array holds a label
    ''' first and two empty cells last, since WriteOneTableRow copies from index 1 to UBound - 1
    ''' and WriteStationBlock scans columns 0 to UBound - 2.
    ''' </summary>
    Private Sub AppendSingleTable(ByVal oCorridor As AeccCorridor, ByVal targetStation As Double, ByVal oXLWs As Worksheet)

        ' dados is indexed by nLeftIndex and nRightIndex for the point list of each side. Each
        ' point is itself indexed by nCodeIndex, nOffsetIndex and nElevIndex.
        Dim dados As Object = DataExtractorNotaDeServico.g_oSlopeStakeData.Item(targetStation)
        ' The left points are reversed and the right points appended, giving one list that the
        ' axis check below scans in order.
        Dim pontos As New List(Of Object)(CType(dados(DataExtractorNotaDeServico.nLeftIndex), Object()).Reverse())
        pontos.AddRange(dados(DataExtractorNotaDeServico.nRightIndex))

        Const nOff As Integer = DataExtractorNotaDeServico.nOffsetIndex
        Const nElev As Integer = DataExtractorNotaDeServico.nElevIndex
        ' controle is the first point with a non-negative offset, or -1 if there is none. An axis
        ' point is added only when a point lies before it and neither of the pair rounds to offset
        ' 0 at three decimals. Example: offsets -3.2, -1.5, 2.0, 4.1 give controle 2, and EIXO is
        ' inserted at index 2 with the elevation CotaNoEixo returns for the -1.5 and 2.0 points.
        ' Offsets -1.5, 0.0, 2.0 keep the existing 0.0 point instead.
        Dim controle As Integer = pontos.FindIndex(Function(p) p(nOff) >= 0)
        If controle > 0 AndAlso Math.Round(pontos(controle)(nOff), 3) <> 0 AndAlso Math.Round(pontos(controle - 1)(nOff), 3) <> 0 Then
            ' eixo gets indices 0 to nSlopeIndex; every field other than code, offset and
            ' elevation stays Nothing.
            Dim eixo(DataExtractorNotaDeServico.nSlopeIndex) As Object
            eixo(DataExtractorNotaDeServico.nCodeIndex) = "EIXO"
            eixo(nOff) = 0.0
            eixo(nElev) = DataExtractorNotaDeServico.CotaNoEixo(pontos(controle - 1), pontos(controle))
            pontos.Insert(controle, eixo)
        End If

        ' Each row array has pontos.Count + 3 cells: the label at 0, the points at 1 to Count, and
        ' two empty cells. Four points give indices 0 to 6.
        Dim arrPontos(pontos.Count + 2) As String
        Dim arrDist(pontos.Count + 2) As String
        Dim arrCota(pontos.Count + 2) As String
        arrPontos(0) = "Pto."
        arrDist(0) = "Dist"
        arrCota(0) = "Cota"
        For controle = 0 To pontos.Count - 1
            arrPontos(controle + 1) = pontos(controle)(DataExtractorNotaDeServico.nCodeIndex)
            arrDist(controle + 1) = FormataMetros(pontos(controle)(nOff))
            arrCota(controle + 1) = FormataMetros(pontos(controle)(nElev))
        Next

        ' Cleared so that columns left over from a previous, wider station never reach
        ' WriteStationBlock.
        Array.Clear(DataExtractorNotaDeServico.matrizNSExcel, 0, DataExtractorNotaDeServico.matrizNSExcel.Length)
        WriteOneTableRow(arrPontos, 0)
        WriteOneTableRow(arrDist, 1)
        WriteOneTableRow(arrCota, 2)
        ' arrDist is passed only for its upper bound; the station string comes from the first
        ' baseline's alignment.
        WriteStationBlock(arrDist, 0, oCorridor.Baselines.Item(0).Alignment.GetStationStringWithEquations(targetStation))
    End Sub

    ''' <summary>
    ''' Three decimals with a period and the unit "m"; zero is written "0m", the axis mark.
    ''' </summary>
    Private Function FormataMetros(ByVal valor As Double) As String
        ' Rounding comes first, so values such as 0.0004 or -0.0004 print as "0m", which
        ' WriteStationBlock looks for to find the axis column. -1.23456 prints as "-1.235m".
        valor = Math.Round(valor, 3)
        If valor = 0 Then Return "0m"
        ' InvariantCulture keeps the period as decimal separator, which Val in WriteStationBlock
        ' reads whatever the machine's culture.
        Return valor.ToString("0.000", Globalization.CultureInfo.InvariantCulture) & "m"
    End Function

    ''' <summary>
    ''' Copies arrData from index 1 to UBound - 1 into row controle2 of matrizNSExcel, starting at
    ''' column 1, so column 0 stays free for the row label. Example: an array with upper bound 6
    ''' fills columns 1 to 5. controle2 is saved in controle3 because the loop reuses it as its
    ''' counter.
    ''' </summary>
    Private Sub WriteOneTableRow(ByVal arrData As Object, ByVal controle2 As Integer)

        Dim controle4 As Integer
        Dim controle3 As Integer

        controle3 = controle2
        controle4 = 1
        For controle2 = LBound(arrData) + 1 To UBound(arrData) - 1
            DataExtractorNotaDeServico.matrizNSExcel(controle3, controle4) = arrData(controle2)
            controle4 = controle4 + 1
        Next
    End Sub

    ''' <summary>
    ''' Turns the three rows in matrizNSExcel into one service-note block. It copies the filled
    ''' columns into matriz2, sorts them by distance, marks the OFFSET and EIXO points, numbers the
    ''' other points outward from the axis and strips the "m" units. It then places the block in
    ''' matrizExcel at local_Lastrow with its tags. arrData supplies only the column count.
    ''' Afterwards local_Lastrow points five rows below the block's start, and matrizExcelLastLin
    ''' matches it.
    ''' </summary>
    Private Sub WriteStationBlock(ByVal arrData As Object, ByVal controle2 As Integer, ByVal estaca As String)

        Dim controle4 As Integer = 1

        Dim linha As Long
        Dim indice As Long
        Dim contador1 As Integer
        Dim contador2 As Integer
        Dim contador3 As Integer
        Dim contador4 As Integer
        Dim contador5 As Integer
        Dim contador7 As Integer

        DataExtractorNotaDeServico.matriz2(0, 0) = "Pto."
        DataExtractorNotaDeServico.matriz2(1, 0) = "Dist"
        DataExtractorNotaDeServico.matriz2(2, 0) = "Cota"

        ' TESTE DE QUEDA
        ' Copia para a matriz2 somente as colunas preenchidas
        For linha = 0 To 2

            ' A column is dropped only when all three rows are empty there. Nothing compares equal
            ' to "" here, so column 0, cleared earlier, is always dropped. Indices 0 to UBound - 2
            ' are scanned, which for Count points is 0 to Count. contaColuna is reset for each row
            ' and ends as the number of kept columns, the same for every row.
            indice = 0
            controle4 = 1
            DataExtractorNotaDeServico.contaColuna = 0
            Do While indice < UBound(arrData) - 1
                If DataExtractorNotaDeServico.matrizNSExcel(0, indice) = "" And DataExtractorNotaDeServico.matrizNSExcel(1, indice) = "" And DataExtractorNotaDeServico.matrizNSExcel(2, indice) = "" Then
                    indice = indice + 1
                Else
                    DataExtractorNotaDeServico.matriz2(linha, controle4) = DataExtractorNotaDeServico.matrizNSExcel(linha, indice)
                    indice = indice + 1
                    controle4 = controle4 + 1
                    DataExtractorNotaDeServico.contaColuna = DataExtractorNotaDeServico.contaColuna + 1
                End If
            Loop
        Next

        ' Bubble sort on distance, ascending. Each comparison strips the trailing "m", parses with
        ' Val and swaps all three rows of two adjacent columns. Example: "2.000m", "-1.500m", "0m"
        ' end as -1.5, 0, 2 after the first pass. Up to contaColuna - 1 passes run, each one
        ' comparing one pair fewer.
        indice = DataExtractorNotaDeServico.contaColuna

        'Loop com condicao - inicio
        Do Until indice <= 1
            For contador1 = 1 To indice - 1

                Dim valor1 As String = DataExtractorNotaDeServico.matriz2(1, contador1)
                Dim contador1length As Integer = Len(valor1)
                Dim contador1string As String = Mid(valor1, 1, contador1length - 1)
                Dim contador1val As Double = Val(contador1string)

                valor1 = DataExtractorNotaDeServico.matriz2(1, contador1 + 1)
                contador1length = Len(valor1)
                contador1string = Mid(valor1, 1, contador1length - 1)
                Dim contador2val As Double = Val(contador1string)

                If contador1val > contador2val Then
                    Dim aux As String = DataExtractorNotaDeServico.matriz2(0, contador1)
                    Dim bux As String = DataExtractorNotaDeServico.matriz2(1, contador1)
                    Dim cux As String = DataExtractorNotaDeServico.matriz2(2, contador1)
                    DataExtractorNotaDeServico.matriz2(0, contador1) = DataExtractorNotaDeServico.matriz2(0, contador1 + 1)
                    DataExtractorNotaDeServico.matriz2(1, contador1) = DataExtractorNotaDeServico.matriz2(1, contador1 + 1)
                    DataExtractorNotaDeServico.matriz2(2, contador1) = DataExtractorNotaDeServico.matriz2(2, contador1 + 1)
                    DataExtractorNotaDeServico.matriz2(0, contador1 + 1) = aux
                    DataExtractorNotaDeServico.matriz2(1, contador1 + 1) = bux
                    DataExtractorNotaDeServico.matriz2(2, contador1 + 1) = cux
                End If
            Next
            indice = indice - 1
        Loop

        'Loop com condicao - fim
        'Tratamento do lixo gerado no extrator
        For contador1 = UBound(arrData) - 1 To 1 Step -1
            ' Extractor points coded "Daylight" are relabelled OFFSET; the first two OFFSET
            ' columns mark the ends used by the numbering below.
            If DataExtractorNotaDeServico.matriz2(0, contador1) = "Daylight" Then DataExtractorNotaDeServico.matriz2(0, contador1) = "OFFSET"
        Next

        'Zero a variável - início
        contador1 = -1
        ' -1 means not found. contador1 and contador2 are the first and second OFFSET columns, and
        ' contador3 is the axis column; contador5 and contador7 start at 0 as declared.
        contador2 = -1
        contador3 = -1

        'Encontra os pontos principais na matriz
        For contador4 = 1 To DataExtractorNotaDeServico.contaColuna
            'Ponto principal OFFSET = -1 e EIXO = 0 
            If DataExtractorNotaDeServico.matriz2(0, contador4) = "OFFSET" And contador5 = 1 Then
                ' The second-OFFSET test runs before the first-OFFSET test, so one column never
                ' fills both; OFFSET columns after the second are ignored.
                contador2 = contador4
                contador5 = contador5 + 1
            End If
            If DataExtractorNotaDeServico.matriz2(0, contador4) = "OFFSET" And contador5 = 0 Then
                contador1 = contador4
                contador5 = contador5 + 1
            End If

            'Validação se encontrou valor negativo em alguma estaca para tratamento especifco
            Dim valor1 As String = DataExtractorNotaDeServico.matriz2(1, contador4)
            Dim contador1length As Integer = Len(valor1)
            Dim contador1string As String = Mid(valor1, 1, contador1length - 1)

            Dim distancia As Double = Val(contador1string)

            ' contador7 ends as the last column with a negative distance, which after the sort is
            ' the column just before the first non-negative one. A "0m" column resets it to -1, so
            ' it matters only when no axis point exists.
            If distancia < 0.0 Then
                contador7 = contador4
            End If


            ' The "0m" column is the axis; its code becomes EIXO whatever the extractor wrote
            ' there.
            If DataExtractorNotaDeServico.matriz2(1, contador4) = "0m" Then
                contador3 = contador4
                DataExtractorNotaDeServico.matriz2(0, contador4) = "EIXO"
                contador7 = -1
            End If

            'Remove o "m" do final do valor da estaca
            valor1 = DataExtractorNotaDeServico.matriz2(1, contador4)
            ' Distance and elevation lose their last character, the "m", so that preencheCells can
            ' treat them as numbers: "-1.235m" becomes "-1.235".
            contador1length = Len(valor1)
            contador1string = Mid(valor1, 1, contador1length - 1)
            DataExtractorNotaDeServico.matriz2(1, contador4) = contador1string

            valor1 = DataExtractorNotaDeServico.matriz2(2, contador4)
            contador1length = Len(valor1)
            contador1string = Mid(valor1, 1, contador1length - 1)
            DataExtractorNotaDeServico.matriz2(2, contador4) = contador1string
        Next
        'Encontra os pontos principais na matriz - fim

        'Preenche a matriz com a numeração dos pontos a partir do eixo em ordem crescente - início
        If contador3 > 0 Then
            ' With both OFFSET columns, points between the first OFFSET and the axis count down to
            ' 1 toward the axis, and points between the axis and the second OFFSET count up from
            ' 1. Example: OFFSET in column 1, points in 2 and 3, EIXO in 4, points in 5 and 6,
            ' OFFSET in 7 gives OFFSET, 2, 1, EIXO, 1, 2, OFFSET.
            If contador1 > 0 And contador2 > 0 Then

                indice = contador3 - contador1 - 1
                For contador4 = contador1 + 1 To contador3 - 1
                    DataExtractorNotaDeServico.matriz2(0, contador4) = indice
                    indice = indice - 1
                Next

                indice = 1
                For contador4 = contador3 + 1 To contador2 - 1
                    DataExtractorNotaDeServico.matriz2(0, contador4) = indice
                    indice = indice + 1
                Next
            End If

            ' With no OFFSET, every column is numbered by how many columns it lies from the axis.
            ' Example: EIXO in column 3 of 5 gives 2, 1, EIXO, 1, 2.
            If contador1 < 0 And contador2 < 0 Then

                indice = contador3 - 1
                For contador4 = 1 To DataExtractorNotaDeServico.contaColuna
                    If contador4 <> contador3 Then
                        DataExtractorNotaDeServico.matriz2(0, contador4) = indice
                    End If
                    If contador4 = contador3 Then
                        DataExtractorNotaDeServico.matriz2(0, contador4) = "EIXO"
                    End If
                    If contador4 < contador3 Then
                        indice = indice - 1
                    End If
                    If contador4 = contador3 Then
                        indice = indice + 1
                    End If
                    If contador4 > contador3 Then
                        indice = indice + 1
                    End If
                Next
            End If

            ' One OFFSET right of the axis: columns 1 up to the axis count down to 1, and columns
            ' between the axis and that OFFSET count up from 1. Columns beyond the OFFSET keep
            ' their codes.
            If contador1 > 0 And contador1 > contador3 And contador2 < 0 Then

                indice = contador3 - 1
                For contador4 = 1 To contador3 - 1
                    DataExtractorNotaDeServico.matriz2(0, contador4) = indice
                    indice = indice - 1
                Next
                indice = 1

                For contador4 = contador3 + 1 To contador1 - 1
                    DataExtractorNotaDeServico.matriz2(0, contador4) = indice
                    indice = indice + 1
                Next
            End If

            ' One OFFSET left of the axis: columns between it and the axis are numbered downward
            ' from contador3 - 1, and columns from the axis up to contaColuna - 1 upward from 1.
            If contador1 > 0 And contador1 < contador3 And contador2 < 0 Then

                indice = contador3 - 1
                For contador4 = contador1 + 1 To contador3 - 1
                    DataExtractorNotaDeServico.matriz2(0, contador4) = indice
                    indice = indice - 1
                Next
                indice = 1

                For contador4 = contador3 + 1 To DataExtractorNotaDeServico.contaColuna - 1
                    DataExtractorNotaDeServico.matriz2(0, contador4) = indice
                    indice = indice + 1
                Next
            End If
        End If
        'Preenche a matriz com a numeração dos pontos a partir do eixo em ordem crescente - fim

        '####################################################################################
        'tratamento - INICIO - estaca zero do eixo não encontrada
        '####################################################################################
        If contador7 > 0 And contador3 < 0 Then

            ' Ponto principal OFFSET = -1 e EIXO = 0 
            If contador1 > 0 And contador2 > 0 Then
                ' No axis point but negative distances, so contador7 takes the axis role. Example
                ' with both OFFSETs: OFFSET in 1, negatives in 2 and 3, positives in 4 and 5,
                ' OFFSET in 6. The first loop writes 2, 1, 0 into columns 2 to 4; the second
                ' rewrites column 4 as 1 and column 5 as 2, giving 2, 1, 1, 2.
                indice = contador7 - contador1
                For contador4 = contador1 + 1 To contador7 + 1

                    DataExtractorNotaDeServico.matriz2(0, contador4) = indice
                    indice = indice - 1

                Next

                indice = 1
                For contador4 = contador7 + 1 To contador2 - 1
                    DataExtractorNotaDeServico.matriz2(0, contador4) = indice
                    indice = indice + 1
                Next
            End If

            If contador1 < 0 And contador2 < 0 Then

                ' Without OFFSET, columns 1 to contador7 count down to 1 and the rest count up
                ' from 1. With contador7 at 2 of 4 columns this gives 2, 1, 1, 2.
                indice = contador7
                For contador4 = 1 To contador7
                    DataExtractorNotaDeServico.matriz2(0, contador4) = indice
                    indice = indice - 1
                Next

                indice = 1
                For contador4 = contador7 + 1 To DataExtractorNotaDeServico.contaColuna
                    DataExtractorNotaDeServico.matriz2(0, contador4) = indice
                    indice = indice + 1
                Next

            End If

            If contador1 > 0 And contador1 > contador7 And contador2 < 0 Then

                ' OFFSET right of the last negative: one counter runs over columns 1 to contador1
                ' - 1. It falls before contador7, holds at contador7 and rises after it. With
                ' contador7 at 2 and the OFFSET in 5, this gives 2, 1, 1, 2.
                indice = contador7
                For contador4 = 1 To contador1 - 1
                    DataExtractorNotaDeServico.matriz2(0, contador4) = indice
                    If contador4 < contador7 Then
                        indice = indice - 1
                    End If
                    If contador4 > contador7 Then
                        indice = indice + 1
                    End If
                Next

            End If

            If contador1 > 0 And contador1 < contador7 And contador2 < 0 Then

                ' OFFSET left of the last negative: columns after the OFFSET up to contador7 count
                ' down from contador7 - 1, and the columns after contador7 count up from 1.
                indice = contador7 - 1
                For contador4 = contador1 + 1 To contador7
                    DataExtractorNotaDeServico.matriz2(0, contador4) = indice
                    indice = indice - 1
                Next

                indice = 1
                For contador4 = contador7 + 1 To DataExtractorNotaDeServico.contaColuna
                    DataExtractorNotaDeServico.matriz2(0, contador4) = indice
                    indice = indice + 1
                Next
            End If

        End If
        '####################################################################################
        'tratamento - FIM 
        '####################################################################################

        DataExtractorNotaDeServico.matrizNSExcel(0, 0) = "Pto."
        ' Labels restored in column 0 of matrizNSExcel; matriz2 column 0 already holds them for
        ' the copy below.
        DataExtractorNotaDeServico.matrizNSExcel(1, 0) = "Dist"
        DataExtractorNotaDeServico.matrizNSExcel(2, 0) = "Cota"

        matrizExcel(local_Lastrow, 1, 0) = "Estaca:"
        ' Station row: "Estaca:" in buffer column 1 with tag C, and the station string in column 2
        ' with tag D. preencheCells writes these to columns A and B whatever the axis shift.
        matrizExcel(local_Lastrow, 1, 1) = "C"

        ' Every occurrence of DLLC3DDLLCommands.rplDe in the station string is replaced by
        ' rplPara.
        matrizExcel(local_Lastrow, 2, 0) = estaca.Replace(DLLC3DDLLCommands.rplDe, DLLC3DDLLCommands.rplPara)
        matrizExcel(local_Lastrow, 2, 1) = "D"
        local_Lastrow = local_Lastrow + 1

        contador4 = 0
        For contador3 = 0 To 2
            For contador5 = 0 To DataExtractorNotaDeServico.contaColuna
                ' matriz2 columns 0 to contaColuna become buffer columns 1 to contaColuna + 1 on
                ' the three rows below the station row. Only the point-code row is tagged E, which
                ' gives its numbers a whole-number format.
                matrizExcel(local_Lastrow + contador3, contador5 + 1, 0) = DataExtractorNotaDeServico.matriz2(contador3, contador5)
                If contador3 = 0 Then
                    matrizExcel(local_Lastrow + contador3, contador5 + 1, 1) = "E"
                End If

                ' matrizExcelLastCol1 é o número da coluna onde ficará a coluna com EIXO, elas ficam sempre a esquerda
                If matrizExcel(local_Lastrow + contador3, contador5 + 1, 0) = "EIXO" Then
                    ' matrizExcelLastCol1 ends as the largest buffer column holding EIXO over all
                    ' stations so far; for example, EIXO in matriz2 column 4 gives 5.
                    If matrizExcelLastCol1 < contador5 Then
                        matrizExcelLastCol1 = contador5 + 1
                    End If
                End If

                ' a cada loop substituirá para o maior número de colunas
                If matrizExcelLastCol2 < contador5 Then
                    ' matrizExcelLastCol2 keeps the largest matriz2 column index seen, which is
                    ' the largest contaColuna.
                    matrizExcelLastCol2 = contador5
                End If

                If contador5 > contador4 Then contador4 = contador5

            Next
        Next

        '#######################################
        ' Essa parte abaixo é para fazer a borda nas células
        For contador5 = local_Lastrow - 1 To local_Lastrow + 2
            ' The rows from the station row to the Cota row get tag B in column 0. preencheExcel
            ' borders four rows from the first B it meets and then skips past them.
            matrizExcel(contador5, 0, 1) = "B"
        Next
        ' Station row + 5 leaves one blank row before the next block: a block starting at row 10
        ' uses rows 10 to 13, and the next one starts at 15.
        local_Lastrow = local_Lastrow + 4
        matrizExcelLastLin = local_Lastrow
    End Sub

    ''' <summary>
    ''' Writes buffer cell (lin, col) to the sheet. Tag C writes "Estaca:" in bold in column A, and
    ''' tag D copies the text of buffer column 2, right-aligned, into column B. Any other cell goes
    ''' to sheet column col + desloc, with desloc forced to 0 for buffer columns 1 and 2, so columns
    ''' A and B never shift.
    ''' </summary>
    Private Sub preencheCells(ByRef xlWorkSheet As Worksheet, ByRef lin As Long, ByRef col As Integer, desloc As Integer)
        If desloc < 0 Then desloc = 0
        ' Nothing becomes "" in the buffer itself, so an empty cell still overwrites its sheet
        ' cell and the tests below work on a string.
        If IsNothing(matrizExcel(lin, col, 0)) Then matrizExcel(lin, col, 0) = ""
        If matrizExcel(lin, col, 1) = "C" Then
            With xlWorkSheet.Range(xlWorkSheet.Cells(lin, 1), xlWorkSheet.Cells(lin, 1))
                .FormulaR1C1 = "Estaca:"
                .Font.Size = 10                             'tamanho fonte 10
                .Font.Name = "Arial Unicode MS"
                .HorizontalAlignment = XlHAlign.xlHAlignLeft 'alinha o texto a esquerda
                .Font.Bold = True                           'formatação da fonte texto em Bold
            End With
        ElseIf matrizExcel(lin, col, 1) = "D" Then
            With xlWorkSheet.Range(xlWorkSheet.Cells(lin, 2), xlWorkSheet.Cells(lin, 2))
                .FormulaR1C1 = matrizExcel(lin, 2, 0)
                .Font.Size = 10                             'tamanho fonte 10
                .Font.Name = "Arial Unicode MS"
                .HorizontalAlignment = XlHAlign.xlHAlignRight 'alinha o texto a direita
            End With
        Else
            If col <= 2 Then desloc = 0
            With xlWorkSheet.Range(xlWorkSheet.Cells(lin, col + desloc), xlWorkSheet.Cells(lin, col + desloc))
                .Font.Size = 10                         'tamanho fonte 10
                .Font.Name = "Arial Unicode MS"
                ' In numeric text the period is turned into a comma before writing. Tag E cells,
                ' the point numbers, get "#,##0", and other numbers three decimals.
                If IsNumeric(matrizExcel(lin, col, 0)) Then
                    matrizExcel(lin, col, 0) = matrizExcel(lin, col, 0).Replace(".", ",")
                    If matrizExcel(lin, col, 1) = "E" Then
                        .NumberFormat = "#,##0"
                    Else
                        .NumberFormat = "#,##0.000"
                    End If     'Formatacao como número 
                End If
                .FormulaR1C1 = matrizExcel(lin, col, 0)
                If col = 0 Then
                    .HorizontalAlignment = XlHAlign.xlHAlignLeft 'alinha o texto da primeira coluna a esquerda
                    .Font.Bold = True                       'formatação da fonte texto em Bold
                Else
                    .HorizontalAlignment = XlHAlign.xlHAlignRight 'alinha o texto do restante das colunas a direita
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Writes the service-note buffer to the sheet from row 4 to matrizExcelLastLin, then merges
    ''' each station row's spare cells and borders each block. Rows are shifted so that every
    ''' block's EIXO cell lands in sheet column matrizExcelLastCol1 + 1, lining the axes up one
    ''' above another.
    ''' </summary>
    Private Sub preencheExcel(ByRef xlWorkSheet As Worksheet)
        Dim oRange As Microsoft.Office.Interop.Excel.Range
        Dim oRange2 As Microsoft.Office.Interop.Excel.Range
        Dim linha As Long = 0
        Dim ajuste As Integer = 0
        Dim coluna1 As Integer = 0
        Dim coluna2 As Integer = 0
        ' Turns the widest matriz2 index into the widest buffer column, the last one written in
        ' each row.
        matrizExcelLastCol2 += 1

        'Deve mover as colunas para a esquerda criando uma coluna vazia junto da de EIXO
        'ou seja a linha a direita da coluna EIXO devera ser movida uma casa para a esquerda 
        'a partir da proxima coluna direita, para ficar colada a coluna de EIXO

        'monta a tabela com as colunas nos lugares que ficariam normal
        For linha = 4 To matrizExcelLastLin
            For coluna2 = 1 To matrizExcelLastCol2
                ' ajuste is set from the first EIXO in the row and is not reset between rows. The
                ' station, distance, elevation and blank rows therefore reuse the value from the
                ' last code row above them, and rows before any EIXO use 0. Example:
                ' matrizExcelLastCol1 5 and EIXO in buffer column 3 give ajuste 3, which moves
                ' buffer columns 3 onward three to the right and puts EIXO in column 6.
                If matrizExcel(linha, coluna2, 0) = "EIXO" Then
                    ajuste = matrizExcelLastCol1 - coluna2 + 1
                    Exit For
                End If
            Next
            'ajuste precisa ser calculado com base na coluna EIXO
            For coluna1 = matrizExcelLastCol1 To 1 Step -1
                ' Buffer columns 1 to matrizExcelLastCol1 and then the rest up to
                ' matrizExcelLastCol2 are each written once; empty buffer cells blank their target
                ' cell.
                preencheCells(xlWorkSheet, linha, coluna1, ajuste)
            Next
            For coluna1 = matrizExcelLastCol1 + 1 To matrizExcelLastCol2
                preencheCells(xlWorkSheet, linha, coluna1, ajuste)
            Next
        Next
        linha = 4
        ' One more column, so the merges and borders below reach one column past the widest buffer
        ' column.
        matrizExcelLastCol2 += 1
        ' Station rows (tag D) get columns C to matrizExcelLastCol2 merged. A row tagged B starts
        ' a four-row block that is bordered across columns A to matrizExcelLastCol2, and the scan
        ' then jumps past it.
        While linha < matrizExcelLastLin
            If matrizExcel(linha, 2, 1) = "D" Then
                oRange = xlWorkSheet.Range(xlWorkSheet.Cells(linha, 3), xlWorkSheet.Cells(linha, matrizExcelLastCol2))
                oRange.Merge()
            End If
            If matrizExcel(linha, 0, 1) = "B" Then
                oRange2 = xlWorkSheet.Range(xlWorkSheet.Cells(linha, 1), xlWorkSheet.Cells(linha + 3, matrizExcelLastCol2))
                oRange2.Borders.Color = RGB(0, 0, 0)
                oRange2.BorderAround(XlLineStyle.xlContinuous, XlBorderWeight.xlMedium, XlColorIndex.xlColorIndexAutomatic, XlColorIndex.xlColorIndexAutomatic)
                linha = linha + 4
            Else
                linha = linha + 1
            End If
        End While

    End Sub

    ''' <summary>
    ''' Font settings applied by MesclaCelulas: fonteAlinhamento is passed as Excel's
    ''' HorizontalAlignment value, and fonteColor holds an RGB value as text.
    ''' </summary>
    Public Structure estilo
        Dim fonte As String
        Dim fonteSize As Integer
        Dim fonteBold As Boolean
        Dim fonteColor As String
        Dim fonteAlinhamento As Integer
    End Structure

    ''' <summary>
    ''' Six styles, indices 0 to 5; PreencheEstilos fills 0 to 2.
    ''' </summary>
    Public estilos(5) As estilo
End Module
End Namespace
