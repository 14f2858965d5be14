using System;
using System.IO;
using System.Reflection;
using System.Windows.Forms;

namespace Subassembly
{
    internal class TALUDE_NOTA_DE_SERVIÇO_DER_SP
    {
        private static object _subassemblyProxy = null;

        private static MethodInfo _DrawMethod = null;
        private static MethodInfo _GetLogicalNamesMethod = null;
        private static MethodInfo _GetInputParametersMethod = null;
        private static MethodInfo _GetOutputParametersMethod = null;

        /// <summary>
        /// Runs once per AppDomain. The proxy dll sits beside this assembly, but the template is
        /// looked up beside the host executable, so the two may be in different folders.
        /// </summary>
        static TALUDE_NOTA_DE_SERVIÇO_DER_SP()
        {
            string parentDir = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);

            string proxyDllFile = Path.Combine(parentDir, "d02b21f1294a47119da7290ec291adf3_Proxy.dll");

            //Generate a new temporary proxy dll, if subassembly is updated
            string applicationDir = Path.GetDirectoryName(Application.ExecutablePath);
            string templateFile = Path.Combine(applicationDir, "ProxyDllTemplate.tpl");

            bool needRecompiling = false;
            if (!File.Exists(proxyDllFile))  //No temp dll, generate a new one
                needRecompiling = true;
            else
            {
                if (File.Exists(templateFile))
                {
                    //Check if the template is modified after the dll generation
                    DateTime proxyDllTime = File.GetLastWriteTime(proxyDllFile);
                    DateTime templateTime = File.GetLastWriteTime(templateFile);
                    // Rebuilds only when the template is strictly newer than the dll. Equal
                    // timestamps keep the existing dll.
                    if (proxyDllTime < templateTime)
                        needRecompiling = true;
                }
                else
                {
                    //return proxy dll directly, including the last version
                    InitializeMethods(proxyDllFile);
                    // With no template present, the existing dll is used as is, whatever its age.
                    return;
                }

            }


            if (needRecompiling)
            {

                // Reached only when a rebuild is needed. If the dll is absent and the template is
                // absent too, this throws out of the static constructor, and the type cannot be
                // used in this AppDomain.
                string template = File.ReadAllText(templateFile);
                // Replace swaps every occurrence, so each placeholder may appear many times in the
                // template.
                string sourceCode = template.Replace("%SubassemblyClassName_Proxy%", "TALUDE_NOTA_DE_SERVIÇO_DER_SP");
                sourceCode = sourceCode.Replace("%XamlFileName_Proxy%", "d02b21f1294a47119da7290ec291adf3");
                sourceCode = sourceCode.Replace("%Version_Proxy%", "10.4.442.0");
 
                //Set DLL reference here.
                string[] dllList = new string[] { "System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll" };

                // Deleted before compiling, so a failed compile leaves no dll behind and the next
                // load retries the rebuild.
                if (File.Exists(proxyDllFile))
                    File.Delete(proxyDllFile);//delete old one

                //Generate the temp dll
                CompileCodes(sourceCode, dllList, proxyDllFile);
            }

            InitializeMethods(proxyDllFile);
        }

        private static void InitializeMethods(string dllFile)
        {
            try
            {
                //Use dynamic loading to initialize the assembly
                Assembly curAssembly = Assembly.LoadFrom(dllFile);

                // The name must match the namespace and class the template produces. With
                // throwOnError true, a mismatch raises here and ends up in the catch below, which
                // leaves the static constructor with the cause.
                Type subassemblyClass = curAssembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.TALUDE_NOTA_DE_SERVIÇO_DER_SP", true);

                _DrawMethod = subassemblyClass.GetMethod("Draw");
                _GetLogicalNamesMethod = subassemblyClass.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = subassemblyClass.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = subassemblyClass.GetMethod("GetOutputParameters");

                // One instance is shared by every instance of this wrapper.
                _subassemblyProxy = Activator.CreateInstance(subassemblyClass);
            }
            catch (Exception ex)
            {
                throw new System.ApplicationException("Failed to load the proxy assembly " + dllFile, ex);
            }

        }
        private static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            //Compile the source codes in the code generation step
            var compileParams = new System.CodeDom.Compiler.CompilerParameters(assembliesReferenced, outputDLLPath, true);

            compileParams.GenerateExecutable = false;

            using (Microsoft.CSharp.CSharpCodeProvider provider = new Microsoft.CSharp.CSharpCodeProvider())
            {
                var results = provider.CompileAssemblyFromSource(compileParams, sourceCodes);

                //Verify compile results
                if (results.Errors.HasErrors)
                {
                    // This exception leaves the static constructor as a
                    // TypeInitializationException.
                    throw new System.ApplicationException("Failed to compile assembly from source!" + results.Errors.ToString());
                }
            }
        }

        //Draw the subassembly through the proxy
        public void Draw()
        {
            // Called with no arguments, so the proxy's Draw must take no parameters; the same
            // holds for the other forwarders.
            _DrawMethod.Invoke(_subassemblyProxy, null);
        }

        //Get logical names through the proxy
        public void GetLogicalNames()
        {
            _GetLogicalNamesMethod.Invoke(_subassemblyProxy, null);
        }

        //Create all output parameters to this subassembly
        public void GetOutputParameters()
        {
            _GetOutputParametersMethod.Invoke(_subassemblyProxy, null);
        }

        //Create all input parameters to this subassembly
        public void GetInputParameters()
        {
            _GetInputParametersMethod.Invoke(_subassemblyProxy, null);
        }
    }
}
