Imports System.Reflection
Imports System.Xml
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the host stand-in's commands for the tests and drives the form each one shows, as a user
''' would: message boxes are answered with their default button and their texts kept.
''' </summary>
Public Module TestSupport
    ''' <summary>Texts of the message boxes shown during the last RunCommand.</summary>
    Public ReadOnly Messages As New List(Of String)

    ''' <summary>
    ''' Runs COMMAND on the drawing through acad.exe's own path; act gets the command's form once it
    ''' is shown, and the form is closed after it unless act closed it.
    ''' </summary>
    Public Function RunCommand(ByVal drawing As String, ByVal command As String, ByVal act As Action(Of Form)) As Integer
        Dim result As Integer
        Autodesk.AutoCAD.ApplicationServices.Application.DialogShown =
            Sub(f)
                Try
                    act(f)
                Finally
                    If Not f.IsDisposed Then f.Close()
                End Try
            End Sub
        Try
            WithMessageBoxes(Sub() result = AcadHost.Run(drawing, command))
        Finally
            Autodesk.AutoCAD.ApplicationServices.Application.DialogShown = Nothing
        End Try
        Return result
    End Function

    ''' <summary>Runs action (on this thread) answering the message boxes it shows.</summary>
    Public Sub WithMessageBoxes(ByVal action As Action)
        Messages.Clear()
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub() CloseMessageBoxes()
        timer.Start()
        Try
            action()
        Finally
            timer.Stop()
        End Try
    End Sub

    ''' <summary>Closes every open message box, keeping its text.</summary>
    Private Sub CloseMessageBoxes()
        For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
            If f.GetType().Name.Contains("MessageBox") Then
                Dim text = f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                Messages.Add(If(text Is Nothing, f.Text, CStr(text.GetValue(f))))
                f.Close()
            End If
        Next
    End Sub

    ''' <summary>A control of the form by its name.</summary>
    Public Function Ctl(Of T As Control)(ByVal f As Form, ByVal name As String) As T
        Return CType(f.Controls.Find(name, True).Single(), T)
    End Function

    ''' <summary>Selects row index (-1: the selection is left as it is) and types start and end
    ''' stations (Nothing: left as listed) into the form's boxes.</summary>
    Public Sub TypeRange(ByVal f As Form, ByVal index As Integer, ByVal start As String, ByVal [end] As String)
        If index >= 0 Then Ctl(Of ListView)(f, "ListView").Items(index).Selected = True
        For Each box In {Tuple.Create("EndStaEdit", [end]), Tuple.Create("StartStaEdit", start)}
            If box.Item2 Is Nothing Then Continue For
            Dim t = Ctl(Of TextBox)(f, box.Item1)
            t.Text = box.Item2
            GetType(Control).GetMethod("OnLostFocus", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(t, {EventArgs.Empty})
        Next
    End Sub

    ''' <summary>Writes a drawing file into a new temporary folder and returns its path.</summary>
    Public Function NewDrawing(ByVal xml As String) As String
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "c3ddll-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Dim file = IO.Path.Combine(folder, "desenho.xml")
        IO.File.WriteAllText(file, xml)
        Return file
    End Function

    ''' <summary>Station of a report label "whole+rest [point type]" with increment 20.</summary>
    Public Function Sta(ByVal label As String) As Double
        Dim p = label.Trim().Split(" "c)(0).Split("+"c)
        Return Double.Parse(p(0), Globalization.CultureInfo.InvariantCulture) * 20 + Double.Parse(p(1), Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Runs COMMAND on a new drawing holding xml; act fills the form, then Executar is pressed. The
    ''' rows of the report the Excel stand-in saved beside the drawing (tab-separated text), or
    ''' Nothing when none was saved.
    ''' </summary>
    Public Function ExecuteReport(ByVal xml As String, ByVal command As String, ByVal report As String, ByVal act As Action(Of Form)) As String()()
        Dim drawing = NewDrawing(xml)
        RunCommand(drawing, command, Sub(f)
                                         If act IsNot Nothing Then act(f)
                                         Ctl(Of Button)(f, "ExecuteButton").PerformClick()
                                     End Sub)
        Dim file = IO.Path.Combine(IO.Path.GetDirectoryName(drawing), report)
        If Not IO.File.Exists(file) Then Return Nothing
        Return IO.File.ReadAllLines(file).Select(Function(l) l.Split(ControlChars.Tab)).ToArray()
    End Function

    ''' <summary>The rows from first up to the next blank row, or to the end.</summary>
    Public Function TableFrom(ByVal rows As String()(), ByVal first As Integer) As String()()
        Dim last = Array.FindIndex(rows, first, Function(r) r.All(Function(c) c = ""))
        Return rows.Skip(first).Take(If(last < 0, rows.Length, last) - first).ToArray()
    End Function

    ''' <summary>The example drawing, examples/exemplo.xml, found above the test folder.</summary>
    Public ReadOnly Example As String = FindExample()

    Private Function FindExample() As String
        Dim d = IO.Path.GetDirectoryName(GetType(TestSupport).Assembly.Location)
        While Not IO.File.Exists(IO.Path.Combine(d, "examples", "exemplo.xml"))
            d = IO.Path.GetDirectoryName(d)
        End While
        Return IO.Path.Combine(d, "examples", "exemplo.xml")
    End Function
End Module
