/*
 * Shared types for the web service tester: error codes carried by WebSvcTesterException, an
 * attribute for crediting a class, and the records that the expose test builds for each method. A
 * MethodDefinition starts with only a name. Its parameter, return and SOAP header fields are
 * filled in later from reflection on the generated proxy type.
 */
using System;
using System.Web;
using System.Web.Services;
using System.Web.Services.Protocols;
using System.CodeDom.Compiler;
using System.CodeDom;
using Microsoft.CSharp;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;


namespace WebSvcTester
{
    /// <summary>
    /// Values are implicit and count from 0 in declaration order, so TEST_SUCCESS is 0 and
    /// inserting a member shifts every later code.
    /// </summary>
    public enum WebSvcTestExposeErrors
    {
		TEST_SUCCESS,
		SVCNOTFOUND,
        PORTNOTFOUND,
        METHODNOTFOUND,
        MESSAGENOTFOUND,
        BADASSEMBLY,
        UNMANAGEDDLL,
        INVALIDURL,
        INVALIDWSDLPARAMETER,
        NOTDOTNET,
        INTERNALERROR,
        COMPILEERROR,
        WSDLERROR,
        SVCFAILURE,
        PROTOCOLNOTSUPPORTED,
        NOPROXY,
        NOCLASS,
        WRONGSOAPVERSION
    }

    public enum WebSvcTestConsumeErrors
    {
		TEST_SUCCESS,
		NO_RESPONSE,
        NETMON_NOTFOUND,
        CAPTURE_NOTFOUND,
        APP_NOTFOUND,
        /// <summary>
        /// NOT_DOTNET is pinned to 9, leaving 5 to 8 unnamed; the members before it take 0 to 4.
        /// </summary>
        NOT_DOTNET = 9
    }

	/// <summary>
	/// AllowMultiple lets one class carry several author entries, and Inherited=false keeps them
	/// off subclasses.
	/// </summary>
	[AttributeUsage(AttributeTargets.Class, AllowMultiple=true, Inherited=false)]
	public class AuthorAttribute : Attribute
	{
		public String name;
		public String employer;
		public String email;

		public AuthorAttribute(String Name, String Email, String Employer)
		{
			this.name = Name;
			this.employer = Employer;
			this.email = Email;
		}

		public AuthorAttribute(String Name, String Email)
			: this(Name, Email, "" )
		{
		}

		public AuthorAttribute(String Name)
			: this(Name, "", "" )
		{
		}
	}

	public class WebSvcTesterException : ApplicationException
	{
		public WebSvcTestExposeErrors code;
		public String message;

		/// <summary>
		/// The base constructor is not given the text, so Exception.Message keeps its default;
		/// readers must use the message field.
		/// </summary>
		public WebSvcTesterException(WebSvcTestExposeErrors Error, String Message)
		{
			this.code = Error;
			this.message = Message;
		}

		public WebSvcTesterException(WebSvcTestExposeErrors Error)
            :this(Error, "")
		{
		}
	}

    internal class ParameterDefinition
    {
        public String typeName;
        public String assemblyLocation;
        /// <summary>
        /// Stays Empty when Type.GetType cannot resolve the name, and the method picker treats
        /// Empty as not built in.
        /// </summary>
        public TypeCode typeCode;
        /// <summary>
        /// For arrays, typeName holds the element type's name rather than the array type's.
        /// </summary>
        public Boolean isArray;

        public ParameterDefinition(String Name, TypeCode Code, Boolean IsArray, String AssemblyLocation)
        {
            this.typeName = Name;
            this.typeCode = Code;
            this.isArray = IsArray;
            this.assemblyLocation = AssemblyLocation;
        }
    }

    internal class MethodDefinition : IComparable
    {
        public String name;
        public Boolean hasParameters;
        public Boolean hasReturnValue;
        public Boolean hasSoapHeaders;
        /// <summary>
        /// -1 means no overload has been matched yet; otherwise it holds the index into
        /// GetMethods().
        /// </summary>
        public Int32 unambiguousMethodIndex; // this index must be unique.  This is needed for overloaded methods
        public String[] soapHeaders;
        public ParameterDefinition[] parameters;
        public String returnType;

        public MethodDefinition(String Name)
        {
            this.name = Name;
            unambiguousMethodIndex = -1;
            this.hasParameters = false;
            this.hasReturnValue = false;
            this.hasSoapHeaders = false;
        }

        /// <summary>
        /// Orders by parameter count only: 2 against 3 parameters gives -1, and equal counts give 0
        /// whatever the names. Any rhs that is not a MethodDefinition makes the cast throw.
        /// </summary>
        public Int32 CompareTo(Object rhs)
        {
            Int32 returnValue = 0;
            MethodDefinition rhsCast = (MethodDefinition)rhs;
            Int32 lhsCount = 0;
            Int32 rhsCount = 0;

            // parameters stays null until it is filled in, so the flag guards each read and a
            // method without parameters counts as 0.
            if (rhsCast.hasParameters)
            {
                rhsCount = rhsCast.parameters.Length;
            }
            if (this.hasParameters)
            {
                lhsCount = this.parameters.Length;
            }
            Int32 result = lhsCount - rhsCount;

            if (result < 0)
            {
                returnValue = -1; // lower precedence
            }
            else if (result > 0)
            {
                returnValue = 1; // higher precedence
            }

            return returnValue;
        }
    }
}
