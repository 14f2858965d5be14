/*
 * Builds a helper library when needed, loads it, and forwards calls to the subassembly class
 * inside it through reflection. The static constructor runs once per process. If the library is
 * missing or older than a template beside the host executable, it compiles the library from that
 * template; otherwise it reuses the library. InitializeMethods then caches four method handles and
 * one shared instance. Every wrapper instance forwards its calls to that single object, so nothing
 * works unless the constructor finishes without throwing.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using System.IO;
using System.CodeDom.Compiler;

namespace Subassembly
{
    class TaludeNotadeServiçoDERSP
    {
        /// <summary>
        /// One object shared by all wrappers; every forwarded call runs on it, so any state it
        /// keeps is common to them.
        /// </summary>
        static object _subassemblyProxy;
        /// <summary>
        /// GetMethod leaves a handle null when the loaded type has no public method of that name.
        /// </summary>
        static MethodInfo _DrawMethod;
        static MethodInfo _GetLogicalNamesMethod;
        static MethodInfo _GetInputParametersMethod;
        static MethodInfo _GetOutputParametersMethod;

        static TaludeNotadeServiçoDERSP()
        {
            _subassemblyProxy = null;
            _DrawMethod = null;
            _GetLogicalNamesMethod = null;
            _GetInputParametersMethod = null;
            _GetOutputParametersMethod = null;

            // The library lives beside this assembly, while the template is looked up beside the
            // host program, so the two folders can differ.
            string currentPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            string proxyDll = Path.Combine(currentPath, "37c4fe1d326e44708a73037e8cff3298_Proxy.dll");

            string applicationPath = Path.GetDirectoryName(System.Windows.Forms.Application.ExecutablePath);
            string templateFile = Path.Combine(applicationPath, "ProxyDllTemplate.tpl");

            bool bNeedToRecompile = false;
            if (!System.IO.File.Exists(proxyDll))
                bNeedToRecompile = true;
            else
            {
                if (File.Exists(templateFile))
                {
                    DateTime dtDllModifiedTime = System.IO.File.GetLastWriteTime(proxyDll);
                    DateTime dtTemplateModifiedTime = System.IO.File.GetLastWriteTime(templateFile);
                    // If the template was saved after the library was written, the library is
                    // treated as stale and rebuilt.
                    if (dtDllModifiedTime < dtTemplateModifiedTime)
                        bNeedToRecompile = true;
                }
                else
                {//Shipping installed
                    // When the helper library exists but no template is present, the existing
                    // library is loaded as it is.
                    InitializeMethods(proxyDll);
                    return;
                }
            }

            if (bNeedToRecompile)
            {
                string templateCode = File.ReadAllText(templateFile);
                // The substituted class name has to match the type name that InitializeMethods
                // asks the loaded library for.
                string sourceCodes = templateCode.Replace("%SubassemblyClassName_Proxy%", "TaludeNotadeServiçoDERSP");
                sourceCodes = sourceCodes.Replace("%XamlFileName_Proxy%", "37c4fe1d326e44708a73037e8cff3298");
                sourceCodes = sourceCodes.Replace("%Version_Proxy%", "10.4.524.0");

                string[] assembliesReferenced = new string[] { "System.Windows.Forms.dll", "Microsoft.CSharp.dll", "System.dll" };

                // Removing the old file first means a failed compile leaves no outdated library,
                // so the next run tries to compile again.
                if (System.IO.File.Exists(proxyDll))
                    System.IO.File.Delete(proxyDll);

                CompileCodes(sourceCodes, assembliesReferenced, proxyDll);
            }

            InitializeMethods(proxyDll);
        }

        static void InitializeMethods(string dllFile)
        {
            // A load or lookup failure leaves the static constructor with its cause, as a
            // compile error does.
            try
            {
                Assembly proxy_assembly = Assembly.LoadFrom(dllFile);
                // Passing true makes a missing type raise an exception, which the catch below
                // wraps, instead of returning null.
                Type subassemblyClass = proxy_assembly.GetType("Autodesk.SubassemblyComposer.CivilRuntime.TaludeNotadeServiçoDERSP", true);
                _DrawMethod = subassemblyClass.GetMethod("Draw");
                _GetLogicalNamesMethod = subassemblyClass.GetMethod("GetLogicalNames");
                _GetInputParametersMethod = subassemblyClass.GetMethod("GetInputParameters");
                _GetOutputParametersMethod = subassemblyClass.GetMethod("GetOutputParameters");

                // The parameterless constructor is used, and it runs only after all four lookups.
                _subassemblyProxy = Activator.CreateInstance(subassemblyClass);
            }
            catch (System.Exception ex)
            {
                throw new ApplicationException("Failed to load the proxy assembly " + dllFile, ex);
            }
        }
        static void CompileCodes(string sourceCodes, string[] assembliesReferenced, string outputDLLPath)
        {
            // The third argument requests debug information, and the library is written to the
            // given path rather than kept in memory.
            var compileParams = new CompilerParameters(assembliesReferenced, outputDLLPath, true);
            compileParams.GenerateExecutable = false;

            using (var provider = new Microsoft.CSharp.CSharpCodeProvider())
            {
                var result = provider.CompileAssemblyFromSource(compileParams, sourceCodes);
                // Because this runs inside the static constructor, the exception makes the type
                // unusable for the rest of the process.
                if (result.Errors.HasErrors)
                {
                    // Handle compile errors.
                    throw new ApplicationException("Failed to compile assembly from source!" + result.Errors.ToString());
                }
            }
        }

        public void Draw()
        {
            // No arguments are passed and the result is discarded; an exception thrown by the
            // proxy arrives wrapped in TargetInvocationException.
            _DrawMethod.Invoke(_subassemblyProxy, null);
        }
        public void GetLogicalNames()
        {
            // This forwards the call to the shared object in the same way Draw does.
            _GetLogicalNamesMethod.Invoke(_subassemblyProxy, null);
        }

        public void GetOutputParameters()
        {
            // The proxy's return value is dropped here as well.
            _GetOutputParametersMethod.Invoke(_subassemblyProxy, null);
        }
        public void GetInputParameters()
        {
            // The same forwarding pattern as the other three methods.
            _GetInputParametersMethod.Invoke(_subassemblyProxy, null);
        }
    }
}
