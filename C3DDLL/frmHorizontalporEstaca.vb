' Dialog that lists the drawing's siteless and site alignments, lets the user narrow each one's
' station range, and writes a per-station horizontal report to a spreadsheet file. Load checks the
' hard lock, then FillGrid fills the ListView and the parallel g_alignArr, whose indices match the
' list rows. Selecting a row copies its start and end text into the two edit boxes and loads
' g_oAlignment, g_StartStation and g_EndStation. LostFocus validates an edited value against those
' fields, and TextChanged writes the value back into the row. ExecuteButton then parses each
' checked row's station text and appends a block per alignment to the report, advancing the row.
Imports System.Windows.Forms
Imports System.Math
Imports Autodesk.AutoCAD.Interop
Imports Autodesk.AECC.Interop
Imports Autodesk.AECC.Interop.Land
Imports C3DDLL.C3DDLL

Public Class frmHorizontalporEstaca

    ''' <summary>
    ''' Alignment of the selected row, set by ListView_SelectedIndexChanged; the LostFocus handlers
    ''' parse and range-check against it, and it is cleared when the form closes or is cancelled.
    ''' </summary>
    Dim g_oAlignment As AeccAlignment
    Dim g_sFileName As String
    Dim g_reportFileName As String
    ''' <summary>
    ''' Numeric station range of the selected row; each LostFocus handler uses the other field as a
    ''' bound, so start cannot pass end and end cannot fall below start.
    ''' </summary>
    Dim g_StartStation As Double
    Dim g_EndStation As Double

    ''' <summary>
    ''' Positions in ListViewItem.SubItems. Each item is built empty, so SubItems(0) is the item's
    ''' own blank text under the check box, and the name, description, start, end and station value
    ''' added in FillGrid become 1 to 5.
    ''' </summary>
    Private Const nIncludeIndex As Integer = 0
    Private Const nNameIndex As Integer = 1
    Private Const nDescriptionIndex As Integer = 2
    Private Const nStationStartIndex As Integer = 3
    Private Const nStationEndIndex As Integer = 4
    Private Const nLastIndex As Integer = 4

    ''' <summary>
    ''' Alignments in the same order as the ListView rows, so a row's Index selects its alignment
    ''' here.
    ''' </summary>
    Private g_alignArr() As Object
    Private sCaptionArr() As String

    Private Sub frmHorizontalporEstaca_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try

            ' Releases the shared references that Load and FillGrid read from DLLC3DDLLCommands,
            ' together with the selected alignment; CancelButton_Click clears the same set before
            ' closing.
            DLLC3DDLLCommands.g_oCivilApp = Nothing
            DLLC3DDLLCommands.g_oAeccDoc = Nothing
            DLLC3DDLLCommands.g_oAeccDb = Nothing
            g_oAlignment = Nothing

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub frmHorizontalporEstaca_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            'Check ReportsHardLock
            Dim mensagem As String
            ' A non-empty message means the lock check failed; the form is then shut through
            ' CancelButton_Click, which also clears the shared references.
            mensagem = Util.ChecaHardLock()
            If mensagem <> "" Then
                MsgBox(mensagem)
                CancelButton_Click(sender, e)
                Exit Sub
            End If
            'Check ReportsHardLock End




            g_sFileName = DLLC3DDLLCommands.g_oCivilApp.Path
            '===================================================================================

            Dim acadDoc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            Dim acadDb As Autodesk.AutoCAD.DatabaseServices.Database = acadDoc.Database
            Dim odocName As String = acadDoc.Name

            ' The default report goes into the directory that Util.getDiretorio returns for the
            ' drawing's path, under a fixed name; FileSelectionButton can change it.
            g_reportFileName = Util.getDiretorio(odocName) & "RelHorizontalporEstaca.xls"
            '2008
            DataExtractorHorizontalPorEstaca.g_staInc = GetDefaultInc()
            ReportFileNameEdit.Text = g_reportFileName
            ProgressBar.Minimum = 0
            ProgressBar.Maximum = 100
            ProgressBar.Visible = False
            progressBarLabel.Visible = False
            ' Captions must exist before the columns are added; the column order matches the
            ' SubItems order built in FillGrid.
            GetCaptions()
            ListView.Columns.Add(sCaptionArr(nIncludeIndex), 40, HorizontalAlignment.Left)
            ListView.Columns.Add(sCaptionArr(nNameIndex), 100, HorizontalAlignment.Left)
            ListView.Columns.Add(sCaptionArr(nDescriptionIndex), 100, HorizontalAlignment.Left)
            ListView.Columns.Add(sCaptionArr(nStationStartIndex), 80, HorizontalAlignment.Left)
            ListView.Columns.Add(sCaptionArr(nStationEndIndex), 80, HorizontalAlignment.Left)
            ListView.Columns.Add(sCaptionArr(5), 80, HorizontalAlignment.Left)

            ' The edit boxes stay disabled until a row is selected.
            Call FillGrid()
            StartStaEdit.Enabled = False
            EndStaEdit.Enabled = False
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one checked row per alignment, siteless ones first, then each site's, and stores each
    ''' alignment in g_alignArr at the row's index. Siteless rows show stations through
    ''' Util.formataEstacaExibeHorizontalPorEstaca and site rows through
    ''' GetStationStringWithEquations, so the two groups may be formatted differently, while both
    ''' are later parsed by Util.valorEstaca.
    ''' </summary>
    Private Sub FillGrid()
        Dim lAlignCnt As Long
        Dim lAlignIndex As Long
        Dim stA As AeccAlignment
        Dim oSite As AeccSite
        Dim sIncrement As String
        Dim oListViewItem As System.Windows.Forms.ListViewItem

        ' Nothing to list when the drawing has neither sites nor siteless alignments.
        If DLLC3DDLLCommands.g_oAeccDb.Sites.Count = 0 And DLLC3DDLLCommands.g_oAeccDoc.AlignmentsSiteless.Count = 0 Then
            Exit Sub
        End If

        lAlignIndex = 0
        lAlignCnt = DLLC3DDLLCommands.g_oAeccDoc.AlignmentsSiteless.Count
        ' ReDim sets the upper bound, so the array holds one slot more than the count; Preserve
        ' keeps the entries when site counts are added below. Example: 2 siteless alignments and
        ' one site with 3 give bound 5, with rows 0 to 4 filled.
        ReDim Preserve g_alignArr(lAlignCnt)

        For Each stA In DLLC3DDLLCommands.g_oAeccDoc.AlignmentsSiteless
            sIncrement = stA.StationIndexIncrement
            oListViewItem = New System.Windows.Forms.ListViewItem
            oListViewItem.SubItems.Add(stA.Name)
            oListViewItem.SubItems.Add(stA.Description)
            oListViewItem.SubItems.Add(Util.formataEstacaExibeHorizontalPorEstaca(stA, stA.StartingStation))
            oListViewItem.SubItems.Add(Util.formataEstacaExibeHorizontalPorEstaca(stA, stA.EndingStation))
            oListViewItem.SubItems.Add(stA.StationIndexIncrement)
            oListViewItem.Checked = True
            ' Setting the header box fires CheckBox1_CheckedChanged, which checks every row
            ' already in the list.
            CheckBox1.Checked = True
            g_alignArr(lAlignIndex) = stA
            lAlignIndex = lAlignIndex + 1

            ListView.Items.Add(oListViewItem)
        Next stA

        For Each oSite In DLLC3DDLLCommands.g_oAeccDb.Sites
            ' Growing the bound by each site's count keeps lAlignIndex inside the array as it
            ' continues past the siteless rows.
            lAlignCnt = lAlignCnt + oSite.Alignments.Count
            ReDim Preserve g_alignArr(lAlignCnt)

            For Each stA In oSite.Alignments
                oListViewItem = New System.Windows.Forms.ListViewItem
                sIncrement = stA.StationIndexIncrement
                oListViewItem.SubItems.Add(stA.Name)
                oListViewItem.SubItems.Add(stA.Description)
                oListViewItem.SubItems.Add(stA.GetStationStringWithEquations(stA.StartingStation))
                oListViewItem.SubItems.Add(stA.GetStationStringWithEquations(stA.EndingStation))
                oListViewItem.SubItems.Add(stA.StationIndexIncrement)
                oListViewItem.Checked = True
                CheckBox1.Checked = True
                g_alignArr(lAlignIndex) = stA
                lAlignIndex = lAlignIndex + 1

                ListView.Items.Add(oListViewItem)
            Next stA
        Next oSite

        If lAlignCnt = 0 Then
            Exit Sub
        End If
    End Sub

    Private Sub GetCaptions()
        ReDim sCaptionArr(6)
        sCaptionArr(nIncludeIndex) = "Incluir"
        sCaptionArr(nNameIndex) = "Nome"
        sCaptionArr(nDescriptionIndex) = "Descrição"
        sCaptionArr(nStationStartIndex) = "Estaca Inicial"
        sCaptionArr(nStationEndIndex) = "Estaca Final"
        sCaptionArr(5) = "Valor da Estaca"
    End Sub

    Private Function GetDefaultInc() As Double
        Dim retVal As Double
        ' Compares the unit name from General.GetUnitStr with "Feet"; a feet drawing takes 50 and
        ' any other string takes 25.
        If General.GetUnitStr() = "Feet" Then
            retVal = 50
        Else
            retVal = 25
        End If

        GetDefaultInc = retVal
    End Function


    ''' <summary>
    ''' Turns a station into its display text and parses it back, so range limits carry the same
    ''' rounding as the text the user edits; the LostFocus handlers compare input against these
    ''' limits.
    ''' </summary>
    Private Function GetRoundedStationVal(ByVal rawVal As Double, ByVal oAlignment As AeccAlignment) As Double

        GetRoundedStationVal = Util.valorEstaca(Util.formataEstacaExibeHorizontalPorEstaca(oAlignment, rawVal), oAlignment)

    End Function
    Private Sub HelpButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HelpButton.Click
        Try
            Dim hWndCaller As Long = 0
            Dim varCaminhoChm As String = General.getReportsHelpFile()
            ' Opens the reports help file at a fixed context id, with no owner window.
            General.ReportsHH_hWnd = General.ReportsHtmlHelp(hWndCaller, varCaminhoChm, General.HH_HELP_CONTEXT, &H166E)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub EndStaEdit_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles EndStaEdit.KeyPress
        Try
            ' And binds tighter than Or in this test. The handler only beeps; e.Handled stays
            ' unset, so the character is still entered, and the value is checked in the LostFocus
            ' handler.
            If (e.KeyChar <> Microsoft.VisualBasic.ChrW(Keys.Back)) And (e.KeyChar < Microsoft.VisualBasic.ChrW(Keys.D0)) Or (e.KeyChar > Microsoft.VisualBasic.ChrW(Keys.D9)) And (e.KeyChar <> "."c) And (CStr(e.KeyChar) <> "+") And (CStr(e.KeyChar) <> "-") Then Beep()
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub EndStaEdit_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles EndStaEdit.LostFocus
        Try

            Dim dTempStaVal As Double
            Dim oListViewItem As System.Windows.Forms.ListViewItem

            ' Without a selected row the local stays Nothing, which the next check relies on.
            If ListView.SelectedItems.Count > 0 Then oListViewItem = ListView.SelectedItems(0)

            'if there is no selected alignment or error occur, just return it
            If g_oAlignment Is Nothing Or oListViewItem Is Nothing Then
                EndStaEdit.Text = ""
                Exit Sub
            End If

            Try
                ' A parse that throws Autodesk.AutoCAD.Runtime.Exception falls back to the last
                ' accepted end station.
                dTempStaVal = Util.valorEstaca(EndStaEdit.Text, g_oAlignment)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                MsgBox("Please input right format for station.")
                dTempStaVal = g_EndStation
            End Try

            ' The upper bound is the ending station after display rounding; the lower bound is the
            ' current start. Example: if the ending station rounds to 540 and the start is 100,
            ' input of 545 or 90 fails and 300 passes.
            If dTempStaVal > GetRoundedStationVal(g_oAlignment.EndingStation, g_oAlignment) Or dTempStaVal < g_StartStation Then
                MsgBox("The EndStation Value is out of range")
                ' The reset uses the raw ending station, not the rounded limit.
                dTempStaVal = g_oAlignment.EndingStation
            End If

            g_EndStation = dTempStaVal
            ' Writing the formatted text fires EndStaEdit_TextChanged, which copies it into the
            ' selected row, where ExecuteButton reads it.
            EndStaEdit.Text = Util.formataEstacaExibeHorizontalPorEstaca(g_oAlignment, dTempStaVal)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub EndStaEdit_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles EndStaEdit.TextChanged
        Try
            Dim oListViewItem As System.Windows.Forms.ListViewItem
            If ListView.SelectedItems.Count > 0 Then oListViewItem = ListView.SelectedItems(0)
            If Not oListViewItem Is Nothing Then
                ' The row's end cell is where ExecuteButton reads the edited end, so each change
                ' is copied there at once.
                oListViewItem.SubItems(nStationEndIndex).Text = EndStaEdit.Text
            End If

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub StartStaEdit_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles StartStaEdit.KeyPress
        Try
            ' Same key test and beep-only behaviour as EndStaEdit_KeyPress.
            If (e.KeyChar <> Microsoft.VisualBasic.ChrW(Keys.Back)) And (e.KeyChar < Microsoft.VisualBasic.ChrW(Keys.D0)) Or (e.KeyChar > Microsoft.VisualBasic.ChrW(Keys.D9)) And (e.KeyChar <> "."c) And (CStr(e.KeyChar) <> "+") And (CStr(e.KeyChar) <> "-") Then Beep()
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub StartStaEdit_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartStaEdit.LostFocus
        Try
            Dim dTempStaVal As Double
            Dim oListViewItem As System.Windows.Forms.ListViewItem

            If ListView.SelectedItems.Count > 0 Then oListViewItem = ListView.SelectedItems(0)

            'if there is no selected alignment or error occur, just return it
            If g_oAlignment Is Nothing Or oListViewItem Is Nothing Then
                StartStaEdit.Text = ""
                Exit Sub
            End If

            Try
                dTempStaVal = Util.valorEstaca(StartStaEdit.Text, g_oAlignment)
            Catch ex As Autodesk.AutoCAD.Runtime.Exception
                MsgBox("Please input right format for station.")
                dTempStaVal = g_StartStation
            End Try

            ' Mirror of the end check: start must be at least the rounded starting station and no
            ' greater than g_EndStation; on failure it resets to the raw starting station.
            If dTempStaVal > g_EndStation Or dTempStaVal < GetRoundedStationVal(g_oAlignment.StartingStation, g_oAlignment) Then
                MsgBox("The StartStation Value is out of range")
                dTempStaVal = g_oAlignment.StartingStation
            End If

            g_StartStation = dTempStaVal
            ' This formatted text reaches the row through StartStaEdit_TextChanged.
            StartStaEdit.Text = Util.formataEstacaExibeHorizontalPorEstaca(g_oAlignment, dTempStaVal)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub StartStaEdit_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartStaEdit.TextChanged
        Try
            Dim oListViewItem As System.Windows.Forms.ListViewItem
            If ListView.SelectedItems.Count > 0 Then oListViewItem = ListView.SelectedItems(0)
            If Not oListViewItem Is Nothing Then
                oListViewItem.SubItems(nStationStartIndex).Text = StartStaEdit.Text
            End If

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub Frame3_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Frame3.LostFocus

    End Sub

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Try
            DLLC3DDLLCommands.g_oCivilApp = Nothing
            DLLC3DDLLCommands.g_oAeccDoc = Nothing
            DLLC3DDLLCommands.g_oAeccDb = Nothing
            g_oAlignment = Nothing
            ' Load and ExecuteButton also call this handler when the lock check fails.
            Me.Close()
            Me.Dispose()
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub ExecuteButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExecuteButton.Click
        Try
            '2008
            'Check ReportsHardLock
            Dim mensagem As String
            ' The lock is checked again before the run, with the same shutdown path as Load.
            mensagem = Util.ChecaHardLock()
            If mensagem <> "" Then
                MsgBox(mensagem)
                CancelButton_Click(sender, e)
                Exit Sub
            End If
            'Check ReportsHardLock End

            If ListView.Items.Count = 0 Then
                Exit Sub
            End If

            ' Guards the increment set in Load from GetDefaultInc.
            If DataExtractorHorizontalPorEstaca.g_staInc < 0.01 Then
                MsgBox("The station increment value is invalid.")
                Exit Sub
            End If

            Dim iCount As Integer
            Dim lItemCount As Integer
            lItemCount = 0
            For iCount = 0 To ListView.Items.Count - 1
                If ListView.Items(iCount).Checked = True Then
                    lItemCount = lItemCount + 1
                End If
            Next iCount
            Dim lProgressBarIncrement As Single
            ' The loop shares 90 points of the bar, after the 10 set once the header is written.
            ' Example: 3 checked rows add 30 each, giving 10 + 90 = 100; with none checked the
            ' quotient is infinite, but no row uses it.
            lProgressBarIncrement = 90 / lItemCount
            Dim stA As AeccAlignment
            Dim dStartSta As Double
            Dim dEndSta As Double
            Dim oListViewItem As System.Windows.Forms.ListViewItem
            Dim lCurrentRow As Long
            Dim sAppendResult As String

            'start progress bar
            progressBarLabel.Enabled = False
            progressBarLabel.Enabled = True
            progressBarLabel.Visible = True
            'Change ProgressBar.Value here to progress percent
            ProgressBar.Visible = True
            Dim sErrorMsg As String
            ' The header call returns an empty string on success, otherwise a message that is
            ' shown before stopping.
            sErrorMsg = ReportWriter.WriteReportHeader(g_reportFileName, "HORIZONTALPORESTACA", "")
            If sErrorMsg <> "" Then
                MsgBox(sErrorMsg)
                Exit Sub
            End If
            ProgressBar.Value = 10

            ' Alignment data starts at row 4; each append returns the next free row as a numeric
            ' string, or an error text that ends the run.
            lCurrentRow = 4

            For iCount = 0 To ListView.Items.Count - 1

                oListViewItem = ListView.Items(iCount)
                If oListViewItem.Checked = True Then
                    ' Row Index maps straight into g_alignArr because FillGrid filled both in the
                    ' same order.
                    stA = g_alignArr(oListViewItem.Index)
                    If Not stA Is Nothing Then
                        ' Stations come from the row text, so edits made through the start and end
                        ' boxes take effect here.
                        dStartSta = Util.valorEstaca(oListViewItem.SubItems(nStationStartIndex).Text, stA)
                        dEndSta = Util.valorEstaca(oListViewItem.SubItems(nStationEndIndex).Text, stA)

                        sAppendResult = ReportWriter.AppendReportHorizontalPorEstaca(stA, dStartSta, dEndSta, g_reportFileName, lCurrentRow)
                        If IsNumeric(sAppendResult) Then
                            lCurrentRow = Convert.ToInt32(sAppendResult)
                        Else
                            MsgBox(sAppendResult)
                            Exit Sub
                        End If
                        ' Caps the bar at 100 so the accumulated increments cannot push Value past
                        ' Maximum.
                        If ProgressBar.Value + lProgressBarIncrement > 100 Then
                            ProgressBar.Value = 100
                        Else
                            ProgressBar.Value = ProgressBar.Value + lProgressBarIncrement
                        End If
                    End If
                End If
                Err.Number = 1
            Next iCount

            ProgressBar.Value = 100
            ProgressBar.Visible = False
            'stop progress bar
            progressBarLabel.Visible = False

            ' Opens the finished report with General.OpenFileByDefaultBrowser.
            General.OpenFileByDefaultBrowser(g_reportFileName)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Runs on deselection too, which disables the station edits. Resume Next lets each line that
    ''' reads SelectedItems(0) fail independently. The range checks compare against g_StartStation
    ''' and g_EndStation, which are loaded here.
    ''' </summary>
    Private Sub ListView_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView.SelectedIndexChanged
        On Error Resume Next
        StartStaEdit.Enabled = ListView.SelectedItems.Count > 0
        EndStaEdit.Enabled = ListView.SelectedItems.Count > 0
        StartStaEdit.Text = ListView.SelectedItems(0).SubItems(nStationStartIndex).Text
        EndStaEdit.Text = ListView.SelectedItems(0).SubItems(nStationEndIndex).Text
        g_StartStation = Util.valorEstaca(StartStaEdit.Text, g_alignArr(ListView.SelectedItems(0).Index))
        g_EndStation = Util.valorEstaca(EndStaEdit.Text, g_alignArr(ListView.SelectedItems(0).Index))
        ' On deselection each line reading SelectedItems(0) errors and is skipped, so the boxes
        ' and these fields keep the last row's values; the LostFocus handlers then find no
        ' selected row and clear the box.
        g_oAlignment = g_alignArr(ListView.SelectedItems(0).Index)
    End Sub

    Private Sub FileSelectionButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FileSelectionButton.Click
        Try
            ' The dialog starts at the current report path; a chosen name replaces both the path
            ' ExecuteButton writes to and the text box.
            Dim odlg As New SaveFileDialog
            With odlg
                .DefaultExt = "xls"
                .Title = "Select a XLS File"
                .Filter = "XLS Files|*.XLS"
                .FilterIndex = 1
                .ValidateNames = True
                .FileName = g_reportFileName
                If .ShowDialog Then
                    g_reportFileName = odlg.FileName
                    ReportFileNameEdit.Text = g_reportFileName
                Else
                    Exit Sub
                End If
            End With
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The header box checks or unchecks every row; ExecuteButton reports only checked rows.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        Try
            Dim iCount As Integer
            If CheckBox1.Checked Then
                For iCount = 0 To ListView.Items.Count - 1
                    ListView.Items(iCount).Checked = True
                Next iCount
            Else
                For iCount = 0 To ListView.Items.Count - 1
                    ListView.Items(iCount).Checked = False
                Next iCount
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
