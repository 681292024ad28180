using System;
using System.Data;
using System.Web;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.CodeDom.Compiler;
using System.CodeDom;
using System.Net;
using Microsoft.CSharp;
using System.Xml;
using System.Reflection;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.IO;
using System.Text;

namespace WebSvcTester
{
    /// <summary>
    /// Tests how a web service exposes itself through its WSDL.
    /// </summary>
    public partial class WebSvcTestExpose
    {
        // Global variables
        private XmlDocument xmlDoc;
        private XmlNamespaceManager nsMgr;
        private String defaultNsPrefix;
        private String soapNsPrefix;
        private String httpNsPrefix;
        private String schemaNsPrefix;
        private String targetNsPrefix;
        private String targetNs;
        private Assembly assembly;

        public WebSvcTestExpose()
        {
            xmlDoc = new XmlDocument();
            nsMgr = new XmlNamespaceManager(xmlDoc.NameTable);
            defaultNsPrefix = "default";
            soapNsPrefix = "";
            httpNsPrefix = "";
            schemaNsPrefix = "";
            targetNsPrefix = "";
            targetNs = "";
            assembly = null;
        }

        /// <summary>
        /// TestExpose - attempt to open the web service and test a casual user experience.
        /// </summary>
        /// <param name="URL">Physical URL for the web service</param>
        /// <param name="WebServiceName">name attribute of the &lt;Service&gt; tag in the WSDL file.</param>
        /// <param name="Username">username to be used with basic auth. If no username bypasses basic auth. Optional</param>
        /// <param name="Password">If no username bypasses basic auth. Optional</param>
        /// <param name="Domain">Domain for NTLM.  Leave this blank if there are ACLs set but not using NTLM or systems are in a workgroup Optional</param>
		/// <param name="Gold">Premium test; requires the service to be written in .NET.</param>
        public int TestExpose(String URL, String WebServiceName, String Username, String Password, String Domain, Boolean Gold)
        {
            // Downloads the WSDL document and checks its namespaces. It then picks the first port
            // that has a usable SOAP or HTTP GET/POST binding, collects the operation names of
            // that port and passes them on to proxy generation. Every failure is reported as a
            // WebSvcTesterException, and 0 is returned only after the whole sequence has
            // succeeded.
            Stream WSDLStream = null;

            try
            {
                WSDLStream = GetWSDL(URL, Username, Password, Domain);
            }
            catch (UriFormatException e)
            {
                throw new WebSvcTesterException(WebSvcTestExposeErrors.INVALIDURL, e.Message);
            }
            catch (WebException e)
            {
                throw new WebSvcTesterException(WebSvcTestExposeErrors.INVALIDURL, e.Message);
            }

            // The response stream cannot seek, so it is copied into memory first. After that the
            // network stream can be closed, and proxy generation can read the same bytes again
            // later.
            MemoryStream memStream;
            try
            {
                memStream = StreamToMemoryStream(WSDLStream);
            }
            finally
            {
                WSDLStream.Close();
            }

            try
            {
                // Loads the XML document
                XmlTextReader xmlReader = new XmlTextReader(memStream);
                // With no resolver set, the loader does not fetch external DTDs or entities that
                // the downloaded document refers to.
                xmlReader.XmlResolver = null;

                try
                {
                    // This will throw an exception if the document is malformed
                    xmlDoc.Load(xmlReader);
                }
                catch (Exception e)
                {
                    throw new WebSvcTesterException(WebSvcTestExposeErrors.WSDLERROR, e.Message);
                }

                // Rewinds the stream because Load has left it at the end, and GenerateAndCallProxy
                // reads the WSDL again from this same stream.
                memStream.Position = 0;
                Int32 i = 0;
                Boolean hasMicrosoftTextMimeBinding = false;

                // Add the namespaces declared in the definitions element being careful to remember the namespace with
                // the default, soap, http, and schema namespaces so that the XPath queries will be able to specify the proper names
                
                XmlElement root = xmlDoc.DocumentElement;
                // Only namespaces declared on the root definitions element are registered. A
                // prefix that is declared only on a nested element cannot be used in the XPath
                // queries below.
                for (i = 0; i < root.Attributes.Count; i++)
                {
                    String attrName = root.Attributes.Item(i).Name;
                    String attrVal = root.Attributes.Item(i).Value;
                    if (attrName.StartsWith("xmlns"))
                    {
                        // Get the index of the ':' if there is one this isn't a default namespace
                        Int32 colonIndex = attrName.IndexOf(":");
                        if (-1 != colonIndex)
                        {
                            // Strip the rest of the namespace to get the name
                            String attrNsName = attrName.Substring(colonIndex + 1);
                            // Add the namespace
                            nsMgr.AddNamespace(attrNsName, attrVal);

                            // Check to see if this is a well known namespace so the new prefix can be saved
                            // and be used in the XPath queries
                            if ("http://schemas.xmlsoap.org/wsdl/soap/" == attrVal)
                            {
                                soapNsPrefix = attrNsName;
                            }
                            else if ("http://www.w3.org/2001/XMLSchema" == attrVal)
                            {
                                schemaNsPrefix = attrNsName;
                            }
                            else if ("http://schemas.xmlsoap.org/wsdl/http/" == attrVal)
                            {
                                httpNsPrefix = attrNsName;
                            }
                            else if ("http://microsoft.com/wsdl/mime/textMatching/" == attrVal)
                            {
                                // A declaration of this namespace is the only evidence the premium
                                // test uses to decide the service was built on .NET.
                                hasMicrosoftTextMimeBinding = true;
                            }
                        }
                        else
                        {
                            // Default namespace
                            nsMgr.AddNamespace(defaultNsPrefix, attrVal);
                        }
                    }
                }
                
                // Validate .NET only web services
                if (Gold)
                {
                    if ( !hasMicrosoftTextMimeBinding )
                    {
                        throw new WebSvcTesterException(WebSvcTestExposeErrors.NOTDOTNET, "Premium test was specified but the service was not written in .Net");
                    }
                }

                // Find the service node
                XmlNodeList serviceNodes = null;

                try
                {
                    serviceNodes = root.SelectNodes
                        ( string.Format( "/{0}:definitions/{0}:service[@name='{1}']", defaultNsPrefix, WebServiceName), nsMgr );
                }
                // Looking up the default namesapce causes an exception to be thrown when it isn't defined
                // we need to catch that case so we can covey a better error message.
                catch (System.Xml.XPath.XPathException xe)
                {
                    String errMessage = "";
                    // Relies on the exact wording of the framework's exception message. If that
                    // message is worded differently, the raw message is passed through instead.
                    if (xe.Message.Equals("Prefix 'default' is not defined."))
                    {
                        errMessage = "Default namespace definition missing.";
                    }
                    else
                    {
                        errMessage = xe.Message;
                    }

                    throw new WebSvcTesterException(WebSvcTestExposeErrors.WSDLERROR, errMessage);
                }

                // There should only be 1 service definition in a valid WSDL file
                // if not error.
                if (1 != serviceNodes.Count)
                {
                    throw new WebSvcTesterException(WebSvcTestExposeErrors.SVCNOTFOUND, string.Format("The web service '{0}' was not found in the WSDL", WebServiceName));
                }

                // Find the port for the service
                XmlNode service = serviceNodes.Item(0);
                String messageType = "";
                String messageNs = "";
                XmlNode bindingProtocol = null;
                XmlNode addressUri = null;
                String protocol = "";
                
                XmlNodeList ports = service.SelectNodes(string.Format("{0}:port", defaultNsPrefix), nsMgr);
                if (null != ports)
                {
                    // Try to find  a SOAP port
                    foreach (XmlNode port in ports)
                    {
                        // Reset for each port so that an address or protocol left over from a
                        // rejected port cannot carry over to the next one.
                        addressUri = null;
                        protocol = "";

                        // try SOAP bindings
                        if (soapNsPrefix.Length > 0)
                        {
                            addressUri = port.SelectSingleNode(string.Format("{0}:address", soapNsPrefix), nsMgr);
                        }
                        // If no SOAP use HTTP
                        if (null == addressUri)
                        {
                            if (httpNsPrefix.Length > 0)
                            {
                                addressUri = port.SelectSingleNode(string.Format("{0}:address", httpNsPrefix), nsMgr);
                                if (null == addressUri)
                                {
                                    continue; // didn't find SOAP or HTTP keep looking
                                }
                                else
                                {
                                    protocol = "Http";
                                }
                            }
                        }
                        else
                        {
                            protocol = "SOAP";
                        }

                        // Get the binding name
                        XmlNode binding = port.Attributes.GetNamedItem("binding");

                        if (null == binding)
                        {
                            addressUri = null;
                            continue;
                        }

                        // Get the binding node                       
                        String bindingParts = binding.Value;

                        // handle messages in a namespace
                        String ns = "";
                        String remainder = "";
                        Int32 colonInBinding = bindingParts.IndexOf(":");
                        if (-1 != colonInBinding)
                        {
                            String nsPrefix = bindingParts.Substring(0, colonInBinding);
                            // NameTable.Get returns null when the prefix was never registered, so
                            // ns can end up null. The XPath below then compares targetNamespace
                            // with an empty string.
                            ns = nsMgr.LookupNamespace(nsMgr.NameTable.Get(nsPrefix));
                            remainder = bindingParts.Substring(colonInBinding + 1);
                        }
                        else
                        {
                            remainder = bindingParts;
                        }

                        // try to find a binding node that matches
                        XmlNode bindingNode = xmlDoc.DocumentElement.SelectSingleNode
                            ( string.Format("/{0}:definitions[@targetNamespace='{2}']/{0}:binding[@name='{1}']", defaultNsPrefix, remainder, ns), nsMgr );
                        if (null == bindingNode) // if no binding found in this iteration look for more
                        {
                            addressUri = null;
                            continue;
                        }

                        // Try to get the message information if there is a type attribute
                        binding = bindingNode.Attributes.GetNamedItem("type");
                        if (null != binding) 
                        {
                            messageType = binding.Value;

                            // handle messages in a namespace
                            colonInBinding = messageType.IndexOf(":");
                            if (-1 != colonInBinding)
                            {
                                String nsPrefix = messageType.Substring(0, colonInBinding);
                                // figure out the namespace the designated message is in
                                messageNs = nsMgr.LookupNamespace(nsMgr.NameTable.Get(nsPrefix));
                                // messageType and messageNs keep the values from the last port
                                // that reached this point, even if that port is rejected later on.
                                messageType = messageType.Substring(colonInBinding + 1);
                            }
                        }

                        // get the top level binding node for the protocol specified
                        if ("SOAP" == protocol)
                        {
                            bindingProtocol = bindingNode.SelectSingleNode( 
                                string.Format("{0}:binding[@transport='http://schemas.xmlsoap.org/soap/http']", soapNsPrefix), nsMgr );
                            if (null == bindingProtocol)
                            {
                                continue; // if no bindings found in this iteration look for more
                            }
                        }
                        else if ("Http" == protocol)
                        {
                            bindingProtocol = bindingNode.SelectSingleNode
                                ( string.Format("{0}:binding", httpNsPrefix), nsMgr );
                            if (null == bindingProtocol)
                            {
                                continue; // didn't find http binding look for more
                            }
                            binding = bindingProtocol.Attributes.GetNamedItem("verb");
                            if (null == binding)
                            {
                                bindingProtocol = null;
                                continue;
                            }

                            if ("GET" == binding.Value)
                            {
                                protocol = "HttpGet";
                            }
                            else if ("POST" == binding.Value)
                            {
                                protocol = "HttpPost";
                            }
                            else
                            {
                                bindingProtocol = null;
                                continue; // no get or post, keep looking for valid operations
                            }
                        }
                        else
                        {
                            bindingProtocol = null;
                            continue;
                        }

                        // Get the prefix used for the namespace of the port's binding.

                        colonInBinding = bindingParts.IndexOf(":");
                        if (-1 != colonInBinding)
                        {
                            targetNsPrefix = bindingParts.Substring(0, colonInBinding);
                            targetNs = nsMgr.LookupNamespace(nsMgr.NameTable.Get(targetNsPrefix));
                        }
                        else
                        {
                            bindingProtocol = null;
                            continue;
                        }

                        // Found a valid port with this binding stop looking for more
                        break;
                    }
                }

                // No port to find no service to EXPOSE
                if (null == bindingProtocol)
                {
                    throw new WebSvcTesterException(WebSvcTestExposeErrors.PORTNOTFOUND, "No valid port found in WSDL");
                }

                // grab the operations that exist for this port
                XmlNodeList methods = xmlDoc.DocumentElement.SelectNodes
                    ( string.Format("/{0}:definitions[@targetNamespace='{2}']/{0}:portType[@name='{1}']/{0}:operation", 
                        defaultNsPrefix, messageType, messageNs), nsMgr );
                if (0 == methods.Count)
                {
                    throw new WebSvcTesterException(WebSvcTestExposeErrors.METHODNOTFOUND, "No methods found");
                }

                // Now create method data structures with the information discoved in the WSDL
                MethodDefinition[] methodDefs =  new MethodDefinition[methods.Count];
                Int32 methodIndex = 0;
                foreach (XmlNode method in methods)
                {
                    XmlNode methodNode = method.Attributes.GetNamedItem("name");
                    if (methodNode != null)
                    {
                        methodDefs[methodIndex++] = new MethodDefinition(methodNode.Value);
                    }
                }

                GenerateAndCallProxy(WebServiceName, protocol, Username, Password, Domain, memStream, methodDefs);
            }
            finally
            {
                // Close
                memStream.Close();
            }

            return 0;
        }

