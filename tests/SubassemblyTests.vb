Imports System.IO

' The two Subassembly Composer wrappers, run by the host as a corridor does (acad.exe <dll> <class>,
' one process per run, so each run is a first use): each compiles the host's ProxyDllTemplate.tpl
' into its own proxy dll beside itself and forwards its four calls to it.
Public Class SubassemblyTests
    Private Shared ReadOnly Folder As String = Path.GetDirectoryName(GetType(SubassemblyTests).Assembly.Location)

    Private Shared Function RunHost(wrapperDll As String, className As String) As String()
        Dim start As New Diagnostics.ProcessStartInfo("mono", """" & Path.Combine(Folder, "acad.exe") & """ """ & Path.Combine(Folder, wrapperDll) & """ " & className) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Text.Encoding.UTF8}
        Using p = Diagnostics.Process.Start(start)
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
            Return output.Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        End Using
    End Function

    <Theory>
    <InlineData("TaludeNotadeServi_oDERSP.dll", "TaludeNotadeServiçoDERSP", "37c4fe1d326e44708a73037e8cff3298", "10.4.524.0")>
    <InlineData("TALUDE_NOTA_DE_SERVI_O_DER_SP.dll", "TALUDE_NOTA_DE_SERVIÇO_DER_SP", "d02b21f1294a47119da7290ec291adf3", "10.4.442.0")>
    Public Sub ProxyIsBuiltOnFirstUseAndRebuiltOnlyWhenTheTemplateIsNewer(wrapperDll As String, className As String, guid As String, version As String)
        Dim dll = Path.Combine(Folder, guid & "_Proxy.dll")
        Dim template = Path.Combine(Folder, "ProxyDllTemplate.tpl")
        File.Delete(dll)
        Assert.Equal({"GetLogicalNames", "GetInputParameters", "GetOutputParameters", "Draw"}.Select(Function(c) $"{className} {guid} {version} {c}"),
                     RunHost(wrapperDll, "Subassembly." & className))
        Assert.True(File.Exists(dll))

        ' Whole days, so the file system keeps the times exactly.
        Dim newer = File.GetLastWriteTime(template).Date.AddDays(1)
        File.SetLastWriteTime(dll, newer)
        RunHost(wrapperDll, "Subassembly." & className)
        Assert.Equal(newer, File.GetLastWriteTime(dll)) ' kept

        Dim older = File.GetLastWriteTime(template).Date.AddDays(-1)
        File.SetLastWriteTime(dll, older)
        RunHost(wrapperDll, "Subassembly." & className)
        Assert.True(File.GetLastWriteTime(dll) > older) ' rebuilt
    End Sub
End Class
