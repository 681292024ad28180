/*
 * Turns a WSDL stream into a compiled client proxy and makes one test call through it. The WSDL is
 * imported as CodeDOM for a single protocol, compiled to an assembly on disk and stored in the
 * shared assembly field. The method definitions are then completed from the proxy class, sorted
 * and narrowed to one. Each failure step becomes a WebSvcTesterException with its own
 * WebSvcTestExposeErrors code.
 */
using System;
using System.CodeDom.Compiler;
using System.CodeDom;
using System.Net;
using Microsoft.CSharp;
using System.Reflection;
using System.IO;
using System.Web.Services.Description;
using System.Web.Services.Protocols;

namespace WebSvcTester
{
    public partial class WebSvcTestExpose
    {
        /// <summary>
        /// Generates a client proxy from the WSDL for the protocol TestExpose picked, compiles it
        /// into an assembly file and calls one of its methods with sample arguments.
        /// </summary>
        private void GenerateAndCallProxy(String WebServiceName, String Protocol, String Username, String Password, String Domain, MemoryStream WSDLStream, MethodDefinition[] MethodDefs)
        {
            // Import the WSDL as a client proxy
            ServiceDescriptionImporter importer = new ServiceDescriptionImporter();
            // Only bindings of this protocol become proxy code, and the Client style makes the
            // class derive from a WebClientProtocol subclass, which the cast below relies on.
            importer.ProtocolName = Protocol;
            importer.Style = ServiceDescriptionImportStyle.Client;
            CodeNamespace codeNs = new CodeNamespace();
            CodeCompileUnit codeUnit = new CodeCompileUnit();
            codeUnit.Namespaces.Add(codeNs);
            ServiceDescriptionImportWarnings warnings;

            try
            {
                // ServiceDescription.Read reports malformed or non-WSDL XML as
                // InvalidOperationException, so such input ends as WSDLERROR.
                importer.AddServiceDescription(ServiceDescription.Read(WSDLStream), null, null);
                warnings = importer.Import(codeNs, codeUnit);
            }
            catch (InvalidOperationException e)
            {
                throw new WebSvcTesterException(WebSvcTestExposeErrors.WSDLERROR, e.Message);
            }

            // Import reports problems as flags rather than exceptions; only NoCodeGenerated stops
            // here, so other warnings let the run continue.
            if (0 != (warnings & ServiceDescriptionImportWarnings.NoCodeGenerated))
            {
                throw new WebSvcTesterException(WebSvcTestExposeErrors.NOPROXY, "No proxy code was generated from the WSDL");
            }

            // Compile to a file on disk since GetBoxedDataType creates the proxy's own types from
            // the assembly's location
            CompilerParameters compilerParams = new CompilerParameters
                ( new String[] { "System.dll", "System.Xml.dll", "System.Web.Services.dll", "System.Data.dll" } );
            compilerParams.GenerateInMemory = false;
            CompilerResults results = new CSharpCodeProvider().CompileAssemblyFromDom(compilerParams, codeUnit);
            if (results.Errors.HasErrors)
            {
                // Only the first compiler error is reported.
                throw new WebSvcTesterException(WebSvcTestExposeErrors.COMPILEERROR, results.Errors[0].ToString());
            }
            // Set here, before GetBoxedDataType is called below.
            assembly = results.CompiledAssembly;

            // codeNs has an empty name, so generated types are unqualified, and the importer names
            // the proxy class after the WSDL service; WebServiceName must match that name exactly.
            Type classType = assembly.GetType(WebServiceName);
            if (null == classType)
            {
                throw new WebSvcTesterException(WebSvcTestExposeErrors.NOCLASS, string.Format("The proxy class '{0}' was not generated", WebServiceName));
            }

            // This order is needed: definitions are completed from the proxy class first, then
            // sorted, and only then is one chosen from the sorted array.
            CompleteMethodDefinitions(classType, MethodDefs);
            Array.Sort(MethodDefs);
            MethodDefinition mDef = GetMethodDefinition(MethodDefs);

            // Create the proxy with the same credentials GetWSDL used
            WebClientProtocol proxy = (WebClientProtocol)Activator.CreateInstance(classType);
            // An empty user name means no credentials; password and domain are then ignored.
            if (Username.Length != 0)
            {
                proxy.Credentials = new NetworkCredential(Username, Password, Domain);
            }

            MethodInfo mInfo = null;
            // The lookup by name covers only public instance methods declared on the proxy itself;
            // otherwise the index selects from GetMethods(), whose list also holds inherited
            // public methods.
            if (-1 == mDef.unambiguousMethodIndex)
            {
                mInfo = classType.GetMethod(mDef.name, BindingFlags.DeclaredOnly | BindingFlags.Public | BindingFlags.Instance);
            }
            else
            {
                mInfo = classType.GetMethods()[mDef.unambiguousMethodIndex];
            }

            Object[] args = null;
            // Without parameters args stays null, which Invoke accepts for a parameterless method.
            if (mDef.hasParameters)
            {
                args = new Object[mDef.parameters.Length];
                for (Int32 i = 0; i < args.Length; i++)
                {
                    args[i] = GetBoxedDataType(mDef.parameters[i]);
                }
            }

            try
            {
                // Exceptions from inside the proxy call, such as HTTP errors or SOAP faults,
                // arrive wrapped in TargetInvocationException; other Invoke errors propagate
                // unchanged.
                mInfo.Invoke(proxy, args);
            }
            catch (TargetInvocationException e)
            {
                throw new WebSvcTesterException(WebSvcTestExposeErrors.SVCFAILURE, e.InnerException.Message);
            }
        }
    }
}
