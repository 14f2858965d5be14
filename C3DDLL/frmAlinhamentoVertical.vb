' Lists every finished profile on the document's siteless alignments and on each site's
' alignments, lets the user narrow each profile's start and end stations, and writes the checked
' profiles to a spreadsheet report that is then opened. FillGrid fills the list view and
' g_profileArr in the same order, so a row's Index is also the slot of its profile, and every
' later step relies on that. Selecting a row loads its stations into the two edit boxes and makes
' its profile current in g_oProfile. Edits are validated when a box loses focus and copied back
' into the row, and ExecuteButton_Click reads the stations from the rows. FillGrid reads the
' document and database from DLLC3DDLLCommands, so these must be set before the form loads; they
' are cleared when it closes or is cancelled.
Imports AeccLandLib = Autodesk.AECC.Interop.Land
Imports C3DDLL.C3DDLL

Public Class frmAlinhamentoVertical
    ''' <summary>
    ''' Profile of the currently selected row. It is Nothing until a row is selected, and both
    ''' LostFocus handlers empty their box and stop while it is Nothing.
    ''' </summary>
    Dim g_oProfile As AeccLandLib.AeccProfile
    ''' <summary>
    ''' Start and end stations of the selected row, as parsed by valorEstacaV. Each LostFocus
    ''' handler checks its new value against the other, so the start may not pass the end.
    ''' </summary>
    Dim g_StartStation As Double
    Dim g_EndStation As Double
    Dim g_sFileName As String

    ''' <summary>
    ''' Full path of the spreadsheet to write. It defaults to RelAlinhamentoVertical.xls in the
    ''' folder returned for the drawing, and it can be replaced through the save dialog.
    ''' </summary>
    Dim g_reportFileName As String

    ''' <summary>
    ''' These indices are both the column order added in Load and the SubItems positions. A new
    ''' ListViewItem already holds SubItems(0), so the five values added in FillGrid land at 1 to 5.
    ''' </summary>
    Const nIncludeIndex = 0 ' include or not
    Const nNameIndex = 1 ' profile name
    Const nDescriptionIndex = 2 ' profile description
    Const nStationStartIndex = 3 ' starting station
    Const nStationEndIndex = 4 ' ending station
    Const nAlignNameIndex = 5 ' alignment name
    Const nLastIndex = 5 ' last index

    ''' <summary>
    ''' Column captions, filled by GetCaptions and indexed by the constants above.
    ''' </summary>
    Dim sCaptionArr() As String

    ''' <summary>
    ''' Profiles indexed by list view row. Slots past the last finished profile stay Nothing.
    ''' </summary>
    Dim g_profileArr() As Object

    ''' <summary>
    ''' Drops the profile and the shared Civil 3D references when the form closes, so a later use of
    ''' the form needs them set again.
    ''' </summary>
    Private Sub frmAlinhamentoVertical_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        Try
            g_oProfile = Nothing
            DLLC3DDLLCommands.g_oCivilApp = Nothing
            DLLC3DDLLCommands.g_oAeccDoc = Nothing
            DLLC3DDLLCommands.g_oAeccDb = Nothing
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the default report path and hides the progress display until a report runs. It then
    ''' adds the six columns in the order of the index constants, fills the rows, and keeps the
    ''' station boxes disabled until a row is selected.
    ''' </summary>
    Private Sub frmAlinhamentoVertical_Load(ByVal sender As Object, _
        ByVal e As System.EventArgs) Handles Me.Load
        Try
            Dim p_db As Autodesk.AutoCAD.DatabaseServices.Database
            Dim p_doc As Autodesk.AutoCAD.ApplicationServices.Document
            p_doc = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
            p_db = p_doc.Database

            Dim documentName As String
            documentName = p_doc.Name

            g_reportFileName = C3DDLL.Util.getDiretorio(documentName) & "RelAlinhamentoVertical.xls"
            ReportFileNameEdit.Text = g_reportFileName

            ProgressBar.Minimum = 0
            ProgressBar.Maximum = 100
            ProgressBar.Visible = False
            progressBarLabel.Visible = False

            GetCaptions()

            ListView.Columns.Add(sCaptionArr(nIncludeIndex), 40, HorizontalAlignment.Left)
            ListView.Columns.Add(sCaptionArr(nNameIndex), 100, HorizontalAlignment.Left)
            ListView.Columns.Add(sCaptionArr(nDescriptionIndex), 100, HorizontalAlignment.Left)
            ListView.Columns.Add(sCaptionArr(nStationStartIndex), 80, HorizontalAlignment.Left)
            ListView.Columns.Add(sCaptionArr(nStationEndIndex), 80, HorizontalAlignment.Left)
            ListView.Columns.Add(sCaptionArr(nAlignNameIndex), 80, HorizontalAlignment.Left)

            FillGrid()

            StartStaEdit.Enabled = False
            EndStaEdit.Enabled = False

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Scans siteless alignments first, then each site's alignments, adding one checked row per
    ''' finished profile and skipping other profile types. It returns at once when there are no
    ''' sites and no siteless alignments.
    ''' </summary>
    Private Sub FillGrid()
        Dim nCount As Long

        If DLLC3DDLLCommands.g_oAeccDb.Sites.Count = 0 And DLLC3DDLLCommands.g_oAeccDoc.AlignmentsSiteless.Count = 0 Then Exit Sub

        Dim nIndex As Long
        Dim pAlignment As AeccLandLib.AeccAlignment
        Dim pProfile As AeccLandLib.AeccProfile

        Dim sIncrement As String
        Dim pListItem As ListViewItem

        Dim pSite As AeccLandLib.AeccSite

        nIndex = 0

        For Each pAlignment In DLLC3DDLLCommands.g_oAeccDoc.AlignmentsSiteless
            ' The array grows by the alignment's total profile count, not only its finished ones,
            ' so it is at least as long as the rows. For example, alignments with 3 and 2
            ' profiles, of which 1 and 2 are finished, give upper bound 5 and fill slots 0 to 2.
            nCount = nCount + pAlignment.Profiles.Count
            ReDim Preserve g_profileArr(nCount)

            For Each pProfile In pAlignment.Profiles
                If pProfile.Type = AeccLandLib.AeccProfileType.aeccProfileFinished Then

                    pListItem = New ListViewItem
                    sIncrement = pAlignment.StationIndexIncrement

                    pListItem.SubItems.Add(pProfile.Name)
                    pListItem.SubItems.Add(pProfile.Description)
                    ' Stations are shown as the alignment's station string, which valorEstacaV
                    ' later parses back.
                    pListItem.SubItems.Add(pAlignment.GetStationStringWithEquations(pProfile.StartingStation))
                    pListItem.SubItems.Add(pAlignment.GetStationStringWithEquations(pProfile.EndingStation))
                    pListItem.SubItems.Add(pProfile.Alignment.Name)
                    pListItem.Checked = True


                    ListView.Items.Add(pListItem)

                    ' CheckedChanged fires only when the value changes, so only the first finished
                    ' profile triggers the check-all handler.
                    CheckBox1.Checked = True

                    ' nIndex counts only added rows, which keeps the array slot equal to the row's
                    ' Index.
                    g_profileArr(nIndex) = pProfile
                    nIndex = nIndex + 1
                End If
            Next
        Next

        'From objects in Sites
        For Each pSite In DLLC3DDLLCommands.g_oAeccDb.Sites

            For Each pAlignment In pSite.Alignments

                ' Uses the same sizing and row order as the siteless loop; nCount and nIndex carry
                ' over, so site rows follow the siteless ones.
                nCount = nCount + pAlignment.Profiles.Count
                ReDim Preserve g_profileArr(nCount)

                For Each pProfile In pAlignment.Profiles
                    If pProfile.Type = AeccLandLib.AeccProfileType.aeccProfileFinished Then

                        pListItem = New ListViewItem
                        sIncrement = pAlignment.StationIndexIncrement

                        pListItem.SubItems.Add(pProfile.Name)
                        pListItem.SubItems.Add(pProfile.Description)
                        pListItem.SubItems.Add(pAlignment.GetStationStringWithEquations(pProfile.StartingStation))
                        pListItem.SubItems.Add(pAlignment.GetStationStringWithEquations(pProfile.EndingStation))
                        pListItem.SubItems.Add(pProfile.Alignment.Name)
                        pListItem.Checked = True


                        ListView.Items.Add(pListItem)

                        CheckBox1.Checked = True

                        g_profileArr(nIndex) = pProfile
                        nIndex = nIndex + 1
                    End If
                Next
            Next
        Next

        If nCount = 0 Then Exit Sub

    End Sub

    Private Sub GetCaptions()

        ' ReDim to nLastIndex + 1 gives slots 0 to 6, one more than the six captions written.
        ReDim Me.sCaptionArr(nLastIndex + 1)

        Me.sCaptionArr(nIncludeIndex) = "Incluir"
        Me.sCaptionArr(nNameIndex) = "Nome"
        Me.sCaptionArr(nDescriptionIndex) = "Descrição"
        Me.sCaptionArr(nStationStartIndex) = "Estaca Inicial"
        Me.sCaptionArr(nStationEndIndex) = "Estaca Final"
        Me.sCaptionArr(nAlignNameIndex) = "Alinhamento"

    End Sub

    ''' <summary>
    ''' Returns the default station increment by drawing unit: 50 when the unit string is Feet,
    ''' otherwise 25.
    ''' </summary>
    Private Function GetDefaultInc() As Double
        If General.GetUnitStr() = "Feet" Then
            GetDefaultInc = 50
        Else 'metric
            GetDefaultInc = 25
        End If
    End Function

    ''' <summary>
    ''' Turns a raw station into its station string and parses it back, so profile limits are
    ''' compared on the same scale as typed values. The parse uses the increment of g_oProfile's
    ''' alignment rather than oAlignment's, which matches because both callers pass
    ''' g_oProfile.Alignment.
    ''' </summary>
    Private Function GetRoundedStationVal(rawVal As Double, _
                                          oAlignment As AeccLandLib.AeccAlignment) As Double

        GetRoundedStationVal = valorEstacaV(oAlignment.GetStationStringWithEquations(rawVal), g_oProfile)

    End Function


    ''' <summary>
    ''' Opens the HTML help at a fixed report context id, passing 0 as the caller window handle.
    ''' </summary>
    Private Sub HelpButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HelpButton.Click
        Try
            Dim helpFile As String
            Dim hWndCaller As Long
            hWndCaller = 0

            helpFile = General.getReportsHelpFile()

            General.ReportsHH_hWnd = General.ReportsHtmlHelp(hWndCaller, helpFile, _
                General.HH_HELP_CONTEXT, General.IDH_AECC_REPORTS_CREATE_PVI_STATION_AND_CURVE_REPORT)
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Beeps for any key other than backspace, a digit, '.', '+' or '-'. e.Handled is not set, so
    ''' the key still reaches the box.
    ''' </summary>
    Private Sub EndStaEdit_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles EndStaEdit.KeyPress
        'filter out invalid characters
        Try
            If e.KeyChar <> Chr(Keys.Back) And (e.KeyChar < Chr(Keys.D0) Or e.KeyChar > _
                Chr(Keys.D9)) And e.KeyChar <> "."c And e.KeyChar <> "+" And e.KeyChar <> "-" Then
                Beep()
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Validates the typed end station when the box loses focus, then rewrites it as the
    ''' alignment's station string.
    ''' </summary>
    Private Sub EndStaEdit_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EndStaEdit.LostFocus

        Try
            Dim newEndStation As Double
            Dim listItem As ListViewItem
            Dim ex1 As Autodesk.AutoCAD.Runtime.Exception
            If ListView.SelectedItems.Count > 0 Then listItem = ListView.SelectedItems.Item(0)


            ' Without a selected row and profile there is nothing to validate against, so the box
            ' is emptied.
            If g_oProfile Is Nothing Or listItem Is Nothing _
                Then
                EndStaEdit.Text = ""
                Exit Sub
            End If


            ' Only an AutoCAD runtime exception is caught here, in which case the previous end
            ' station is kept.
            Try
                newEndStation = valorEstacaV(EndStaEdit.Text, g_oProfile)
            Catch ex1
                MsgBox("Please input right format for station.")
                newEndStation = g_EndStation
            End Try

            ' The end must lie between the current start and the profile's end, both on the parsed
            ' scale. With increment 20, start 100 and profile end 500, typing 30+0 gives 600, so
            ' the value is reset.
            If newEndStation > GetRoundedStationVal(g_oProfile.EndingStation, g_oProfile.Alignment) _
                Or newEndStation < g_StartStation Then

                MsgBox("The EndStation Value is out of range")

                ' On reset the raw EndingStation is stored, not a parsed value.
                newEndStation = g_oProfile.EndingStation

            End If

            g_EndStation = newEndStation
            ' Setting Text fires EndStaEdit_TextChanged, which copies the new text into the
            ' selected row for ExecuteButton_Click.
            EndStaEdit.Text = g_oProfile.Alignment.GetStationStringWithEquations(newEndStation)


        Catch ex2 As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex2.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Keeps the row's end-station cell in step with the box, because the report reads stations
    ''' from the row and not from the box.
    ''' </summary>
    Private Sub EndStaEdit_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EndStaEdit.TextChanged
        Try
            Dim listItem As ListViewItem
            If ListView.SelectedItems.Count > 0 Then listItem = ListView.SelectedItems.Item(0)

            'list view will be null when tab loses focus because listview's OnSelChange does a set focus
            'this is a side effect and it seems to work ok. It seems to rectify the selection at the time of
            'losing focus

            If listItem Is Nothing Then Exit Sub
            listItem.SubItems(nStationEndIndex).Text = EndStaEdit.Text

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Applies the same key filter as the end-station box.
    ''' </summary>
    Private Sub StartStaEdit_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles StartStaEdit.KeyPress
        Try
            If e.KeyChar <> Chr(Keys.Back) And (e.KeyChar < Chr(Keys.D0) Or e.KeyChar > _
                Chr(Keys.D9)) And e.KeyChar <> "."c And e.KeyChar <> "+" And e.KeyChar <> "-" Then
                Beep()
            End If
        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors EndStaEdit_LostFocus for the start station: the value must not fall below the
    ''' profile's start on the parsed scale, nor above the current end.
    ''' </summary>
    Private Sub StartStaEdit_LostFocus(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles StartStaEdit.LostFocus

        Try
            Dim newStartSta As Double
            Dim listItem As ListViewItem

            Dim ex1 As Autodesk.AutoCAD.Runtime.Exception
            If ListView.SelectedItems.Count > 0 Then listItem = ListView.SelectedItems.Item(0)

            If g_oProfile Is Nothing Or listItem Is Nothing Then
                StartStaEdit.Text = ""
                Exit Sub
            End If


            Try
                newStartSta = valorEstacaV(StartStaEdit.Text, g_oProfile)
            Catch ex1
                MsgBox("Please input right format for station.")
                newStartSta = g_StartStation
            End Try

            If newStartSta < GetRoundedStationVal(g_oProfile.StartingStation, g_oProfile.Alignment) _
                Or newStartSta > g_EndStation Then

                MsgBox("The StartStation Value is out of range")
                ' On reset the raw StartingStation is stored.
                newStartSta = g_oProfile.StartingStation

            End If

            g_StartStation = newStartSta
            ' This fires StartStaEdit_TextChanged, which writes the formatted station into the
            ' selected row.
            StartStaEdit.Text = g_oProfile.Alignment.GetStationStringWithEquations(newStartSta)


        Catch ex2 As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex2.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the start-station text into the selected row so the report uses it.
    ''' </summary>
    Private Sub StartStaEdit_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles StartStaEdit.TextChanged
        Try
            Dim listItem As ListViewItem

            If ListView.SelectedItems.Count > 0 Then listItem = ListView.SelectedItems.Item(0)

            If listItem Is Nothing Then Exit Sub
            listItem.SubItems(nStationStartIndex).Text = StartStaEdit.Text

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub Frame3_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Frame3.LostFocus
    End Sub

    ''' <summary>
    ''' Clears the same references as FormClosed, then closes and disposes the form.
    ''' </summary>
    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Try
            g_oProfile = Nothing
            DLLC3DDLLCommands.g_oCivilApp = Nothing
            DLLC3DDLLCommands.g_oAeccDoc = Nothing
            DLLC3DDLLCommands.g_oAeccDb = Nothing

            Me.Close()
            Me.Dispose()

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Checks the hard lock and writes the report header. It then appends one block per checked
    ''' row, reading each row's stations from its cells and its profile from g_profileArr at the
    ''' row's Index, and finally opens the file.
    ''' </summary>
    Private Sub ExecuteButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExecuteButton.Click
        Dim n_reg As Integer
        Try
            Dim listItem As ListViewItem

            Dim reportLine As String
            Dim i As Integer

            Dim HardLockMsg As String
            ' A non-empty message from the hard-lock check stops the report before anything is
            ' written.
            HardLockMsg = C3DDLL.Util.ChecaHardLock()
            If HardLockMsg <> "" Then
                MsgBox(HardLockMsg)
                Exit Sub
            End If

            If ListView.Items.Count = 0 Then Exit Sub
            For i = 0 To ListView.Items.Count - 1 Step 1
                If (ListView.Items(i).Checked) Then
                    n_reg = n_reg + 1
                End If
            Next i

            Dim incValue As Single
            ' The bar is set to 10 after the header, and the remaining 90 is shared among checked
            ' rows. With 4 rows each step is 22.5, and CInt rounds half to even, giving 10, 32,
            ' 54, 76, 98 and then 100 at the end.
            incValue = 90 / n_reg

            progressBarLabel.Enabled = False
            progressBarLabel.Enabled = True

            progressBarLabel.Visible = True
            ProgressBar.Visible = True


            Dim txtHeader As String
            Dim startStation As Double
            Dim endStation As Double

            ' An empty return means the header was written; any other text is an error message and
            ' ends the run.
            txtHeader = ReportWriter.WriteReportHeader(g_reportFileName, "ALINHAMENTOVERTICAL", "")

            If (Not txtHeader = "") Then

                MsgBox(txtHeader)
                Exit Sub
            End If

            ProgressBar.Value = 10
            Dim nRow As Long
            ' Report rows start at 4. Each append returns the next free row as text, or an error
            ' message that ends the run.
            nRow = 4
            For i = 0 To ListView.Items.Count - 1 Step 1

                listItem = ListView.Items(i)

                If (listItem.Checked) Then

                    Dim profile As AeccLandLib.AeccProfile
                    ' Relies on the row Index matching the array slot set in FillGrid.
                    profile = g_profileArr(listItem.Index)


                    If (Not (profile Is Nothing)) Then

                        ' Stations are parsed with this row's own profile, so its alignment's
                        ' increment is used.
                        startStation = CDbl(valorEstacaV(listItem.SubItems(nStationStartIndex).Text, profile))

                        endStation = CDbl(valorEstacaV(listItem.SubItems(nStationEndIndex).Text, profile))


                        reportLine = ReportWriter.AppendReportAlinhamentoVertical(profile, startStation, endStation, g_reportFileName, nRow)


                        If (IsNumeric(reportLine)) Then
                            nRow = Convert.ToInt32(reportLine)
                        Else
                            MsgBox(reportLine)
                            Exit Sub
                        End If

                        ' The cap keeps the bar's Value within its Maximum of 100.
                        If ProgressBar.Value + incValue > 100 Then
                            ProgressBar.Value = 100
                        Else
                            ProgressBar.Value = CInt(ProgressBar.Value + incValue)
                        End If

                    End If

                End If

            Next



            ProgressBar.Value = 100
            ProgressBar.Visible = False
            progressBarLabel.Visible = False

            Call General.OpenFileByDefaultBrowser(g_reportFileName)

        Catch ex As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(ex.Message)
        End Try

    End Sub

    Private Sub ListView_SelectedIndexChanged(ByVal sender As System.Object, _
        ByVal e As System.EventArgs) Handles ListView.SelectedIndexChanged
        ' SelectedIndexChanged also fires when the old item is deselected. The station edits are
        ' then disabled, Item(0) fails, and Resume Next skips those lines until the new item is
        ' selected.
        On Error Resume Next

        ' The boxes are enabled only while a row is selected.
        StartStaEdit.Enabled = ListView.SelectedItems.Count > 0
        EndStaEdit.Enabled = ListView.SelectedItems.Count > 0

        ' Setting these fires the TextChanged handlers, which write the same text back into the
        ' row.
        StartStaEdit.Text = ListView.SelectedItems.Item(0).SubItems(nStationStartIndex).Text
        EndStaEdit.Text = ListView.SelectedItems.Item(0).SubItems(nStationEndIndex).Text

        ' Stations are parsed from the row text with the row's own profile, and g_oProfile is then
        ' switched to it, so later LostFocus checks use this row's limits.
        g_StartStation = valorEstacaV(StartStaEdit.Text, g_profileArr(ListView.SelectedItems.Item(0).Index))
        g_EndStation = valorEstacaV(EndStaEdit.Text, g_profileArr(ListView.SelectedItems.Item(0).Index))

        g_oProfile = g_profileArr(ListView.SelectedItems.Item(0).Index)

    End Sub


    ''' <summary>
    ''' Suggests the current report path, then stores the chosen name in g_reportFileName and in the
    ''' path box.
    ''' </summary>
    Private Sub FileSelectionButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FileSelectionButton.Click
        Dim oFileSaver As New SaveFileDialog()

        With oFileSaver
            .DefaultExt = "xls"
            .Title = "Select a XLS File"
            .Filter = "XLS Files|*.XLS"
            .FilterIndex = 1
            .ValidateNames = True
            .FileName = g_reportFileName

            If (.ShowDialog) Then
                g_reportFileName = oFileSaver.FileName
                ReportFileNameEdit.Text = g_reportFileName
            Else
                Exit Sub
            End If
        End With
    End Sub


    ''' <summary>
    ''' Sets every row's check box to match the master box.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        Dim i As Integer

        If CheckBox1.Checked Then
            For i = 0 To ListView.Items.Count - 1 Step 1
                ListView.Items(i).Checked = True
            Next
        Else
            For i = 0 To ListView.Items.Count - 1 Step 1
                ListView.Items(i).Checked = False
            Next
        End If
    End Sub

    ''' <summary>
    ''' Parses a station string of the form whole+remainder. The text before the first '+' is a
    ''' station count multiplied by the alignment's StationIndexIncrement, and the text after it is
    ''' added. With increment 20, "12+5.30" gives 12 * 20 + 5.3 = 245.3. Without a '+', the whole
    ''' text counts as stations, so "100" gives 2000. Val reads only leading numeric text, and empty
    ''' parts count as 0. The number is returned as a String and converted by callers.
    ''' </summary>
    Private Function valorEstacaV(valor As String, oProfile As AeccLandLib.AeccProfile) As String

        Dim controle As Boolean
        Dim inteiro, decimal_, caracter As String
        Dim posicao, indice, incremento, tamanho As Integer

        inteiro = ""
        decimal_ = ""
        caracter = ""

        incremento = oProfile.Alignment.StationIndexIncrement

        tamanho = Len(valor)

        controle = False

        For indice = 1 To tamanho Step 1
            caracter = Mid(valor, indice, 1)
            If caracter = "+" Then
                controle = True
                posicao = indice + 1
                ' Pushing indice past tamanho ends the For loop after the first '+'.
                indice = tamanho + 1
            Else
                If (controle = False And caracter <> "+") Then
                    inteiro = inteiro & caracter
                End If
            End If
        Next

        If controle Then
            ' Everything after the '+' is taken as the remainder.
            decimal_ = Mid(valor, posicao, tamanho - posicao + 1)
        End If

        valorEstacaV = Val(inteiro) * incremento + Val(decimal_)

        Return valorEstacaV

    End Function

End Class
