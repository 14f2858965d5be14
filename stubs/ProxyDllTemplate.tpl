// Stand-in for ProxyDllTemplate.tpl, which the host's Subassembly Composer runtime installs beside the host executable (acad.exe).
namespace Autodesk.SubassemblyComposer.CivilRuntime
{
    // Each call the wrapper forwards is reported with the class, xaml name and version it was built with.
    public class %SubassemblyClassName_Proxy%
    {
        static void Report(string call) { System.Console.WriteLine("%SubassemblyClassName_Proxy% %XamlFileName_Proxy% %Version_Proxy% " + call); }

        public void Draw() { Report("Draw"); }
        public void GetLogicalNames() { Report("GetLogicalNames"); }
        public void GetInputParameters() { Report("GetInputParameters"); }
        public void GetOutputParameters() { Report("GetOutputParameters"); }
    }
}
