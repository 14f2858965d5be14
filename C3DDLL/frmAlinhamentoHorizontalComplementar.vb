' Lists the drawing's siteless alignments, then the alignments of each site, in a checkable
' ListView, and writes a complementary horizontal-alignment report to an XLS file for the checked
' rows. FillGrid fills the list and the array g_alignArr in the same order, so a row's Index is
' also the index of its alignment. Selecting a row loads its start and end stations into two edit
' boxes. On leaving a box, the value is parsed, range-checked and written back into the row's
' subitem, and ExecuteButton_Click later reads each range from there. The shared Civil 3D
' application, document and database references must already be set when the form loads, and they
' are cleared when it closes or is cancelled.
Imports C3DDLL.C3DDLL
Imports C3DDLL.C3DDLL.DLLC3DDLLCommands
Imports Autodesk.AECC.Interop.Land
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AECC.Interop.UiLand
Imports Autodesk.AutoCAD.ApplicationServices

Public Class frmAlinhamentoHorizontalComplementar
    ''' <summary>
    ''' Alignment of the currently selected row, set in ListView_SelectedIndexChanged; the station
    ''' edits use it to parse, format and bound their values.
    ''' </summary>
    Dim g_oAlignment As AeccAlignment
    Dim g_sFileName As String
    Dim g_reportFileName As String
    ''' <summary>
    ''' Parsed start and end stations of the selected row; each edit checks its value against the
    ''' other one, so the start is kept from passing the end.
    ''' </summary>
    Dim g_StartStation As Double
    Dim g_EndStation As Double
    ''' <summary>
    ''' Positions in each ListViewItem's SubItems and in sCaptionArr; SubItems(0) is the item's own
    ''' empty text under the checkbox column, so the name lands at 1.
    ''' </summary>
    Const nIncludeIndex = 0
    Const nNameIndex = 1
    Const nDescriptionIndex = 2
    Const nStationStartIndex = 3
    Const nStationEndIndex = 4
    Const nLastIndex = 4
    ''' <summary>
    ''' Alignments in the same order as the ListView rows, looked up by ListViewItem.Index.
    ''' </summary>
    Dim g_alignArr() As Object
    Dim sCaptionArr() As String

    ''' <summary>
    ''' Releases the shared Civil 3D references held in the commands module, along with the selected
    ''' alignment.
    ''' </summary>
    Private Sub frmAlinhamentoHorizontalComplementar_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            C3DDLL.DLLC3DDLLCommands.g_oCivilApp = Nothing
            C3DDLL.DLLC3DDLLCommands.g_oAeccDoc = Nothing
            C3DDLL.DLLC3DDLLCommands.g_oAeccDb = Nothing
            g_oAlignment = Nothing
        Catch exp As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(exp.Message)
        End Try
    End Sub

    Private Sub frmAlinhamentoHorizontalComplementar_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Chama conferencia de Hardlock    
            Dim msg = Util.ChecaHardLock()
            ' A non-empty message from the hardlock check ends the form through the cancel path
            ' before any drawing data is read.
            If Not msg = "" Then
                MsgBox(msg)
                CancelButton_Click(sender, e)
                Exit Sub
            End If

            g_sFileName = C3DDLL.DLLC3DDLLCommands.g_oCivilApp.Path
            Dim doc As Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            Dim Db As Database = doc.Database
            Dim DwgName As String = doc.Name

            ' The report goes in the folder returned for the drawing's name, under a fixed file
            ' name.
            g_reportFileName = Util.getDiretorio(DwgName) & "RelAlinhamentoHorizontalComplementar.xls"

            ' The default increment depends on the drawing units (see GetDefaultInc);
            ' ExecuteButton_Click refuses any increment below 0.01.
            DataExtractorAlinhamentoHorizontal.g_staInc = GetDefaultInc()
            ReportFileNameEdit.Text = g_reportFileName

            ProgressBar.Minimum = 0
            ProgressBar.Maximum = 100
            ProgressBar.Visible = False
            progressBarLabel.Visible = False

            GetCaptions()

            ' Six columns: captions 0 to 4 use the index constants, and the sixth is the increment
            ' column filled from StationIndexIncrement.
            ListView.Columns.Add(sCaptionArr(nIncludeIndex), 40, HorizontalAlignment.Left)
            ListView.Columns.Add(sCaptionArr(nNameIndex), 100, HorizontalAlignment.Left)
            ListView.Columns.Add(sCaptionArr(nDescriptionIndex), 100, HorizontalAlignment.Left)
            ListView.Columns.Add(sCaptionArr(nStationStartIndex), 80, HorizontalAlignment.Left)
            ListView.Columns.Add(sCaptionArr(nStationEndIndex), 80, HorizontalAlignment.Left)
            ListView.Columns.Add(sCaptionArr(5), 80, HorizontalAlignment.Left)


            FillGrid()

            ' The edits stay disabled until a row is selected.
            StartStaEdit.Enabled = False
            EndStaEdit.Enabled = False
        Catch exp As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(exp.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds one checked row per alignment and stores the alignment at the matching slot of
    ''' g_alignArr, growing the array before each batch so the shared nIndex never runs past its
    ''' bound.
    ''' </summary>
    Private Sub FillGrid()
        Dim oAlignment As AeccAlignment
        Dim oSite As AeccSite
        Dim nAlignCount As Long
        Dim nIndex As Long
        Dim staInc As String
        Dim sitelessItem As ListViewItem
        Dim item As ListViewItem

        'pega a quantidade de alinhamentos
        If C3DDLL.DLLC3DDLLCommands.g_oAeccDb.Sites.Count = 0 And C3DDLL.DLLC3DDLLCommands.g_oAeccDoc.AlignmentsSiteless.Count = 0 Then Exit Sub
        nIndex = 0
        nAlignCount = g_oAeccDoc.AlignmentsSiteless.Count
        ' ReDim with upper bound n creates n+1 slots, so 3 siteless alignments give slots 0 to 3.
        ReDim Preserve g_alignArr(nAlignCount)
        'primeiro preenche com os sitelesses
        'Alinhamentos

        For Each oAlignment In C3DDLL.DLLC3DDLLCommands.g_oAeccDoc.AlignmentsSiteless
            staInc = oAlignment.StationIndexIncrement

            ' A new ListViewItem already owns SubItems(0), so the five adds below fill indexes 1
            ' to 5, matching nNameIndex through the increment column.
            sitelessItem = New ListViewItem
            sitelessItem.SubItems.Add(oAlignment.Name)
            sitelessItem.SubItems.Add(oAlignment.Description)
            ' Stations are shown as formatted station strings and parsed back with valorEstaca
            ' when the report runs, so formatting and parsing have to agree.
            sitelessItem.SubItems.Add(C3DDLL.Util.formataEstacaExibeAlinhHorizontal(oAlignment, oAlignment.StartingStation))
            sitelessItem.SubItems.Add(C3DDLL.Util.formataEstacaExibeAlinhHorizontal(oAlignment, oAlignment.EndingStation))
            sitelessItem.SubItems.Add(oAlignment.StationIndexIncrement)
            sitelessItem.Checked = True
            ' Ticks the master check box so it matches the new rows, which are all checked.
            CheckBox1.Checked = True
            ' nIndex runs across both loops, so each array slot matches the row's position in the
            ' list.
            g_alignArr(nIndex) = oAlignment
            nIndex = nIndex + 1

            ListView.Items.Add(sitelessItem)

        Next

        For Each oSite In C3DDLL.DLLC3DDLLCommands.g_oAeccDb.Sites
            ' Count alignments in the current Site and add to total of the alignments
            nAlignCount = nAlignCount + oSite.Alignments.Count
            ReDim Preserve g_alignArr(nAlignCount)

            For Each oAlignment In oSite.Alignments
                item = New ListViewItem
                staInc = oAlignment.StationIndexIncrement
                item.SubItems.Add(oAlignment.Name)
                item.SubItems.Add(oAlignment.Description)
                item.SubItems.Add(C3DDLL.Util.formataEstacaExibeAlinhHorizontal(oAlignment, oAlignment.StartingStation))
                item.SubItems.Add(C3DDLL.Util.formataEstacaExibeAlinhHorizontal(oAlignment, oAlignment.EndingStation))
                item.SubItems.Add(oAlignment.StationIndexIncrement)

                item.Checked = True
                CheckBox1.Checked = True
                g_alignArr(nIndex) = oAlignment
                nIndex = nIndex + 1

                ListView.Items.Add(item)

            Next
        Next
        If nAlignCount = 0 Then Exit Sub
    End Sub
    ''' <summary>
    ''' Column captions, indexed with the same constants as the subitems; slot 5 is the increment
    ''' column.
    ''' </summary>
    Private Sub GetCaptions()

        ReDim sCaptionArr(6)
        sCaptionArr(nIncludeIndex) = "Incluir"
        sCaptionArr(nNameIndex) = "Nome"
        sCaptionArr(nDescriptionIndex) = "Descrição"
        sCaptionArr(nStationStartIndex) = "Estaca Inicial"
        sCaptionArr(nStationEndIndex) = "Estaca Final"
        sCaptionArr(5) = "Valor da Estaca"

    End Sub

    ''' <summary>
    ''' Returns 50 when General.GetUnitStr reports "Feet" and 25 for any other unit string.
    ''' </summary>
    Private Function GetDefaultInc() As Double

        Dim incVal As Double

        If General.GetUnitStr() = "Feet" Then
            incVal = 50.0
        Else
            incVal = 25
        End If

        GetDefaultInc = incVal
    End Function


    ''' <summary>
    ''' Formats the raw station to its display string and parses it back, so the result carries only
    ''' the precision the user sees. The range checks use it so that typing the displayed limit is
    ''' not rejected because of hidden decimals.
    ''' </summary>
    Private Function GetRoundedStationVal(ByVal rawVal As Double, ByVal oAlignment As AeccAlignment) As Double


        Dim strStationVal As String

        strStationVal = C3DDLL.Util.formataEstacaExibeAlinhHorizontal(oAlignment, rawVal)

        GetRoundedStationVal = C3DDLL.Util.valorEstaca(strStationVal, oAlignment)

    End Function

    ''' <summary>
    ''' Opens the reports HTML help at this report's topic with no owner window (handle 0), keeping
    ''' the returned window handle in General.ReportsHH_hWnd.
    ''' </summary>
    Private Sub HelpButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles HelpButton.Click
        Try
            Dim hWndCaller As Long
            Dim strHelpFile As String
            Dim lngTopicID As Long

            hWndCaller = 0
            strHelpFile = General.getReportsHelpFile
            lngTopicID = General.IDH_AECC_REPORTS_CREATE_INCREMENTAL_STATIONING_REPORT_ALIGNMENTS

            General.ReportsHH_hWnd = General.ReportsHtmlHelp(hWndCaller, strHelpFile, General.HH_HELP_CONTEXT, lngTopicID)
        Catch exp As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(exp.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Beeps on any key other than Backspace, digits, '.', '+' and '-'; the character itself is not
    ''' cancelled, and the value is checked on LostFocus.
    ''' </summary>
    Private Sub EndStaEdit_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles EndStaEdit.KeyPress

        Try
            If e.KeyChar <> ChrW(Keys.Back) And (e.KeyChar < "0"c Or
    e.KeyChar > "9"c) And e.KeyChar <> "."c And
    e.KeyChar <> "+" And e.KeyChar <> "-" Then
                Beep()
            End If
        Catch exp As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(exp.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Commits the end station for the selected alignment and stores it in g_EndStation.
    ''' </summary>
    Private Sub EndStaEdit_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles EndStaEdit.LostFocus
        Try
            Dim oSelectedListViewItem As ListViewItem = Nothing
            If ListView.SelectedItems.Count > 0 Then oSelectedListViewItem = ListView.SelectedItems.Item(0)
            Dim dValue As Double

            ' Without a selected row and alignment there is nothing to bind the value to, so the
            ' box is cleared.
            If g_oAlignment Is Nothing Or oSelectedListViewItem Is Nothing Then
                EndStaEdit.Text = ""
                Exit Sub
            End If

            Try
                dValue = C3DDLL.Util.valorEstaca(EndStaEdit.Text, g_oAlignment)
            Catch exp As Autodesk.AutoCAD.Runtime.Exception
                MsgBox("Please input right format for station.")
                dValue = g_EndStation
            End Try


            ' A value above the rounded ending station or below the current start is reset to the
            ' alignment's full ending station, not to the start.
            If dValue > GetRoundedStationVal(g_oAlignment.EndingStation, g_oAlignment) Or
                dValue < g_StartStation Then
                MsgBox("The EndStation Value is out of range")
                dValue = g_oAlignment.EndingStation
            End If

            g_EndStation = dValue
            ' Setting Text fires EndStaEdit_TextChanged, which copies the formatted value into the
            ' row's end-station subitem that ExecuteButton_Click reads.
            EndStaEdit.Text = C3DDLL.Util.formataEstacaExibeAlinhHorizontal(g_oAlignment, dValue)
        Catch exp As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(exp.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors the box into the selected row on every change, so typed text reaches the row before
    ''' LostFocus reformats it.
    ''' </summary>
    Private Sub EndStaEdit_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles EndStaEdit.TextChanged
        Dim oSelectedListViewItem As ListViewItem = Nothing
        If ListView.SelectedItems.Count > 0 Then oSelectedListViewItem = ListView.SelectedItems.Item(0)
        If Not oSelectedListViewItem Is Nothing Then
            oSelectedListViewItem.SubItems.Item(nStationEndIndex).Text = EndStaEdit.Text
        End If
    End Sub


    ''' <summary>
    ''' Same key filter as EndStaEdit_KeyPress.
    ''' </summary>
    Private Sub StartStaEdit_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles StartStaEdit.KeyPress
        If e.KeyChar <> ChrW(Keys.Back) And (e.KeyChar < "0"c Or
    e.KeyChar > "9"c) And e.KeyChar <> "."c And
    e.KeyChar <> "+" And e.KeyChar <> "-" Then
            Beep()
        End If
    End Sub

    ''' <summary>
    ''' Commits the start station the same way as the end. The bounds are the rounded starting
    ''' station and the current g_EndStation, and an out-of-range value resets to the alignment's
    ''' StartingStation.
    ''' </summary>
    Private Sub StartStaEdit_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartStaEdit.LostFocus
        Try
            Dim oSelectedListViewItem As ListViewItem = Nothing
            If ListView.SelectedItems.Count > 0 Then oSelectedListViewItem = ListView.SelectedItems.Item(0)

            Dim dValue As Double
            If g_oAlignment Is Nothing Or oSelectedListViewItem Is Nothing Then
                StartStaEdit.Text = ""
                Exit Sub
            End If


            Try
                dValue = C3DDLL.Util.valorEstaca(StartStaEdit.Text, g_oAlignment)
            Catch exp As Autodesk.AutoCAD.Runtime.Exception
                MsgBox("Please input right format for station.")
                dValue = g_StartStation
            End Try

            ' With no prior selection, g_EndStation holds whatever the last row left there, so the
            ' upper bound is the selected row's parsed end only after
            ' ListView_SelectedIndexChanged has run.
            If dValue > g_EndStation Or
                dValue < GetRoundedStationVal(g_oAlignment.StartingStation, g_oAlignment) Then
                MsgBox("The StartStation Value is out of range")
                dValue = g_oAlignment.StartingStation
            End If

            g_StartStation = dValue
            StartStaEdit.Text = C3DDLL.Util.formataEstacaExibeAlinhHorizontal(g_oAlignment, dValue)
        Catch exp As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(exp.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Keeps the selected row's start-station subitem in step with the box.
    ''' </summary>
    Private Sub StartStaEdit_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartStaEdit.TextChanged
        Try
            Dim oSelectedListViewItem As ListViewItem = Nothing
            If ListView.SelectedItems.Count > 0 Then oSelectedListViewItem = ListView.SelectedItems.Item(0)
            If Not oSelectedListViewItem Is Nothing Then
                oSelectedListViewItem.SubItems.Item(nStationStartIndex).Text = StartStaEdit.Text
            End If
        Catch exp As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(exp.Message)
        End Try
    End Sub


    Private Sub Frame3_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Frame3.LostFocus

    End Sub

    ''' <summary>
    ''' Load and ExecuteButton_Click also use this when the hardlock check fails; it clears the
    ''' shared references, then closes and disposes the form.
    ''' </summary>
    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Try
            C3DDLL.DLLC3DDLLCommands.g_oCivilApp = Nothing
            C3DDLL.DLLC3DDLLCommands.g_oAeccDoc = Nothing
            C3DDLL.DLLC3DDLLCommands.g_oAeccDb = Nothing
            g_oAlignment = Nothing
            Close()
            Dispose()
        Catch exp As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(exp.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Checks the hardlock and the increment, writes the header, then appends one block per checked
    ''' row using the stations stored in its subitems, and opens the file when all rows are done.
    ''' </summary>
    Private Sub ExecuteButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExecuteButton.Click
        Try
            ' Chama conferencia de Hardlock    
            Dim msg = Util.ChecaHardLock()
            If Not msg = "" Then
                MsgBox(msg)
                CancelButton_Click(sender, e)
                Exit Sub
            End If

            ' The number of checked rows divides the 90 points of progress left after the header's
            ' 10.
            Dim selectionCount = 0
            If ListView.Items.Count() = 0 Then Exit Sub

            If DataExtractorAlinhamentoHorizontal.g_staInc < 0.01 Then
                MsgBox("The station increment value is invalid.")

                Exit Sub
            End If

            For i = 0 To ListView.Items.Count() - 1
                If ListView.Items(i).Checked Then
                    selectionCount = selectionCount + 1
                End If
            Next

            ' For example, 3 checked rows give 30 per row, so the bar goes 10, 40, 70, 100; the
            ' cap below keeps rounding from passing 100.
            Dim progressCount = CType(90 / selectionCount, Single)

            progressBarLabel.Enabled = False
            progressBarLabel.Enabled = True
            progressBarLabel.Visible = True
            ProgressBar.Visible = True
            ' Creates the report file with its header for this report type; any non-empty return
            ' is an error message and stops the run before rows are written.
            Dim RetVal As String = ReportWriter.WriteReportHeader(g_reportFileName, "ALINHAMENTOHORIZONTALCOMPLEMENTAR", "")
            If RetVal <> "" Then
                MsgBox(RetVal)
                Exit Sub
            End If
            ProgressBar.Value = 10
            ' After each alignment the writer returns the next free row, which becomes the
            ' starting row for the next alignment.
            Dim curRow As Long = 4 'first 4 rows are for header by xls style
            Dim srcItem As ListViewItem
            Dim oAlignment As AeccAlignment
            Dim stationFromVal, stationToVal As Double
            For i = 0 To ListView.Items.Count() - 1

                srcItem = ListView.Items(i)

                If srcItem.Checked Then


                    ' The row index doubles as the array index because FillGrid filled both in the
                    ' same order.
                    oAlignment = g_alignArr(srcItem.Index)

                    If Not oAlignment Is Nothing Then
                        ' We use CType but if the data is invalid, we will have an error and
                        ' until we have form validation we wont handle it

                        stationFromVal = CType(C3DDLL.Util.valorEstaca(srcItem.SubItems(nStationStartIndex).Text, oAlignment), Double)
                        ' Both limits come from the row's subitem text, that is, what the edits
                        ' last wrote, rather than from the alignment itself.
                        stationToVal = CType(C3DDLL.Util.valorEstaca(srcItem.SubItems(nStationEndIndex).Text, oAlignment), Double)
                        Dim RowStr As String = ReportWriter.AppendReportAlinhamentoHorizontalComplementar(oAlignment, stationFromVal, stationToVal, g_reportFileName, curRow)
                        ' add a new row on the file, the next parameters have info that will
                        ' go in the appended row 
                        ' and the next variable RowStr brings back teh new row index we need to 
                        ' have in order to add a new one

                        If IsNumeric(RowStr) Then
                            ' A numeric return is the next row; anything else is error text, which
                            ' is shown and ends the run, leaving the remaining rows unwritten.
                            curRow = Convert.ToInt32(RowStr)
                        Else
                            ' error
                            MsgBox(RowStr)
                            ' abort report
                            Exit Sub
                        End If

                        ' Update progress bar

                        If (ProgressBar.Value + progressCount > 100) Then
                            ProgressBar.Value = 100
                        Else
                            ProgressBar.Value = ProgressBar.Value + progressCount
                        End If
                    End If


                End If

                Err.Number = 1
            Next

            ProgressBar.Value = 100
            ProgressBar.Visible = False
            progressBarLabel.Visible = False
            ' The finished report is handed to General.OpenFileByDefaultBrowser.
            General.OpenFileByDefaultBrowser(g_reportFileName)
        Catch exp As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(exp.Message)
        End Try
    End Sub

    Private Sub ListView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView.SelectedIndexChanged
        ' SelectedIndexChanged also fires when the selection is cleared. The station edits are
        ' then disabled, SelectedItems.Item(0) throws, and the remaining lines are skipped.
        On Error Resume Next
        StartStaEdit.Enabled = ListView.SelectedItems.Count > 0
        EndStaEdit.Enabled = ListView.SelectedItems.Count > 0
        StartStaEdit.Text = ListView.SelectedItems.Item(0).SubItems.Item(nStationStartIndex).Text
        EndStaEdit.Text = ListView.SelectedItems.Item(0).SubItems.Item(nStationEndIndex).Text
        ' These parse with the alignment at the row's index and seed the bounds that the station
        ' edits check against.
        g_StartStation = C3DDLL.Util.valorEstaca(StartStaEdit.Text, g_alignArr(ListView.SelectedItems.Item(0).Index))
        g_EndStation = C3DDLL.Util.valorEstaca(EndStaEdit.Text, g_alignArr(ListView.SelectedItems.Item(0).Index))

        g_oAlignment = CType(g_alignArr(ListView.SelectedItems.Item(0).Index), AeccAlignment)

    End Sub

    ''' <summary>
    ''' The dialog opens on the current name, and the chosen path replaces g_reportFileName, which
    ''' ExecuteButton_Click writes to.
    ''' </summary>
    Private Sub FileSelectionButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FileSelectionButton.Click
        Try
            Dim saveDialog As System.Windows.Forms.SaveFileDialog

            saveDialog = New System.Windows.Forms.SaveFileDialog

            With saveDialog
                .DefaultExt = "xls"
                .Title = "Select a XLS File"
                .Filter = "XLS Files|*.XLS"
                .FilterIndex = 1
                .ValidateNames = True
                .FileName = g_reportFileName
                If .ShowDialog <> DialogResult.None Then
                    g_reportFileName = saveDialog.FileName
                    ReportFileNameEdit.Text = g_reportFileName
                Else
                    Exit Sub
                End If
            End With
        Catch exp As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(exp.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Master check box: ticks or clears every row to match its own state.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        Try
            Dim i As Integer
            If CheckBox1.Checked Then
                For i = 0 To ListView.Items.Count() - 1
                    ListView.Items(i).Checked = True
                Next i
            Else
                For i = 0 To ListView.Items.Count() - 1
                    ListView.Items(i).Checked = False
                Next i
            End If
        Catch exp As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(exp.Message)
        End Try
    End Sub

End Class
