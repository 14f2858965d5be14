' Lets the user pick finished profiles and a station range for each, then writes a
' vertical-by-station report to an XLS file and opens it. On load the form fills a checkable list
' with each finished profile from siteless and site alignments, and keeps a parallel array in
' which slot i holds the profile of list row i. Selecting a row loads its start and end station
' text into two edit boxes. Leaving a box checks the value against the profile and against the
' other bound, and the text-change handlers copy the edited text back into the row. Running the
' report reads those row texts, converts them to numeric stations and appends one section per
' checked profile, continuing from the row number each append returns.
Imports C3DDLL.C3DDLL

Public Class frmVerticalporEstaca

    ''' <summary>
    ''' Profile of the selected list row, set by ListView_SelectedIndexChanged and cleared when the
    ''' form closes or is cancelled.
    ''' </summary>
    Private g_oProfile As Autodesk.AECC.Interop.Land.AeccProfile
    ''' <summary>
    ''' Numeric start and end stations of the selected row. Each LostFocus handler checks its new
    ''' value against the other one, which keeps the start from passing the end.
    ''' </summary>
    Private g_StartStation As Double, g_EndStation As Double, g_sFileName As String
    ''' <summary>
    ''' Full path of the XLS report. It defaults to a file beside the drawing and can be changed
    ''' through the save dialog.
    ''' </summary>
    Private g_reportFileName As String
    ''' <summary>
    ''' These indices serve both as caption slots and as ListView column and sub-item positions.
    ''' Position 0 is the item's own empty text under the check-box column, so the sub-items added
    ''' in FillGrid land at 1 to 5 in this order.
    ''' </summary>
    Const nIncludeIndex = 0
    Const nNameIndex = 1
    Const nDescriptionIndex = 2
    Const nStationStartIndex = 3
    Const nStationEndIndex = 4
    ''' <summary>
    ''' nLastIndex and nAlignNameIndex share the value 5, and GetCaptions sizes the caption array
    ''' from nLastIndex.
    ''' </summary>
    Const nLastIndex = 5
    Const nAlignNameIndex = 5
    ''' <summary>
    ''' Profiles in list-row order: FillGrid stores the profile for row i in slot i, and the Execute
    ''' and selection handlers look profiles up by ListViewItem.Index.
    ''' </summary>
    Private g_profileArr() As Object
    Private sCaptionArr() As String

    ''' <summary>
    ''' Drops the shared Civil 3D application, document and database references held in
    ''' DLLC3DDLLCommands, along with the selected profile, however the form is closed.
    ''' </summary>
    Private Sub frmVerticalporEstaca_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        Try
            DLLC3DDLLCommands.g_oCivilApp = Nothing
            DLLC3DDLLCommands.g_oAeccDoc = Nothing
            DLLC3DDLLCommands.g_oAeccDb = Nothing
            g_oProfile = Nothing
        Catch oEx As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(oEx.Message)
        End Try

    End Sub


    Private Sub frmVerticalporEstaca_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try

            ' ChecaHardLock returns an empty string when the check passes. Any other text is
            ' shown, and the form is closed through CancelButton_Click before anything is loaded.
            Dim sMsg As String = ChecaHardLock()
            If (sMsg <> "") Then
                MsgBox(sMsg)
                Call CancelButton_Click(sender, e)
                Exit Sub
            End If


            Dim acDoc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            Dim acCurDb As Autodesk.AutoCAD.DatabaseServices.Database = acDoc.Database
            Dim docName As String = acDoc.Name

            ' The report defaults to RelVerticalporEstaca.xls in the folder that getDiretorio
            ' returns for the active drawing's name.
            g_reportFileName = getDiretorio(docName) & "RelVerticalporEstaca.xls"
            ' Shared increment used by the report code. ExecuteButton_Click refuses to run when it
            ' is below 0.01.
            DataExtractorVerticalPorEstaca.g_staInc = getDefaultInc()
            ReportFileNameEdit.Text = g_reportFileName

            ProgressBar.Minimum = 0
            ProgressBar.Maximum = 100
            ProgressBar.Visible = False
            progressBarLabel.Visible = False

            ' The captions must exist before the columns are added, because each column title is
            ' read from sCaptionArr.
            GetCaptions()

            ' Create 6 ListView columns. 
            ListView.Columns.Add(sCaptionArr(nIncludeIndex), 40, HorizontalAlignment.Left)
            ListView.Columns.Add(sCaptionArr(nNameIndex), 100, HorizontalAlignment.Left)
            ListView.Columns.Add(sCaptionArr(nDescriptionIndex), 100, HorizontalAlignment.Left)
            ListView.Columns.Add(sCaptionArr(nStationStartIndex), 80, HorizontalAlignment.Left)
            ListView.Columns.Add(sCaptionArr(nStationEndIndex), 80, HorizontalAlignment.Left)
            ListView.Columns.Add(sCaptionArr(nAlignNameIndex), 80, HorizontalAlignment.Left)

            FillGrid()

            ' The station boxes stay disabled until a row is selected;
            ' ListView_SelectedIndexChanged enables them.
            StartStaEdit.Enabled = False
            EndStaEdit.Enabled = False

        Catch oEx As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(oEx.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Walks the siteless alignments first and then each site's alignments, adding one checked row
    ''' per finished profile and recording that profile at the same index in g_profileArr. count
    ''' holds the next row index and advances only for listed profiles, so list rows and array slots
    ''' stay paired even though other profile types are skipped.
    ''' </summary>
    Private Sub FillGrid()

        If (DLLC3DDLLCommands.g_oAeccDb.Sites Is Nothing And DLLC3DDLLCommands.g_oAeccDb.Sites.Count = 0 And DLLC3DDLLCommands.g_oAeccDoc.AlignmentsSiteless.Count = 0) Then
            Exit Sub
        End If

        Dim count As Long = 0

        'get number of alignments
        Dim oAlignment As Autodesk.AECC.Interop.Land.AeccAlignment
        Dim oProfile As Autodesk.AECC.Interop.Land.AeccProfile
        Dim oSite As Autodesk.AECC.Interop.Land.AeccSite

        Dim nNumProfiles As Long = 0

        For Each oAlignment In DLLC3DDLLCommands.g_oAeccDoc.AlignmentsSiteless
            nNumProfiles += oAlignment.Profiles.Count
            ' Grows the array by this alignment's total profile count, so it has at least one slot
            ' per listed row. Preserve keeps the earlier entries, and slots past count stay
            ' Nothing.
            ReDim Preserve g_profileArr(nNumProfiles)
            For Each oProfile In oAlignment.Profiles
                ' Only profiles of Type 2 are listed and stored, but every profile counts toward
                ' nNumProfiles.
                If oProfile.Type = Autodesk.AECC.Interop.Land.AeccProfileType.aeccProfileFinished Then
                    Dim incrementStaStr As String
                    incrementStaStr = oAlignment.StationIndexIncrement
                    Dim profileItem As ListViewItem
                    ' get profile information and set it onto list
                    profileItem = New ListViewItem
                    profileItem.SubItems.Add(oProfile.Name)
                    profileItem.SubItems.Add(oProfile.Description)
                    profileItem.SubItems.Add(oAlignment.GetStationStringWithEquations(oProfile.StartingStation))
                    profileItem.SubItems.Add(oAlignment.GetStationStringWithEquations(oProfile.EndingStation))
                    profileItem.SubItems.Add(oProfile.Alignment.Name)
                    profileItem.Checked = True
                    ListView.Items.Add(profileItem)
                    ' The first change of CheckBox1 raises CheckBox1_CheckedChanged, which checks
                    ' every row added so far. Each row is also checked directly.
                    CheckBox1.Checked = True
                    g_profileArr(count) = oProfile
                    count = count + 1
                End If
            Next
        Next

        ' Site alignments are listed after the siteless ones with the same row-to-slot pairing.
        ' count and nNumProfiles carry on from the first loop.
        For Each oSite In DLLC3DDLLCommands.g_oAeccDb.Sites
            For Each oAlignment In oSite.Alignments
                nNumProfiles += oAlignment.Profiles.Count
                ReDim Preserve g_profileArr(nNumProfiles)
                For Each oProfile In oAlignment.Profiles
                    If oProfile.Type = Autodesk.AECC.Interop.Land.AeccProfileType.aeccProfileFinished Then
                        Dim profileItem As ListViewItem
                        Dim incrementStaStr As String
                        profileItem = New ListViewItem
                        incrementStaStr = oAlignment.StationIndexIncrement
                        profileItem.SubItems.Add(oProfile.Name)
                        profileItem.SubItems.Add(oProfile.Description)
                        profileItem.SubItems.Add(oAlignment.GetStationStringWithEquations(oProfile.StartingStation))
                        profileItem.SubItems.Add(oAlignment.GetStationStringWithEquations(oProfile.EndingStation))
                        profileItem.SubItems.Add(oProfile.Alignment.Name)
                        profileItem.Checked = True
                        ListView.Items.Add(profileItem)
                        CheckBox1.Checked = True
                        g_profileArr(count) = oProfile
                        count = count + 1
                    End If
                Next
            Next
        Next

        If (nNumProfiles = Nothing) Then
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' The upper bound is nLastIndex + 1 = 6, giving seven slots; only slots 0 to 5 are set.
    ''' </summary>
    Private Sub GetCaptions()
        ReDim sCaptionArr(nLastIndex + 1)
        sCaptionArr(nIncludeIndex) = "Incluir"
        sCaptionArr(nNameIndex) = "Nome"
        sCaptionArr(nDescriptionIndex) = "Descrição"
        sCaptionArr(nStationStartIndex) = "Estaca Inicial"
        sCaptionArr(nStationEndIndex) = "Estaca Final"
        sCaptionArr(nAlignNameIndex) = "Alinhamento"
    End Sub

    ''' <summary>
    ''' Returns 50 when GetUnitStr reports "Feet" and 25 for any other unit string. On load the
    ''' result goes to DataExtractorVerticalPorEstaca.g_staInc.
    ''' </summary>
    Private Function getDefaultInc() As Double

        If (GetUnitStr() = "Feet") Then
            getDefaultInc = 50
        Else
            getDefaultInc = 25
        End If

    End Function

    ''' <summary>
    ''' Converts the raw station to text with formataEstacaExibeVerticalPorEstaca and back to a
    ''' number with valorEstaca. The LostFocus handlers compare typed stations against this value
    ''' rather than against the raw profile station.
    ''' </summary>
    Private Function GetRoundedStationVal(rawVal As Double, oAlignment As Autodesk.AECC.Interop.Land.AeccAlignment) As Double
        GetRoundedStationVal = valorEstaca(formataEstacaExibeVerticalPorEstaca(oAlignment, rawVal), oAlignment)
    End Function

    ''' <summary>
    ''' Opens the reports help file at this command's context topic through ReportsHtmlHelp, passing
    ''' 0 as the caller window handle.
    ''' </summary>
    Private Sub HelpButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HelpButton.Click
        Try

            Dim hWndCaller As Long = 0
            Dim sHelpFile As String = getReportsHelpFile()
            ReportsHH_hWnd = ReportsHtmlHelp(hWndCaller, sHelpFile, HH_HELP_CONTEXT, IDH_AECC_REPORTS_CREATE_INCREMENTAL_STATIONING_REPORT_ALIGNMENTS)

        Catch oEx As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(oEx.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Beeps for any key other than Backspace, a digit, '.', '+' or '-'. e.Handled is left unset,
    ''' so the character is still typed, and the text is checked only in EndStaEdit_LostFocus.
    ''' </summary>
    Private Sub EndStaEdit_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles EndStaEdit.KeyPress
        Try
            If (Not (e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Back)) And (e.KeyChar < Chr(Keys.D0) Or e.KeyChar > Chr(Keys.D9))) And e.KeyChar <> "." And CStr(e.KeyChar) <> "+" And CStr(e.KeyChar) <> "-" Then
                Beep()
            End If

        Catch oEx As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(oEx.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Checks the end station when the box loses focus. The value must lie between the selected
    ''' row's start station and the profile's ending station as converted by GetRoundedStationVal.
    ''' An entry that raises an AutoCAD exception while parsing falls back to the previous
    ''' g_EndStation, and an out-of-range entry is reset to the profile's raw ending station.
    ''' </summary>
    Private Sub EndStaEdit_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EndStaEdit.LostFocus

        Try

            Dim oListViewItem As ListViewItem
            If ListView.SelectedItems.Count > 0 Then oListViewItem = ListView.SelectedItems(0)

            ' With no selected row or no profile, the box is cleared and no station changes.
            If (g_oProfile Is Nothing Or oListViewItem Is Nothing) Then
                EndStaEdit.Text = ""
                Exit Sub
            End If

            Dim fNewStation As Double
            Try
                ' valorEstacaV returns text, which is converted to Double here.
                fNewStation = valorEstacaV(EndStaEdit.Text, g_oProfile)
            Catch oEx As Autodesk.AutoCAD.Runtime.Exception
                MsgBox("Please input right format for station.")
                fNewStation = g_EndStation
            End Try

            ' Validate the value
            If fNewStation > GetRoundedStationVal(g_oProfile.EndingStation, g_oProfile.Alignment) Or _
                    fNewStation < g_StartStation Then
                MsgBox("The EndStation Value is out of range")
                fNewStation = g_oProfile.EndingStation
            End If

            g_EndStation = fNewStation
            ' Writing the text raises EndStaEdit_TextChanged, which copies it into the end station column.
            ' ExecuteButton_Click reads the end station from there, so the edited value reaches
            ' the report only through that copy.
            EndStaEdit.Text = g_oProfile.Alignment.GetStationStringWithEquations(fNewStation)
        Catch oEx As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(oEx.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Copies the box text into the selected row's end station column on every change. This
    ''' includes the reformatted text written by EndStaEdit_LostFocus and the text loaded when a row
    ''' is selected.
    ''' </summary>
    Private Sub EndStaEdit_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EndStaEdit.TextChanged

        Try
            Dim oListViewItem As ListViewItem
            If ListView.SelectedItems.Count > 0 Then oListViewItem = ListView.SelectedItems(0)

            If Not (oListViewItem Is Nothing) Then
                oListViewItem.SubItems.Item(nStationEndIndex).Text = EndStaEdit.Text
            End If
        Catch oEx As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(oEx.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Same key filter as EndStaEdit_KeyPress.
    ''' </summary>
    Private Sub StartStaEdit_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles StartStaEdit.KeyPress
        Try
            If (Not (e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Back)) And (e.KeyChar < Chr(Keys.D0) Or e.KeyChar > Chr(Keys.D9))) And e.KeyChar <> "." And CStr(e.KeyChar) <> "+" And CStr(e.KeyChar) <> "-" Then
                Beep()
            End If
        Catch oEx As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(oEx.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Counterpart of EndStaEdit_LostFocus for the start. The value must be at least the profile's
    ''' starting station after GetRoundedStationVal and no greater than g_EndStation. A failed parse
    ''' keeps g_StartStation, and an out-of-range value is reset to the profile's raw starting
    ''' station.
    ''' </summary>
    Private Sub StartStaEdit_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StartStaEdit.LostFocus

        Try
            Dim oListViewItem As ListViewItem
            Try
                If ListView.SelectedItems.Count > 0 Then oListViewItem = ListView.SelectedItems(0)

                If (g_oProfile Is Nothing Or oListViewItem Is Nothing) Then
                    StartStaEdit.Text = ""
                    Exit Sub
                End If

                Dim fNewStation As Double
                Try
                    fNewStation = valorEstacaV(StartStaEdit.Text, g_oProfile)
                Catch oEx As Autodesk.AutoCAD.Runtime.Exception
                    MsgBox("Please input right format for station.")
                    fNewStation = g_StartStation
                End Try

                ' Validate the value
                If fNewStation < GetRoundedStationVal(g_oProfile.StartingStation, g_oProfile.Alignment) Or
                    fNewStation > g_EndStation Then
                    MsgBox("The StartStation Value is out of range")
                    fNewStation = g_oProfile.StartingStation
                End If

                g_StartStation = fNewStation
                ' Through StartStaEdit_TextChanged this text becomes the row's start column, which
                ' ExecuteButton_Click reads.
                StartStaEdit.Text = g_oProfile.Alignment.GetStationStringWithEquations(fNewStation)

            Catch oEx As Autodesk.AutoCAD.Runtime.Exception
                MsgBox(oEx.Message)
            End Try


        Catch oEx As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(oEx.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Copies the start box text into the selected row's start station column.
    ''' </summary>
    Private Sub StartStaEdit_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StartStaEdit.TextChanged

        Try
            Dim oListViewItem As ListViewItem
            If ListView.SelectedItems.Count > 0 Then oListViewItem = ListView.SelectedItems(0)

            If Not (oListViewItem Is Nothing) Then
                oListViewItem.SubItems.Item(nStationStartIndex).Text = StartStaEdit.Text
            End If
        Catch oEx As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(oEx.Message)
        End Try
    End Sub


    Private Sub Frame3_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Frame3.LostFocus

    End Sub

    ''' <summary>
    ''' Also called from the load and execute handlers when the hardlock check fails. It clears the
    ''' shared Civil 3D references before closing and disposing the form.
    ''' </summary>
    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click

        Try

            DLLC3DDLLCommands.g_oCivilApp = Nothing
            DLLC3DDLLCommands.g_oAeccDoc = Nothing
            DLLC3DDLLCommands.g_oAeccDb = Nothing
            g_oProfile = Nothing
            Me.Close()
            Me.Dispose()

        Catch oEx As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(oEx.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Repeats the hardlock check and writes the report header. Then, for each checked row, it
    ''' converts that row's station texts to numbers and appends the profile's section, passing the
    ''' row number the previous call returned. It stops at the first header or append error and
    ''' shows the message; on success it opens the file with OpenFileByDefaultBrowser.
    ''' </summary>
    Private Sub ExecuteButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExecuteButton.Click
        Try

            Dim sMsg As String = ChecaHardLock()
            If (sMsg <> "") Then
                MsgBox(sMsg)
                Call CancelButton_Click(sender, e)
                Exit Sub
            End If
            ' Nothing to report when no finished profile was listed.
            If (ListView.Items.Count = 0) Then
                Exit Sub
            End If

            If (DataExtractorVerticalPorEstaca.g_staInc < 0.01) Then
                MsgBox("The station increment value is invalid.")
                Exit Sub
            End If

            Dim nChecked As Integer
            Dim index As Integer

            Dim profileItem As ListViewItem
            For index = 0 To ListView.Items.Count - 1
                If ListView.Items.Item(index).Checked = True Then
                    nChecked = nChecked + 1
                End If
            Next index

            'set step
            Dim fStep As Single
            ' The header takes the bar to 10, and the remaining 90 is split among the checked
            ' rows. With 3 checked, fStep is 30 and the bar goes 10, 40, 70, 100. With none
            ' checked, the division yields infinity rather than an error, and the loop never adds
            ' it.
            fStep = 90 / nChecked

            progressBarLabel.Enabled = False
            progressBarLabel.Enabled = True
            progressBarLabel.Visible = True

            ProgressBar.Visible = True
            ' WriteReportHeader returns an empty string on success; any other text is an error
            ' message that ends the run.
            Dim sTmp As String = ReportWriter.WriteReportHeader(g_reportFileName, "VERTICALPORESTACA", "")
            If (sTmp <> "") Then
                MsgBox(sTmp)
                Exit Sub
            End If

            ProgressBar.Value = 10

            Dim oProfile As Autodesk.AECC.Interop.Land.AeccProfile
            ' Row passed to the first append. Each later append starts from the number that the
            ' previous one returned.
            Dim nLastRow As Long = 4

            Dim fStartingStation As Double
            Dim fEndStation As Double
            Dim sResult As String
            For index = 0 To ListView.Items.Count - 1
                profileItem = ListView.Items.Item(index)
                If profileItem.Checked = True Then
                    ' The row index doubles as the g_profileArr slot, following the pairing built
                    ' in FillGrid.
                    oProfile = g_profileArr(profileItem.Index)

                    If Not (oProfile Is Nothing) Then
                        'get station
                        ' The String returned by valorEstacaV is converted implicitly to Double.
                        fStartingStation = valorEstacaV(profileItem.SubItems.Item(nStationStartIndex).Text, oProfile)
                        fEndStation = valorEstacaV(profileItem.SubItems.Item(nStationEndIndex).Text, oProfile)

                        sResult = ReportWriter.AppendReportVerticalPorEstaca(oProfile, fStartingStation, fEndStation, g_reportFileName, nLastRow)

                        ' A numeric result is the next row to write. Any other result is an error
                        ' message, which stops the loop and leaves the remaining profiles out.
                        If (IsNumeric(sResult)) Then
                            nLastRow = Convert.ToInt32(sResult)
                        Else
                            MsgBox(sResult)
                            Exit Sub
                        End If

                        ' The sum is rounded when it is assigned to the Integer Value, so it can
                        ' drift past 100. With 7 checked, the step of about 12.86 gives 10, 23,
                        ' 36, 49, 62, 75, 88, and the seventh step would reach 101 without this
                        ' cap.
                        If (ProgressBar.Value + fStep > 100) Then
                            ProgressBar.Value = 100
                        Else
                            ProgressBar.Value = ProgressBar.Value + fStep
                        End If
                    End If

                End If
                Err.Number = 1
            Next index

            ProgressBar.Value = 100
            ProgressBar.Visible = False

            progressBarLabel.Visible = False

            OpenFileByDefaultBrowser(g_reportFileName)

        Catch oEx As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(oEx.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the selected row's station texts into the edit boxes, parses them into g_StartStation
    ''' and g_EndStation, and records the row's profile for the LostFocus checks.
    ''' </summary>
    Private Sub ListView_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListView.SelectedIndexChanged
        ' SelectedIndexChanged also fires when the selection is cleared, which disables the station
        ' edits, and then SelectedItems(0) throws. The resumed statements leave the previous values
        ' in place.
        On Error Resume Next
        StartStaEdit.Enabled = ListView.SelectedItems.Count > 0
        EndStaEdit.Enabled = ListView.SelectedItems.Count > 0
        ' Setting these texts raises the TextChanged handlers, which write the same text back into
        ' the row.
        StartStaEdit.Text = ListView.SelectedItems(0).SubItems(nStationStartIndex).Text
        EndStaEdit.Text = ListView.SelectedItems(0).SubItems(nStationEndIndex).Text
        g_StartStation = valorEstacaV(StartStaEdit.Text, g_profileArr(ListView.SelectedItems(0).Index))
        g_EndStation = valorEstacaV(EndStaEdit.Text, g_profileArr(ListView.SelectedItems(0).Index))
        ' g_oProfile is set last. The LostFocus handlers treat a Nothing profile as "no selection"
        ' and clear their own box.
        g_oProfile = g_profileArr(ListView.SelectedItems(0).Index)
    End Sub


    ''' <summary>
    ''' Lets the user choose the report path. The dialog opens on the current path, and the chosen
    ''' name replaces both g_reportFileName and the displayed path.
    ''' </summary>
    Private Sub FileSelectionButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FileSelectionButton.Click
        Try
            Dim saveDialog As New SaveFileDialog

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
        Catch oEx As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(oEx.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Checks or unchecks every row to match CheckBox1. Single rows can still be toggled
    ''' afterwards.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        Try
            If (CheckBox1.Checked = True) Then
                Dim index As Integer
                For index = 0 To ListView.Items.Count - 1
                    ListView.Items.Item(index).Checked = True
                Next index

            Else
                Dim index As Integer
                For index = 0 To ListView.Items.Count - 1
                    ListView.Items.Item(index).Checked = False
                Next index
            End If
        Catch oEx As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(oEx.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Parses station text of the form index+offset. The characters before the first '+' are the
    ''' index, which is multiplied by the alignment's StationIndexIncrement, and the rest is added
    ''' as the offset. With an increment of 20, "12+5.50" gives 12 * 20 + 5.5 = 245.5. Text without
    ''' a '+' is treated entirely as the index, so "245.5" gives 4910. The Double result is returned
    ''' as a String.
    ''' </summary>
    Private Function valorEstacaV(ByVal valor As String, oProfile As Autodesk.AECC.Interop.Land.AeccProfile) As String

        Dim estacaVal As String = ""
        Dim decimalVal As String = ""
        Dim S As String = ""
        Dim Pos As Integer
        Dim Cont As Integer
        Dim Tam As Integer
        Dim Result As Double
        Dim inc As Integer

        inc = oProfile.Alignment.StationIndexIncrement

        'Calcula onde começa o decimal
        Tam = Len(valor)
        Dim ok As Boolean = False
        For Cont = 1 To Tam
            S = Mid(valor, Cont, 1)
            If S = "+" Then
                ok = True
                Pos = Cont + 1
                ' Pushing Cont past Tam ends the loop at the first '+', so any later '+' remains
                ' in the offset text.
                Cont = Tam + 1
            ElseIf (ok = False And S <> "+") Then
                estacaVal = estacaVal & S
            End If
        Next Cont

        'Calcula parte decimal
        If ok = True Then decimalVal = Mid(valor, Pos, Tam - Pos + 1)

        'Transforma string em valores
        Result = Val(estacaVal) * inc + Val(decimalVal)

        'Retorna resultado
        valorEstacaV = Result

    End Function
End Class
