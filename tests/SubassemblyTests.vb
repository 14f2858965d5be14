Imports System.IO

' The two Subassembly Composer wrappers, run by the host as a corridor does (acad.exe <dll> <class>,
' one process per run, so each run is a first use): each compiles the host's ProxyDllTemplate.tpl
' into its own proxy dll beside itself and forwards its four calls to it.
Public Class SubassemblyTests
    Private Shared ReadOnly Folder As String = Path.GetDirectoryName(GetType(SubassemblyTests).Assembly.Location)
    Private Shared ReadOnly Template As String = Path.Combine(Folder, "ProxyDllTemplate.tpl")

    ''' <summary>The host's output lines; its error output instead when it is expected to fail.</summary>
    Private Shared Function RunHost(wrapperDll As String, className As String, Optional falha As Boolean = False) As String()
        Dim start As New Diagnostics.ProcessStartInfo("mono", """" & Path.Combine(Folder, "acad.exe") & """ """ & Path.Combine(Folder, wrapperDll) & """ " & className) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .StandardOutputEncoding = Text.Encoding.UTF8}
        Using p = Diagnostics.Process.Start(start)
            Dim errors = p.StandardError.ReadToEndAsync()
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.Equal(falha, p.ExitCode <> 0)
            Return If(falha, errors.Result, output).Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    ''' <summary>Runs action with the host's template moved away, as on an installed machine.</summary>
    Private Shared Sub WithoutTemplate(action As Action)
        File.Move(Template, Template & ".away")
        Try
            action()
        Finally
            File.Move(Template & ".away", Template)
        End Try
    End Sub

    <Theory>
    <InlineData("TaludeNotadeServi_oDERSP.dll", "TaludeNotadeServiçoDERSP", "37c4fe1d326e44708a73037e8cff3298", "10.4.524.0")>
    <InlineData("TALUDE_NOTA_DE_SERVI_O_DER_SP.dll", "TALUDE_NOTA_DE_SERVIÇO_DER_SP", "d02b21f1294a47119da7290ec291adf3", "10.4.442.0")>
    Public Sub ProxyIsBuiltOnFirstUseAndRebuiltOnlyWhenTheTemplateIsNewer(wrapperDll As String, className As String, guid As String, version As String)
        Dim dll = Path.Combine(Folder, guid & "_Proxy.dll")
        Dim calls = {"GetLogicalNames", "GetInputParameters", "GetOutputParameters", "Draw"}.Select(Function(c) $"{className} {guid} {version} {c}")
        File.Delete(dll)
        Assert.Equal(calls, RunHost(wrapperDll, "Subassembly." & className))
        Assert.True(File.Exists(dll))

        ' Whole days, so the file system keeps the times exactly.
        Dim newer = File.GetLastWriteTime(Template).Date.AddDays(1)
        File.SetLastWriteTime(dll, newer)
        RunHost(wrapperDll, "Subassembly." & className)
        Assert.Equal(newer, File.GetLastWriteTime(dll)) ' kept

        Dim older = File.GetLastWriteTime(Template).Date.AddDays(-1)
        File.SetLastWriteTime(dll, older)
        RunHost(wrapperDll, "Subassembly." & className)
        Assert.True(File.GetLastWriteTime(dll) > older) ' rebuilt

        ' Installed with no template: the proxy already there is used.
        WithoutTemplate(Sub() Assert.Equal(calls, RunHost(wrapperDll, "Subassembly." & className)))
    End Sub

    <Fact>
    Public Sub AProxyThatDoesNotLoadIsReportedWithItsCause()
        Dim dll = Path.Combine(Folder, "d02b21f1294a47119da7290ec291adf3_Proxy.dll")
        ' Left empty, as by a build that was cut short.
        File.WriteAllText(dll, "")
        Try
            WithoutTemplate(Sub() Assert.Contains("Failed to load the proxy assembly " & dll, String.Join(" ", RunHost("TALUDE_NOTA_DE_SERVI_O_DER_SP.dll", "Subassembly.TALUDE_NOTA_DE_SERVIÇO_DER_SP", True))))
        Finally
            File.Delete(dll)
        End Try
    End Sub
End Class