        /// <summary>
        /// Returns the first method that needs no SOAP headers and uses only types resolved as
        /// built-in, for both its parameters and its return value. If none qualifies it falls back
        /// to element 0, which may be null. It returns null when the array is empty.
        /// </summary>
        private MethodDefinition GetMethodDefinition(MethodDefinition[] MethodDefs)
        {
            MethodDefinition rv = null;

            // find the first method that doesn't take any parameters that are not builtin to .NET
            // If that fails return the first method in the array.
            if (MethodDefs.Length > 0)
            {
                foreach (MethodDefinition mDef in MethodDefs)
                {
                    if (null != mDef)
                    {
                        if (false == mDef.hasSoapHeaders)
                        {
                            Boolean isBuiltInType = true;

                            if (mDef.hasParameters)
                            {
                                foreach (ParameterDefinition parmDef in mDef.parameters)
                                {
                                    if (TypeCode.Empty == parmDef.typeCode)
                                    {
                                        isBuiltInType = false;
                                        break;
                                    }
                                }
                            }

                            if (isBuiltInType)
                            {
                                // Make sure the return type is built in too (it can be undefined (i.e. no return type))
                                if (false == mDef.hasReturnValue || TypeCode.Empty != Type.GetTypeCode(Type.GetType(mDef.returnType)))
                                {
                                    rv = mDef;
                                    break;
                                }
                            }
                        }
                    }
                }

                // if no methods were found that take in and return .NET types just return the first method in the array
                if (null == rv)
                {
                    rv = MethodDefs[0];
                }
            }

            return rv;
        }

