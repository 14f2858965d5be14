Imports System.Xml

''' <summary>Jobs 1, 9 and 10: the plug-in loads in the host, the toolbox menu, the help button.</summary>
Public Class HostTests
    ''' <summary>
    ''' The test assembly's folder; the help-call log, the toolbox file and the expected
    ''' `executefile` path are all resolved under it.
    ''' </summary>
    Private Shared ReadOnly Folder As String = IO.Path.GetDirectoryName(GetType(HostTests).Assembly.Location)

    ''' <summary>
    ''' Holds three alignments, one of them nested in a `Site`. With increment 20, A1's length of
    ''' 1234.5 ends at 1234.5 / 20 = 61 rem 14.5, shown as "61+14.500". A2 starts at 100 = "5+0.000"
    ''' and ends at 150 = "7+10.000".
    ''' </summary>
    Private Const Drawing As String =
        "<Drawing>" &
        "<Alignment name='A1' description='sem site' easting='0' northing='0' azimuth='90' station='0' increment='20'><Tangent length='1234.5'/></Alignment>" &
        "<Alignment name='A2' easting='0' northing='0' azimuth='0' station='100' increment='20'><Tangent length='50'/></Alignment>" &
        "<Site name='S'><Alignment name='A3' easting='0' northing='0' azimuth='0' station='0' increment='20'><Tangent length='10'/></Alignment></Site>" &
        "</Drawing>"

    <Fact>
    Public Sub HostLoadsThePluginAndTheCommandListsTheDrawingsAlignments()
        Dim rows As String()() = Nothing
        Dim result = RunCommand(NewDrawing(Drawing), "HORIZONTAL",
            Sub(f)
                ' `Skip(1)` drops `SubItems(0)`, the item's own text, so each compared array
                ' starts at the second column.
                rows = Ctl(Of ListView)(f, "ListView").Items.Cast(Of ListViewItem).Select(
                    Function(i) i.SubItems.Cast(Of ListViewItem.ListViewSubItem).Skip(1).Select(Function(c) c.Text).ToArray()).ToArray()
                ' Cancelling closes the form, and `RunCommand` then returns the command's result,
                ' which must be 0.
                Ctl(Of Button)(f, "CancelButton").PerformClick()
            End Sub)
        Assert.Equal(0, result)
        Assert.Equal({"A1", "sem site", "0+0.000", "61+14.500", "20"}, rows(0))
        Assert.Equal({"A2", "", "5+0.000", "7+10.000", "20"}, rows(1))
        Assert.Equal({"A3", "", "0+0.000", "0+10.000", "20"}, rows(2))
        Assert.Empty(Messages)
    End Sub

    ' Each form has its own Help handler; the two Nota de Servico commands share one form.
    <Theory>
    <InlineData("HORIZONTAL", 5790)>
    <InlineData("HORIZONTALCOMPLEMENTAR", 5790)>
    <InlineData("HORIZONTALPORESTACA", 5742)>
    <InlineData("VERTICAL", 5792)>
    <InlineData("VERTICALPORESTACA", 5790)>
    <InlineData("NOTADESERVICO", 5796)>
    Public Sub HelpButtonOpensTheHelpFileAtTheFormsTopic(command As String, topic As Integer)
        Dim calls = IO.Path.Combine(Folder, "Help", "Civil3D2009.chm.calls")
        ' The log is deleted first, so the single expected line can only come from the Help click
        ' in this run.
        IO.File.Delete(calls)
        RunCommand(NewDrawing(Drawing), command, Sub(f) Ctl(Of Button)(f, "HelpButton").PerformClick())
        ' Exactly one call is expected: "15", a tab, then the form's topic number.
        Assert.Equal({"15" & ControlChars.Tab & topic}, IO.File.ReadAllLines(calls))
        Assert.Empty(Messages)
    End Sub

    ''' <summary>With the list's selection cleared, typing into the station boxes and leaving them
    ''' raises nothing.</summary>
    <Theory>
    <InlineData("HORIZONTAL")>
    <InlineData("HORIZONTALPORESTACA")>
    <InlineData("VERTICALPORESTACA")>
    Public Sub StationBoxesWithNoRowSelectedRaiseNothing(command As String)
        Dim erro As Exception = Nothing
        RunCommand(NewDrawing(IO.File.ReadAllText(Example)), command,
            Sub(f)
                ' Exceptions from inside the form callback are caught here and kept, so the test
                ' can assert afterwards that none was thrown.
                Try
                    TypeRange(f, 0, Nothing, Nothing)
                    ' Clearing the selection puts the form in the no-row-selected state before the
                    ' station boxes are typed into again.
                    Ctl(Of ListView)(f, "ListView").SelectedItems.Clear()
                    TypeRange(f, -1, "1+00.00", "2+00.00")
                Catch ex As Exception
                    erro = ex
                End Try
            End Sub)
        Assert.Null(erro)
        Assert.Empty(Messages)
    End Sub

    <Fact>
    Public Sub MenuAddsTheReportToolsOnceAndPointsThemAtThePlugin()
        AcadHost.PrepareInstall()
        Dim toolbox = IO.Path.Combine(Folder, "AllUsers", "enu", "Data", "ToolBox", "ToolBoxCfg.xml")
        ' Overwrites the toolbox file with a bare "Civil 3D" root category, so the menu is added
        ' to a known starting state.
        IO.File.WriteAllText(toolbox, "<ToolBox><RootCategory name=""Civil 3D""/></ToolBox>")
        ' Running the menu twice checks that the second run adds no duplicate tools; the count of
        ' 7 below would grow if it did.
        For attempt = 1 To 2
            WithMessageBoxes(Sub() Global.C3DMENU.C3DMENU.Main())
        Next
        Dim doc As New XmlDocument
        doc.Load(toolbox)
        Dim tools = doc.SelectNodes("ToolBox/RootCategory/Category[@name='Relatorios']/Tool")
        Assert.Equal(7, tools.Count)
        Assert.Equal({"executarAlinhamentoHorizontal", "executarAlinhamentoHorizontalCompl", "executarhorizontalestaca",
                      "executarAlinhamentoVertical", "executarVerticalEstaca", "executarNS", "executarNSCanal"},
                     tools.Cast(Of XmlElement).Select(Function(t) t.GetAttribute("macroname")).ToArray())
        Assert.All(tools.Cast(Of XmlElement), Sub(t) Assert.Equal(IO.Path.Combine(Folder, "C3DDLL.dll"), t.GetAttribute("executefile")))
        ' `GetMethod` by name finds only public methods, so each macro name must match a public
        ' method of the commands class.
        Assert.All(tools.Cast(Of XmlElement), Sub(t) Assert.NotNull(GetType(Global.C3DDLL.C3DDLL.DLLC3DDLLCommands).GetMethod(t.GetAttribute("macroname"))))
        Assert.Contains("Menu Relatorios adicionado com sucesso. Reinicie o aplicativo", Messages)
    End Sub
End Class
