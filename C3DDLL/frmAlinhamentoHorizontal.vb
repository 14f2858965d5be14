' The form lists the document's alignments in a checkable list and writes a horizontal alignment
' spreadsheet report for the checked rows. Siteless alignments come first, followed by those of
' each site. Load builds the columns and calls FillGrid, which keeps g_alignArr so that each array
' index matches the index of its list row. Selecting a row loads its station range into the two
' edit boxes and sets g_oAlignment, g_StartStation and g_EndStation, which the LostFocus handlers
' use to check typed stations. The TextChanged handlers then copy the text back into the row, and
' Execute reads the stations from that row text. Closing or cancelling clears the shared
' application, document and database references held by DLLC3DDLLCommands.
Imports Autodesk.AECC.Interop.Land
Imports C3DDLL.C3DDLL

Partial Public Class frmAlinhamentoHorizontal
    ''' <summary>
    ''' Alignment of the selected row, set by ListView_SelectedIndexChanged; both LostFocus handlers
    ''' blank their edit box when it is Nothing.
    ''' </summary>
    Private g_oAlignment As AeccAlignment
    Private g_sFileName As String
    ''' <summary>
    ''' Report path, passed to the header writer, to every append call and to the file opener at the
    ''' end.
    ''' </summary>
    Private g_reportFileName As String
    ''' <summary>
    ''' Bounds of the selected row's range; each LostFocus check uses the other bound, so start
    ''' stays at or below end and end at or above start.
    ''' </summary>
    Private g_StartStation As Double
    Private g_EndStation As Double
    ''' <summary>
    ''' Subitem positions: a new ListViewItem already holds an empty subitem 0 (the check column),
    ''' so name, description, start and end land at 1 to 4, and the increment lands at 5.
    ''' </summary>
    Private Const nIncludeIndex As Integer = 0
    Private Const nNameIndex As Integer = 1
    Private Const nDescriptionIndex As Integer = 2
    Private Const nStationStartIndex As Integer = 3
    Private Const nStationEndIndex As Integer = 4
    Private Const nLastIndex As Integer = 4

    ''' <summary>
    ''' g_alignArr is indexed by list row index; sCaptionArr holds the column captions built by
    ''' GetCaptions.
    ''' </summary>
    Private g_alignArr() As Object, sCaptionArr() As String

    ''' <summary>
    ''' Load dereferences DLLC3DDLLCommands.g_oCivilApp and the other shared objects, so whatever
    ''' opens this form again must set them before it does.
    ''' </summary>
    Private Sub frmAlinhamentoHorizontal_FormClosed(sender As System.Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed


        Try
            DLLC3DDLLCommands.g_oCivilApp = Nothing
            DLLC3DDLLCommands.g_oAeccDoc = Nothing
            DLLC3DDLLCommands.g_oAeccDb = Nothing
            g_oAlignment = Nothing

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub frmAlinhamentoHorizontal_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            g_sFileName = DLLC3DDLLCommands.g_oCivilApp.Path
            Dim Doc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            Dim Db As Autodesk.AutoCAD.DatabaseServices.Database = Doc.Database
            Dim sDwgName As String = Doc.Name
            ' Default report is RelAlinhamentoHorizontal.xls in the active drawing's directory; it
            ' can be replaced through FileSelectionButton.
            g_reportFileName = Util.getDiretorio(sDwgName) & "RelAlinhamentoHorizontal.xls"

            ' Default increment is 50 when units are feet and 25 otherwise, so it passes Execute's
            ' 0.01 minimum.
            DataExtractorAlinhamentoHorizontal.g_staInc = GetDefaultInc()

            Me.ReportFileNameEdit.Text = g_reportFileName

            Me.ProgressBar.Minimum = 0
            Me.ProgressBar.Maximum = 100
            Me.ProgressBar.Visible = False
            Me.progressBarLabel.Visible = False

            ' Must run before the columns are added, because sCaptionArr is empty until
            ' GetCaptions resizes and fills it.
            GetCaptions()
            Me.ListView.Columns.Add(sCaptionArr(nIncludeIndex), 40, HorizontalAlignment.Left)
            Me.ListView.Columns.Add(sCaptionArr(nNameIndex), 100, HorizontalAlignment.Left)
            Me.ListView.Columns.Add(sCaptionArr(nDescriptionIndex), 100, HorizontalAlignment.Left)
            Me.ListView.Columns.Add(sCaptionArr(nStationStartIndex), 80, HorizontalAlignment.Left)
            Me.ListView.Columns.Add(sCaptionArr(nStationEndIndex), 80, HorizontalAlignment.Left)
            ' The sixth column shows the alignment's station index increment, for which no named
            ' index constant exists.
            Me.ListView.Columns.Add(sCaptionArr(5), 80, HorizontalAlignment.Left)

            FillGrid()

            ' The edits stay disabled until a row is selected, and SelectedIndexChanged then
            ' enables them.
            StartStaEdit.Enabled = False
            EndStaEdit.Enabled = False

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Fills the list and g_alignArr in the same order, so g_alignArr(row.Index) gives the row's
    ''' alignment as long as the rows are not reordered.
    ''' </summary>
    Private Sub FillGrid()
        If (DLLC3DDLLCommands.g_oAeccDb.Sites.Count = 0) And DLLC3DDLLCommands.g_oAeccDoc.AlignmentsSiteless.Count = 0 Then
            Exit Sub
        End If
        Dim oAlignment As AeccAlignment
        Dim oSite As AeccSite
        Dim sIncrement As String
        Dim item, item2 As ListViewItem
        Dim index As Long = 0
        Dim alignCount As Long = DLLC3DDLLCommands.g_oAeccDoc.AlignmentsSiteless.Count
        ' ReDim sets an upper bound, so alignCount entries get alignCount + 1 slots; with 2
        ' siteless alignments the bound is 2 and the rows use slots 0 and 1.
        ReDim Preserve g_alignArr(alignCount)

        For Each oAlignment In DLLC3DDLLCommands.g_oAeccDoc.AlignmentsSiteless
            sIncrement = oAlignment.StationIndexIncrement
            item = New ListViewItem
            item.SubItems.Add(oAlignment.Name)
            item.SubItems.Add(oAlignment.Description)
            item.SubItems.Add(Util.formataEstacaExibeAlinhHorizontal(oAlignment, oAlignment.StartingStation))
            item.SubItems.Add(Util.formataEstacaExibeAlinhHorizontal(oAlignment, oAlignment.EndingStation))
            item.SubItems.Add(CStr(oAlignment.StationIndexIncrement))

            ' The first time CheckBox1 is set to True, its CheckedChanged handler runs and checks
            ' all rows added so far.
            item.Checked = True
            Me.CheckBox1.Checked = True
            g_alignArr(index) = oAlignment
            index += 1
            ListView.Items.Add(item)
        Next

        ' Each site raises the bound by its alignment count, and Preserve keeps earlier entries;
        ' after the 2 siteless rows, a site with 3 alignments gives a bound of 5, and its rows
        ' fill slots 2 to 4.
        For Each oSite In DLLC3DDLLCommands.g_oAeccDb.Sites
            alignCount = alignCount + oSite.Alignments.Count
            ReDim Preserve g_alignArr(alignCount)
            For Each oAlignment In oSite.Alignments
                item2 = New ListViewItem
                sIncrement = oAlignment.StationIndexIncrement
                item2.SubItems.Add(oAlignment.Name)
                item2.SubItems.Add(oAlignment.Description)
                item2.SubItems.Add(Util.formataEstacaExibeAlinhHorizontal(oAlignment, oAlignment.StartingStation))
                item2.SubItems.Add(Util.formataEstacaExibeAlinhHorizontal(oAlignment, oAlignment.EndingStation))
                item2.SubItems.Add(CStr(oAlignment.StationIndexIncrement))

                item2.Checked = True
                Me.CheckBox1.Checked = True
                g_alignArr(index) = oAlignment
                index += 1
                ListView.Items.Add(item2)


            Next
        Next
        If alignCount = 0 Then
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Slots 0 to 5 get captions; slot 6 stays empty.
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
    ''' Returns 50 when General.GetUnitStr reports "Feet", otherwise 25.
    ''' </summary>
    Private Function GetDefaultInc() As Double
        Dim retVal As Double

        If General.GetUnitStr = "Feet" Then
            retVal = 50.0
        Else
            retVal = 25.0
        End If

        GetDefaultInc = retVal
    End Function

    ''' <summary>
    ''' Formats the raw station as display text and parses it back, so range checks compare at the
    ''' precision the user sees and types.
    ''' </summary>
    Private Function GetRoundedStationVal(ByVal rawVal As Double, ByVal oAlignment As AeccAlignment) As Double
        Dim calcStr As String = Util.formataEstacaExibeAlinhHorizontal(oAlignment, rawVal)
        GetRoundedStationVal = Util.valorEstaca(calcStr, oAlignment)
    End Function

    Private Sub HelpButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles HelpButton.Click
        Try


            Dim hWndCaller As Long = 0
            Dim fileName As String = General.getReportsHelpFile
            ' The returned help window handle is kept in General.ReportsHH_hWnd.
            General.ReportsHH_hWnd = General.ReportsHtmlHelp(hWndCaller, fileName, General.HH_HELP_CONTEXT, _
            General.IDH_AECC_REPORTS_CREATE_INCREMENTAL_STATIONING_REPORT_ALIGNMENTS)

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub EndStaEdit_KeyPress(ByVal sender As Object, _
    ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles EndStaEdit.KeyPress
        Try

            ' Beeps on any character other than backspace, digits, '.', '+' or '-'; the full text
            ' is only checked in LostFocus.
            If Not (e.KeyChar = Chr(Keys.Back)) And (e.KeyChar < "0" Or e.KeyChar > "9") And e.KeyChar <> "." _
                    And CStr(e.KeyChar) <> "+" And CStr(e.KeyChar) <> "-" Then
                Beep()
            End If

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Parses the typed end station and keeps it only if it lies between g_StartStation and the
    ''' alignment's ending station as displayed; otherwise it resets to the alignment's raw ending
    ''' station. With start 20 and an end of 500, typing 600 or 10 both give 500.
    ''' </summary>
    Private Sub EndStaEdit_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles EndStaEdit.LostFocus

        Try


            Dim selItem As ListViewItem = If(ListView.SelectedItems.Count > 0, ListView.SelectedItems.Item(0), Nothing)
            If g_oAlignment Is Nothing Or selItem Is Nothing Then
                EndStaEdit.Text = ""
                Exit Sub
            End If
            Dim stationVal As Double

            ' If parsing fails, the previous end value is kept.
            Try
                stationVal = Util.valorEstaca(EndStaEdit.Text, g_oAlignment)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                MsgBox("Please input right format for station.")
                stationVal = g_EndStation
            End Try


            If stationVal > GetRoundedStationVal(g_oAlignment.EndingStation, g_oAlignment) Or _
                            stationVal < g_StartStation Then
                MsgBox("The EndStation Value is out of range")
                stationVal = g_oAlignment.EndingStation
            End If

            ' Rewriting the text raises EndStaEdit_TextChanged, which stores the formatted station
            ' in the selected row.
            g_EndStation = stationVal
            EndStaEdit.Text = Util.formataEstacaExibeAlinhHorizontal(g_oAlignment, stationVal)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try


    End Sub


    ''' <summary>
    ''' Also runs when SelectedIndexChanged loads the row's text, which writes the same text back.
    ''' </summary>
    Private Sub EndStaEdit_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles EndStaEdit.TextChanged
        Dim selItem As ListViewItem = If(ListView.SelectedItems.Count > 0, ListView.SelectedItems.Item(0), Nothing)
        If Not selItem Is Nothing Then
            ' The end-station edit is mirrored into the selected row.
            selItem.SubItems.Item(nStationEndIndex).Text = EndStaEdit.Text
        End If

    End Sub


    Private Sub StartStaEdit_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles StartStaEdit.KeyPress

        If Not (e.KeyChar = Chr(Keys.Back)) And (e.KeyChar < "0" Or e.KeyChar > "9") And e.KeyChar <> "." _
                And CStr(e.KeyChar) <> "+" And CStr(e.KeyChar) <> "-" Then
            Beep()
        End If

    End Sub

    ''' <summary>
    ''' Mirror of the end check: the value must be at or above the alignment's displayed starting
    ''' station and at or below g_EndStation, otherwise it resets to the raw starting station.
    ''' </summary>
    Private Sub StartStaEdit_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartStaEdit.LostFocus
        Try

            Dim selItem As ListViewItem = If(ListView.SelectedItems.Count > 0, ListView.SelectedItems.Item(0), Nothing)
            If g_oAlignment Is Nothing Or selItem Is Nothing Then
                StartStaEdit.Text = ""
                Exit Sub
            End If

            Dim stationVal As Double
            ' If parsing fails, the previous start value is kept.
            Try
                stationVal = Util.valorEstaca(StartStaEdit.Text, g_oAlignment)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                MsgBox("Please input right format for station.")
                stationVal = g_StartStation
            End Try


            If stationVal > g_EndStation Or _
                            stationVal < GetRoundedStationVal(g_oAlignment.StartingStation, g_oAlignment) Then
                MsgBox("The StartStation Value is out of range")
                stationVal = g_oAlignment.StartingStation
            End If


            g_StartStation = stationVal
            StartStaEdit.Text = Util.formataEstacaExibeAlinhHorizontal(g_oAlignment, stationVal)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Execute reads stations only from the row text, so a typed start reaches the report only
    ''' through this copy.
    ''' </summary>
    Private Sub StartStaEdit_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartStaEdit.TextChanged
        Try
            Dim selItem As ListViewItem = If(ListView.SelectedItems.Count > 0, ListView.SelectedItems.Item(0), Nothing)
            If Not selItem Is Nothing Then
                selItem.SubItems.Item(nStationStartIndex).Text = StartStaEdit.Text
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub Frame3_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Frame3.LostFocus


    End Sub


    ''' <summary>
    ''' Me.Close also raises FormClosed, which clears the same references again.
    ''' </summary>
    Private Sub CancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Try

            DLLC3DDLLCommands.g_oCivilApp = Nothing
            DLLC3DDLLCommands.g_oAeccDoc = Nothing
            DLLC3DDLLCommands.g_oAeccDb = Nothing
            g_oAlignment = Nothing
            Me.Close()
            Me.Dispose()
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub ExecuteButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExecuteButton.Click
        Try
            Dim i As Integer
            Dim errMsg As String

            ' A non-empty result is a message; it is shown and the form is cancelled.
            Dim hardLockCheck As String = Util.ChecaHardLock()
            If hardLockCheck <> "" Then
                MsgBox(hardLockCheck)
                CancelButton_Click(sender, e)
                Exit Sub
            End If

            If (Me.ListView.Items.Count = 0) Then
                Exit Sub
            End If
            If (DataExtractorAlinhamentoHorizontal.g_staInc < 0.01) Then
                MsgBox("The station increment value is invalid.")
                Exit Sub
            End If

            Dim item As ListViewItem
            Dim iCount As Integer
            Dim fraction As Single


            ' Progress reaches 10 after the header, and the checked rows share the remaining 90.
            ' With 3 checked rows each adds 30, giving 10, 40, 70 and 100.
            For i = 0 To Me.ListView.Items.Count - 1
                If ListView.Items(i).Checked Then
                    iCount += 1
                End If
            Next
            ' "/" is floating division, so with no checked row this gives infinity instead of an
            ' error, and no row uses it.
            fraction = 90 / iCount

            Me.progressBarLabel.Enabled = False
            Me.progressBarLabel.Enabled = True
            Me.progressBarLabel.Visible = True
            Me.ProgressBar.Visible = True

            ' An empty return means the header was written; anything else is a message that stops
            ' the run.
            errMsg = ReportWriter.WriteReportHeader(g_reportFileName, "ALINHAMENTOHORIZONTAL", "")

            If errMsg <> "" Then
                MsgBox(errMsg)
                Exit Sub
            End If

            Me.ProgressBar.Value = 10
            Dim nRow As Long
            Dim oAlignment As AeccAlignment
            Dim station, stationEnd As Double
            Dim appendResult As String
            ' Row 4 is the first data row; each append returns the next free row as a numeric
            ' string, and any non-numeric return is an error message that ends the run.
            nRow = 4
            For i = 0 To Me.ListView.Items.Count - 1
                item = Me.ListView.Items.Item(i)
                If item.Checked Then
                    ' Relies on the row index matching the slot filled by FillGrid.
                    oAlignment = g_alignArr(item.Index)
                    If Not oAlignment Is Nothing Then


                        ' The range comes from the row text, parsed again against that row's
                        ' alignment.
                        station = Util.valorEstaca(item.SubItems(nStationStartIndex).Text, oAlignment)
                        stationEnd = Util.valorEstaca(item.SubItems(nStationEndIndex).Text, oAlignment)
                        appendResult = ReportWriter.AppendReportAlinhamentoHorizontal(oAlignment, station, stationEnd, g_reportFileName, nRow)
                        If IsNumeric(appendResult) Then

                            nRow = Convert.ToInt32(appendResult)
                        Else

                            MsgBox(appendResult)
                            Exit Sub
                        End If

                        ' ProgressBar.Value is an Integer, so each sum is rounded; the clamp keeps
                        ' it from exceeding Maximum.
                        If Me.ProgressBar.Value + fraction > 100 Then
                            Me.ProgressBar.Value = 100
                        Else
                            Me.ProgressBar.Value = Me.ProgressBar.Value + fraction
                        End If

                    End If
                End If
                Err.Number = 1
            Next


            ' After every row, the bar is hidden and the report opens in the default application.
            Me.ProgressBar.Value = 100
            Me.ProgressBar.Visible = False
            Me.progressBarLabel.Visible = False
            Call General.OpenFileByDefaultBrowser(g_reportFileName)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub ListView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView.SelectedIndexChanged
        ' This event also fires when the selection is cleared. With no selected item the station
        ' edits are disabled, and each Item(0) call fails and is skipped.
        On Error Resume Next

        StartStaEdit.Enabled = ListView.SelectedItems.Count > 0
        EndStaEdit.Enabled = ListView.SelectedItems.Count > 0


        ' Loads the row's displayed stations into the edits, which also raises their TextChanged
        ' handlers.
        StartStaEdit.Text = ListView.SelectedItems.Item(0).SubItems(nStationStartIndex).Text
        EndStaEdit.Text = ListView.SelectedItems.Item(0).SubItems(nStationEndIndex).Text

        ' Parsing the row text here gives the LostFocus checks the row's current range as their
        ' starting bounds.
        g_StartStation = Util.valorEstaca(StartStaEdit.Text, g_alignArr(ListView.SelectedItems.Item(0).Index))
        g_EndStation = Util.valorEstaca(EndStaEdit.Text, g_alignArr(ListView.SelectedItems.Item(0).Index))

        ' When the selection is cleared, this line is skipped, so g_oAlignment keeps the previous
        ' alignment while the edits are disabled.
        g_oAlignment = g_alignArr(ListView.SelectedItems.Item(0).Index)

    End Sub


    Private Sub FileSelectionButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FileSelectionButton.Click
        Try
            Dim dg As New SaveFileDialog

            With dg
                .DefaultExt = "xls"
                .Title = "Select a XLS File"
                .Filter = "XLS Files|*.XLS"
                .FilterIndex = 1
                .ValidateNames = True
                ' The dialog opens on the current report path, and the chosen name replaces both
                ' the path and the text box.
                .FileName = g_reportFileName

                If .ShowDialog <> DialogResult.None Then
                    g_reportFileName = dg.FileName
                    Me.ReportFileNameEdit.Text = g_reportFileName
                Else
                    Exit Sub
                End If
            End With

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Sets every row's check to match the box; it also runs when FillGrid first sets the box.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        Dim i As Integer
        Try

            If CheckBox1.Checked = True Then
                For i = 0 To Me.ListView.Items.Count - 1
                    ListView.Items(i).Checked = True
                Next
            Else
                For i = 0 To Me.ListView.Items.Count - 1
                    ListView.Items(i).Checked = False
                Next
            End If

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try

    End Sub
End Class