        /// <summary>
        /// Fills in parameters, required inbound SOAP headers and the return type by reflecting on
        /// the generated proxy class. A MethodDefinition that is null or has no matching method
        /// makes this throw.
        /// </summary>
        private void CompleteMethodDefinitions(Type ClassType, MethodDefinition[] MethodDefs)
        {
            // Now get the info that all WSDL info should have so that the daisisy chain will figure out how to connect
            // the strings to method calls
            BindingFlags methodBindingFlags = BindingFlags.DeclaredOnly | BindingFlags.Public | BindingFlags.Instance;

            // Need the ParameterInfo, SoapHeaders
            for (Int32 i = 0; i < MethodDefs.Length; i++)
            {
                MethodDefinition mDef = MethodDefs[i];
                MethodInfo mInfo = null;

                try
                {
                    // A WSDL file can describe two methods with the same name,
                    // which makes this lookup ambiguous.
                    mInfo = ClassType.GetMethod(mDef.name, methodBindingFlags);
                }
                catch (AmbiguousMatchException)
                {
                    // Find the first one
                    MethodInfo[] mInfos = ClassType.GetMethods();
                    Boolean methodFound = false;
                    for (Int32 j = 0; j < mInfos.Length; j++)
                    {
                        // An overload is taken when no earlier definition with the same name has
                        // already claimed index j. This lets duplicate operation names map to
                        // different overloads in the order they appear.
                        if (mInfos[j].Name.Equals(mDef.name))
                        {
                            // if this is the second time you're colecting methods with this name grab the second one 
                            // Do this by checking to see if another method def exists with the same name and index 
                            // if there are > 2 of the same method with different parameters this will break
                            for (Int32 k = 0; k < i; k++)
                            {
                                if (MethodDefs[k].name.Equals(mDef.name) &&
                                    j == MethodDefs[k].unambiguousMethodIndex)
                                {
                                    methodFound = true;
                                    break;
                                }
                            }

                            // This is the first one, grab it
                            if (false == methodFound)
                            {
                                mInfo = mInfos[j];
                                mDef.unambiguousMethodIndex = j;
                                break;
                            }
                            else
                            {
                                methodFound = false;
                            }
                        }
                    }

                    // The flag is cleared after every claimed overload, so it cannot still be true
                    // here, and this throw is never reached. When every overload is already taken,
                    // mInfo stays null and the next check reports the error instead.
                    if (methodFound)
                    {
                        throw new WebSvcTesterException(WebSvcTestExposeErrors.WSDLERROR, "Method not found.");
                    }
                }

                if (null == mInfo)
                {
                    throw new WebSvcTesterException(WebSvcTestExposeErrors.WSDLERROR, "Method not found.  Check for combination of style=rpc,use=literal which is not supported");
                }
                
// Get parameter types needed to obtain default parameter values.
                ParameterDefinition[] paramDefs = null;
                ParameterInfo[] paramInfos = mInfo.GetParameters();
                if (paramInfos.Length != 0)
                {
                    paramDefs = new ParameterDefinition[paramInfos.Length];
                    Int32 index = 0;
                    foreach (ParameterInfo param in paramInfos)
                    {
                        Type type = param.ParameterType;
                        Type paramType = null;
                        TypeCode typeCode = TypeCode.Empty;
                        String paramName = "";
                        if (type.IsArray)
                        {
                            paramName = type.GetElementType().FullName;
                            // Type.GetType without an assembly-qualified name resolves only core
                            // library types and types in the calling assembly. Types from the
                            // proxy come back null and keep TypeCode.Empty.
                            paramType = Type.GetType(paramName);
                            // Could be null if the type is not found
                            if (null != paramType)
                            {
                                typeCode = Type.GetTypeCode(paramType);
                            }
                        }
                        else
                        {
                            paramName = type.FullName;
                            paramType = Type.GetType(paramName);
                            // Could be null if the type is not found
                            if (null != paramType)
                            {
                                typeCode = Type.GetTypeCode(paramType);
                            }
                        }
                        // The assembly location is stored so that GetBoxedDataType can later
                        // create an instance of a non-built-in type from the same file.
                        paramDefs[index++] = new ParameterDefinition(paramName, typeCode, type.IsArray, type.Assembly.Location);
                    }

                    mDef.hasParameters = true;
                    mDef.parameters = paramDefs;
                }

// Check for SOAP headers.
                object[] headerAttributes = mInfo.GetCustomAttributes(typeof(SoapHeaderAttribute), false);
                // Only headers that are required and flow inward count, because the caller has to
                // supply those before it can invoke the method. Two passes are used: the first
                // counts them so the array can be sized exactly, and the second fills the names
                // in.
                if ( headerAttributes.Length != 0 )
                {
                    Int32 cnt = 0;
                    foreach (SoapHeaderAttribute ha in headerAttributes)
                    {
                        if (ha.Required && (0 != (ha.Direction & SoapHeaderDirection.In)))
                        {
                            cnt++;
                        }
                    }

                    if (0 != cnt)
                    {
                        mDef.hasSoapHeaders = true;
                        mDef.soapHeaders = new String[cnt];
                        cnt = 0;
                        foreach (SoapHeaderAttribute ha in headerAttributes)
                        {
                            if (ha.Required && (0 != (ha.Direction & SoapHeaderDirection.In)))
                            {
                                mDef.soapHeaders[cnt++] = ha.MemberName;
                            }
                        }
                    }
                }

                // Get the return si we know what to display
                mDef.returnType = mInfo.ReturnType.FullName;
                mDef.hasReturnValue = (typeof(void) != mInfo.ReturnType);
            }
        }

