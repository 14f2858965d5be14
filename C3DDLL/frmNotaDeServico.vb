Imports C3DDLL.C3DDLL

''' <summary>
''' Nota de Serviço: the user picks a corridor, one of its baselines, a sample line group of the
''' baseline's alignment, a link code and a station range. In table mode (NOTADESERVICOCANAL) it
''' writes the report workbook; in layout mode (NOTADESERVICO) it draws one sheet per sample line.
''' </summary>
Public Class frmNotaDeServico

    ''' <summary>Set by executarNS before the form is shown.</summary>
    Public modoLayout As Boolean
    Private g_corridors As New Dictionary(Of String, CCorridor)
    Private g_StartStation As Double, g_EndStation As Double
    Private g_reportFileName As String

    Private Sub frmNotaDeServico_FormClosed(sender As Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        DLLC3DDLLCommands.g_oCivilApp = Nothing
        DLLC3DDLLCommands.g_oAeccDoc = Nothing
        DLLC3DDLLCommands.g_oAeccDb = Nothing
        DLLC3DDLLCommands.g_oRoadwayDocument = Nothing
    End Sub

    Private Sub frmNotaDeServico_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim sMsg As String = ChecaHardLock()
            If (sMsg <> "") Then
                MsgBox(sMsg)
                Call CancelButton_Click(sender, e)
                Exit Sub
            End If

            Dim docName As String = Autodesk.AutoCAD.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument.Name
            g_reportFileName = getDiretorio(docName) & "RelNotaDeServico.xls"
            ReportFileNameEdit.Text = g_reportFileName

            ' Layout mode draws in the drawing: no report file, the sheet fields instead.
            GroupBox2.Visible = modoLayout
            Label7.Visible = Not modoLayout
            ReportFileNameEdit.Visible = Not modoLayout
            FileSelectionButton.Visible = Not modoLayout
            If modoLayout Then Label15.Text = "Nota de Serviço"

            FillCorridors()
        Catch oEx As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(oEx.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Each corridor with its baselines (keyed by alignment name), each baseline with the sample
    ''' line groups of its alignment and the corridor's link codes.
    ''' </summary>
    Private Sub FillCorridors()
        Dim oCorridor As Autodesk.AECC.Interop.Roadway.AeccCorridor
        Dim oBaseline As Autodesk.AECC.Interop.Roadway.AeccBaseline
        Dim oGroup As Autodesk.AECC.Interop.Land.AeccSampleLineGroup

        For Each oCorridor In DLLC3DDLLCommands.g_oRoadwayDocument.Corridors
            Dim corredor As New CCorridor
            corredor.mObject = oCorridor
            For Each oBaseline In oCorridor.Baselines
                Dim baseline As New CBaseline
                baseline.mObject = oBaseline
                For Each oGroup In oBaseline.Alignment.SampleLineGroups
                    baseline.mSampleLineGroups(oGroup.Name) = New CSampleLineGroup With {.mObject = oGroup}
                Next
                For Each sCode As String In oCorridor.GetLinkCodes()
                    baseline.mLinkCodesGroups(sCode) = New CLinkCodes With {.mCodeName = sCode}
                Next
                corredor.mBaselines(oBaseline.Alignment.Name) = baseline
            Next
            g_corridors(oCorridor.Name) = corredor
            CorridorCombo.Items.Add(oCorridor.Name)
        Next
        If CorridorCombo.Items.Count > 0 Then CorridorCombo.SelectedIndex = 0
    End Sub

    Private Function CorredorAtual() As CCorridor
        Return g_corridors(CorridorCombo.Text)
    End Function

    Private Function BaselineAtual() As CBaseline
        Return CorredorAtual().mBaselines(BaselineCombo.Text)
    End Function

    Private Sub CorridorCombo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CorridorCombo.SelectedIndexChanged
        BaselineCombo.Items.Clear()
        BaselineCombo.Items.AddRange(CorredorAtual().mBaselines.Keys.ToArray())
        If BaselineCombo.Items.Count > 0 Then BaselineCombo.SelectedIndex = 0
    End Sub

    ''' <summary>Lists the baseline's groups and codes and resets the range to the baseline's.</summary>
    Private Sub BaselineCombo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BaselineCombo.SelectedIndexChanged
        Dim baseline As CBaseline = BaselineAtual()
        SampleLineGroupCombo.Items.Clear()
        SampleLineGroupCombo.Items.AddRange(baseline.mSampleLineGroups.Keys.ToArray())
        If SampleLineGroupCombo.Items.Count > 0 Then SampleLineGroupCombo.SelectedIndex = 0
        LinkCodeCombo.Items.Clear()
        For Each codigo As CLinkCodes In baseline.mLinkCodesGroups.Values
            LinkCodeCombo.Items.Add(codigo.mCodeName)
            codigo.mAdded = True
        Next
        If LinkCodeCombo.Items.Count > 0 Then LinkCodeCombo.SelectedIndex = 0

        g_StartStation = baseline.mObject.StartStation
        g_EndStation = baseline.mObject.EndStation
        StartStaEdit.Text = baseline.mObject.Alignment.GetStationStringWithEquations(g_StartStation)
        EndStaEdit.Text = baseline.mObject.Alignment.GetStationStringWithEquations(g_EndStation)
    End Sub

    ''' <summary>
    ''' Checks the station box given against the other's accepted value, or both boxes when none is
    ''' given; a value outside the baseline's range, or a start past the end, is reported and reset
    ''' to the baseline's limit. Returns False when a value was reset.
    ''' </summary>
    Private Function ValidaEstacas(Optional ByVal caixa As TextBox = Nothing) As Boolean
        If BaselineCombo.Items.Count = 0 Then Return False
        Dim oBaseline As Autodesk.AECC.Interop.Roadway.IAeccBaseline = BaselineAtual().mObject
        Dim fStart As Double = If(caixa Is EndStaEdit, g_StartStation, CDbl(Util.valorEstaca(StartStaEdit.Text, oBaseline.Alignment)))
        Dim fEnd As Double = If(caixa Is StartStaEdit, g_EndStation, CDbl(Util.valorEstaca(EndStaEdit.Text, oBaseline.Alignment)))
        ValidaEstacas = True

        ' The limits are compared as their labels show them, as the station boxes hold labels.
        If caixa IsNot EndStaEdit And (fStart < Util.valorEstaca(oBaseline.Alignment.GetStationStringWithEquations(oBaseline.StartStation), oBaseline.Alignment) Or fStart > fEnd) Then
            MsgBox("The StartStation Value is out of range")
            fStart = oBaseline.StartStation
            ValidaEstacas = False
        End If
        If caixa IsNot StartStaEdit And (fEnd > Util.valorEstaca(oBaseline.Alignment.GetStationStringWithEquations(oBaseline.EndStation), oBaseline.Alignment) Or fEnd < fStart) Then
            MsgBox("The EndStation Value is out of range")
            fEnd = oBaseline.EndStation
            ValidaEstacas = False
        End If

        g_StartStation = fStart
        g_EndStation = fEnd
        StartStaEdit.Text = oBaseline.Alignment.GetStationStringWithEquations(fStart)
        EndStaEdit.Text = oBaseline.Alignment.GetStationStringWithEquations(fEnd)
    End Function

    ''' <summary>Each box checks itself on its own LostFocus.</summary>
    Private Sub StaEdit_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StartStaEdit.LostFocus, EndStaEdit.LostFocus
        ValidaEstacas(sender)
    End Sub

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
        Me.Close()
        Me.Dispose()
    End Sub

    Private Sub HelpButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HelpButton.Click
        Try
            ReportsHH_hWnd = ReportsHtmlHelp(0, getReportsHelpFile(), HH_HELP_CONTEXT, IDH_AECC_REPORTS_CREATE_SECTION_DESIGN_REPORT)
        Catch oEx As Autodesk.AutoCAD.Runtime.Exception
            MsgBox(oEx.Message)
        End Try
    End Sub

    Private Sub FileSelectionButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FileSelectionButton.Click
        Dim saveDialog As New SaveFileDialog
        With saveDialog
            .DefaultExt = "xls"
            .Title = "Select a XLS File"
            .Filter = "XLS Files|*.XLS"
            .FileName = g_reportFileName
            If .ShowDialog() = DialogResult.OK Then
                g_reportFileName = .FileName
                ReportFileNameEdit.Text = g_reportFileName
            End If
        End With
    End Sub

    Private Sub ExecuteButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExecuteButton.Click
        Try
            Dim sMsg As String = ChecaHardLock()
            If (sMsg <> "") Then
                MsgBox(sMsg)
                Call CancelButton_Click(sender, e)
                Exit Sub
            End If
            If (CorridorCombo.Items.Count = 0 Or SampleLineGroupCombo.Items.Count = 0 Or LinkCodeCombo.Items.Count = 0) Then
                Exit Sub
            End If
            If Not ValidaEstacas() Then Exit Sub

            Dim oCorridor As Autodesk.AECC.Interop.Roadway.AeccCorridor = CorredorAtual().mObject
            Dim oBaseline As Autodesk.AECC.Interop.Roadway.AeccBaseline = BaselineAtual().mObject
            Dim oSampleLineGroup As Autodesk.AECC.Interop.Land.AeccSampleLineGroup = BaselineAtual().mSampleLineGroups(SampleLineGroupCombo.Text).mObject
            Dim sCodeName As String = LinkCodeCombo.Text

            If modoLayout Then
                '======================================================================
                ' Layout mode (NOTADESERVICO): fills matrizPontoCota, then montaLayout
                ' with TemplateEdit, TrechoEdit, TituloProjetoEdit and PrefixoEdit.
                '======================================================================
                DataExtractorNotaDeServico.preencheMatrizPontoCota(oCorridor, oBaseline, oSampleLineGroup, g_StartStation, g_EndStation, sCodeName)
                DataExtractorNotaDeServico.montaLayout(oCorridor, oBaseline, oSampleLineGroup, g_StartStation, g_EndStation, sCodeName, _
                    DataExtractorNotaDeServico.linhaMatrizDireita, DataExtractorNotaDeServico.colunaMatrizDireita, _
                    DataExtractorNotaDeServico.linhaMatrizEsquerda, DataExtractorNotaDeServico.colunaMatrizEsquerda, _
                    DataExtractorNotaDeServico.controlaSecao, TemplateEdit.Text, TrechoEdit.Text, TituloProjetoEdit.Text, _
                    PrefixoEdit.Text, oSampleLineGroup.SampleLines.Count)
                Exit Sub
            End If

            Dim sTmp As String = ReportWriter.WriteReportHeader(g_reportFileName, "NOTADESERVICOCANAL", oCorridor.Name)
            If (sTmp <> "") Then
                MsgBox(sTmp)
                Exit Sub
            End If

            ' The blocks start at row 4, under the title. Text that is not a row number is an error.
            sTmp = ReportWriter.AppendReportNotaDeServicoCanal(oCorridor, oBaseline, oSampleLineGroup, g_StartStation, g_EndStation, g_reportFileName, sCodeName, 4)
            If Not IsNumeric(sTmp) Then
                MsgBox(sTmp)
                Exit Sub
            End If

            OpenFileByDefaultBrowser(g_reportFileName)

        Catch oEx As System.Exception
            MsgBox(oEx.Message)
        End Try
    End Sub
End Class