        // needed since the response stream can't be seeked.  I copied the stream to the memory stream 
        // can use the memory stream that allows seeking
        private MemoryStream StreamToMemoryStream(Stream WSDLStream)
        {
            // Copies the response bytes unchanged, so the XML readers decode them by the
            // document's own byte order mark or encoding declaration.
            MemoryStream memStream = new MemoryStream();

            // Copy the response to a stream
            WSDLStream.CopyTo(memStream);
            memStream.Position = 0;

            return memStream;
        }

        /// <summary>
        /// Builds one sample argument for a parameter, and wraps it in a one-element array when the
        /// parameter is an array. Built-in types get fixed values, except DateTime, which gets the
        /// current time. A DataSet is built from embedded XML, and any other type is created with
        /// its parameterless constructor. Returns null when none of these apply.
        /// </summary>
        private Object GetBoxedDataType(ParameterDefinition ParamDef)
        {
            Object rv = null;

            switch (ParamDef.typeCode)
            {
                case TypeCode.Boolean:
                    {
                        if (ParamDef.isArray)
                        {
                            bool[] boolArray = new bool[1];
                            boolArray[0] = false;
                            rv = boolArray;
                        }
                        else
                        {
                            rv = false;
                        }
                        break;
                    }

                case TypeCode.Byte:
                    {
                        if (ParamDef.isArray)
                        {
                            Byte[] byteArrary = new Byte[1];
                            byteArrary[0] = 10;
                            rv = byteArrary;
                        }
                        else
                        {
                            rv = (Byte)10;
                        }
                        break;
                    }

                case TypeCode.Char:
                    {
                        if (ParamDef.isArray)
                        {
                            Char[] charArray = new Char[1];
                            charArray[0] = 'A';
                            rv = charArray;
                        }
                        else
                        {
                            rv = 'A';
                        }
                        break;
                    }

                case TypeCode.DateTime:
                    {
                        if (ParamDef.isArray)
                        {
                            DateTime[] dateTimeArrary = new DateTime[1];
                            dateTimeArrary[0] = DateTime.Now;
                            rv = dateTimeArrary;
                        }
                        else
                        {
                            rv = DateTime.Now;
                        }
                        break;
                    }

                case TypeCode.Decimal:
                    {
                        if (ParamDef.isArray)
                        {
                            decimal[] decimalArray = new decimal[1];
                            decimalArray[0] = 1;
                            rv = decimalArray;
                        }
                        else
                        {
                            rv = (decimal)1;
                        }
                        break;
                    }

                case TypeCode.Double:
                    {
                        if (ParamDef.isArray)
                        {
                            double[] doubleArray = new double[1];
                            doubleArray[0] = 1;
                            rv = doubleArray;
                        }
                        else
                        {
                            rv = (double)1;
                        }
                        break;
                    }

                case TypeCode.Int16:
                    {
                        if (ParamDef.isArray)
                        {
                            Int16[] int16Array = new Int16[1];
                            int16Array[0] = 1;
                            rv = int16Array;
                        }
                        else
                        {
                            rv = (Int16)1;
                        }
                        break;
                    }

                case TypeCode.Int32:
                    {
                        if (ParamDef.isArray)
                        {
                            Int32[] int32Array = new Int32[1];
                            int32Array[0] = 1;
                            rv = int32Array;
                        }
                        else
                        {
                            rv = 1;
                        }
                        break;
                    }

                case TypeCode.Int64:
                    {
                        if (ParamDef.isArray)
                        {
                            Int64[] int64Array = new Int64[1];
                            int64Array[0] = 1;
                            rv = int64Array;
                        }
                        else
                        {
                            rv = (Int64)1;
                        }
                        break;
                    }

                case TypeCode.SByte:
                    {
                        if (ParamDef.isArray)
                        {
                            SByte[] sbyteArray = new SByte[1];
                            sbyteArray[0] = 10;
                            rv = sbyteArray;
                        }
                        else
                        {
                            rv = (SByte)10;
                        }
                        break;
                    }

                case TypeCode.Single:
                    {
                        if (ParamDef.isArray)
                        {
                            float[] floatArray = new float[1];
                            floatArray[0] = 1;
                            rv = floatArray;
                        }
                        else
                        {
                            rv = (float)1;
                        }
                        break;
                    }

                case TypeCode.String:
                    {
                        if (ParamDef.isArray)
                        {
                            String[] strArrary = new String[1];
                            strArrary[0] = "92008";
                            rv = strArrary;
                        }
                        else
                        {
                            rv = "92008";
                        }
                        break;
                    }

                case TypeCode.UInt16:
                    {
                        if (ParamDef.isArray)
                        {
                            UInt16[] uint16Array = new UInt16[1];
                            uint16Array[0] = 1;
                            rv = uint16Array;
                        }
                        else
                        {
                            rv = (UInt16)1;
                        }
                        break;
                    }

                case TypeCode.UInt32:
                    {
                        if (ParamDef.isArray)
                        {
                            UInt32[] uint32Array = new UInt32[1];
                            uint32Array[0] = 1;
                            rv = uint32Array;
                        }
                        else
                        {
                            rv = (UInt32)1;
                        }
                        break;
                    }

                case TypeCode.UInt64:
                    {
                        if (ParamDef.isArray)
                        {
                            UInt64[] uint64Array = new UInt64[1];
                            uint64Array[0] = 1;
                            rv = uint64Array;
                        }
                        else
                        {
                            rv = (UInt64)1;
                        }
                        break;
                    }

                case TypeCode.Empty:
                default:
                    {
                        if (ParamDef.typeName.Equals("System.Data.DataSet"))
                        {
                            // Create a dummy dataset with the right name
                            String dsText =
                            @"<NewDataSet>
						<xs:schema id='NewDataSet' xmlns='' xmlns:xs='http://www.w3.org/2001/XMLSchema' xmlns:msdata='urn:schemas-microsoft-com:xml-msdata'>
							<xs:element name='NewDataSet' msdata:IsDataSet='true'>
							<xs:complexType>
								<xs:choice maxOccurs='unbounded'>
								<xs:element name='Table'>
									<xs:complexType>
									<xs:sequence>
										<xs:element name='CompanyName' type='xs:string' minOccurs='0' />
										<xs:element name='CompanyURL' type='xs:string' minOccurs='0' />
										<xs:element name='Contact' type='xs:string' minOccurs='0' />
										<xs:element name='ContactEmail' type='xs:string' minOccurs='0' />
										<xs:element name='ApplicationName' type='xs:string' minOccurs='0' />
									</xs:sequence>
									</xs:complexType>
								</xs:element>
								</xs:choice>
							</xs:complexType>
							</xs:element>
						</xs:schema>
						<Table>
							<CompanyName>ValleRel, LLC</CompanyName>
							<CompanyURL>http://www.vallerel.example</CompanyURL>
							<Contact>Jane Doe</Contact>
							<ContactEmail>jdoe@vallerel.example</ContactEmail>
							<ApplicationName>WebServerTester</ApplicationName>
						</Table>
						</NewDataSet>";


                            byte[] dsBytes = Encoding.UTF8.GetBytes(dsText);
                            MemoryStream xmlDataSetStream = new MemoryStream(dsBytes.Length);
                            xmlDataSetStream.Write(dsBytes, 0, dsBytes.Length);
                            xmlDataSetStream.Position = 0;

                            DataSet ds = new DataSet();
                            ds.ReadXml(xmlDataSetStream);
                            xmlDataSetStream.Close();

                            if (ParamDef.isArray)
                            {
                                DataSet[] dsArray = new DataSet[1];
                                dsArray[0] = ds;
                                rv = dsArray;
                            }
                            else
                            {
                                rv = ds;
                            }
                        }
                        else
                        {
                            ObjectHandle objHandle = null;

                            // I don't now what kind of extra runnings results from creating an object off the disk (Executing the constructors?)
                            // but worst case it wasted time by running the object's constructors
                            objHandle = Activator.CreateInstanceFrom(ParamDef.assemblyLocation, ParamDef.typeName);

                            if (null != objHandle)
                            {
                                // Userwrap it
                                Object obj = objHandle.Unwrap();

                                if (ParamDef.isArray)
                                {
                                    // Uses the runtime type of the created instance as the element
                                    // type, so the one-element array matches what was actually
                                    // instantiated.
                                    Type t = Type.GetTypeFromHandle(Type.GetTypeHandle(obj));
                                    // Create a 1 dimensional array
                                    Array arrayCopy = Array.CreateInstance(t, 1);
                                    // Put the object this array
                                    arrayCopy.SetValue(obj, 0);
                                    // set it as the return value
                                    rv = arrayCopy;
                                }
                                else
                                {
                                    rv = obj;
                                }
                            }
                        }
                        break;
                    }
            }

            return rv;
        }

        /// <summary>
        /// Issues a GET request for the WSDL. Credentials are attached only when Username is
        /// non-empty, and a null Username throws. The caller must close the returned stream. HTTP
        /// errors and bad URLs come back as exceptions, which TestExpose maps to INVALIDURL.
        /// </summary>
        private Stream GetWSDL(String URL, String Username, String Password, String Domain)
        {
            WebRequest httpWR = WebRequest.Create(URL);
            httpWR.Method = "GET";

			if ( Username.Length != 0 )
			{
				NetworkCredential nc = new NetworkCredential(Username, Password, Domain);
				httpWR.Credentials = nc;
			}

			WebResponse wr = httpWR.GetResponse();
			Stream receiveStream = wr.GetResponseStream();

			return receiveStream;		
   
        } // GetWSDL

    }
}
