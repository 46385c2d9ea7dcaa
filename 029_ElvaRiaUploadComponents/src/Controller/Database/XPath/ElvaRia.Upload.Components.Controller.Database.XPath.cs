/*
 * Lets XPath queries call a custom strcmp function and read variables from an XsltArgumentList, by
 * passing a StringContext as the XsltContext. When a query is resolved against this context,
 * ResolveFunction returns a StringExtensionFunction for strcmp and null for any other name, and
 * ResolveVariable wraps every variable name in a StringExtensionVariable. That variable reads its
 * value from the context's ArgList only at evaluation time, so the argument list has to be in
 * place before the query runs.
 */
using System;
using System.Xml;
using System.Xml.Xsl;
using System.Xml.XPath;

namespace ElvaRia.Upload.Components.Controller.Database.XPath {
    internal class StringContext : XsltContext {
        public XsltArgumentList ArgList { get; protected set; }

        /// <summary>
        /// Whitespace, PreserveWhitespace and CompareDocument give fixed answers: whitespace is
        /// kept and all documents rank equal.
        /// </summary>
        public override bool Whitespace {
            get { return true; }
        }

        public StringContext ()
            : base () {
            ArgList = null;
        }

        public StringContext ( NameTable nt )
            : base ( nt ) {
            ArgList = null;
        }

        /// <summary>
        /// Only this constructor sets ArgList; the other two leave it null.
        /// </summary>
        public StringContext ( NameTable nt, XsltArgumentList argList )
            : this ( nt ) {
            ArgList = argList;
        }

        public override int CompareDocument ( string baseUri, string nextbaseUri ) {
            return 0;
        }

        public override bool PreserveWhitespace ( XPathNavigator node ) {
            return true;
        }

        public override IXsltContextFunction ResolveFunction ( string prefix, string name, XPathResultType[] ArgTypes ) {
            StringExtensionFunction xsltContextFunction = null;
            if ( name == "strcmp" ) {
                // Registers strcmp with at least 2 and at most 3 arguments, typed string, string
                // and number, returning a number.
                xsltContextFunction = new StringExtensionFunction ( name, 2, 3, new XPathResultType[] { XPathResultType.String, XPathResultType.String, XPathResultType.Number }, XPathResultType.Number );
            }
            return xsltContextFunction;
        }

        public override IXsltContextVariable ResolveVariable ( string prefix, string name ) {
            // Any name resolves, even one absent from ArgList; the lookup waits until Evaluate.
            return new StringExtensionVariable ( name );
        }
    }

    internal class StringExtensionFunction : IXsltContextFunction {

        private string funcName;

        public XPathResultType[] ArgTypes { get; protected set; }
        public int Maxargs { get; protected set; }
        public int Minargs { get; protected set; }
        public XPathResultType ReturnType { get; protected set; }

        public object Invoke ( XsltContext xsltContext, object[] args, XPathNavigator docContext ) {
            object objResult = null;
            switch ( funcName ) {
                case "strcmp":
                    int? compareResult = null;
                    if ( args != null && args.Length >= 2 ) {
                        string str1 = null;
                        string str2 = null;
                        bool ignoreCase = true;

                        // The optional third argument picks case handling: Convert.ToBoolean is
                        // true for any nonzero number, so strcmp($a, 'x', 0) compares
                        // case-sensitively while the two-argument form ignores case.
                        if ( args.Length >= 3 ) {
                            str1 = ( string )args[ 0 ];
                            str2 = ( string )args[ 1 ];
                            ignoreCase = Convert.ToBoolean ( args[ 2 ] );
                        } else if ( args.Length >= 2 ) {
                            str1 = ( string )args[ 0 ];
                            str2 = ( string )args[ 1 ];
                        }
                        // string.Compare gives negative, zero or positive; strcmp('b', 'A')
                        // ignoring case yields a positive result.
                        compareResult = string.Compare ( str1, str2, ignoreCase );
                    }
                    // Fewer than two arguments, or a function name other than strcmp, give null.
                    objResult = compareResult;
                    break;
            }
            return objResult;
        }

        protected StringExtensionFunction () {
            funcName = null;
            ArgTypes = null;
            Maxargs = 0;
            Minargs = 0;
            ReturnType = XPathResultType.Number;
        }

        public StringExtensionFunction ( string name, int minArgs, int maxArgs, XPathResultType[] argTypes, XPathResultType returnType )
            : this () {
            funcName = name;
            Minargs = minArgs;
            Maxargs = maxArgs;
            ArgTypes = argTypes;
            ReturnType = returnType;
        }
    }

    internal class StringExtensionVariable : IXsltContextVariable {

        public bool IsLocal { get; protected set; }

        public bool IsParam { get; protected set; }

        public XPathResultType VariableType { get; protected set; }

        public string Name { get; protected set; }

        public object Evaluate ( XsltContext xsltContext ) {
            if ( xsltContext == null ) {
                return null;
            }
            // Looks up Name in the StringContext's ArgList under the context's default namespace;
            // a context of another XsltContext type fails the cast.
            return ( ( StringContext )xsltContext ).ArgList.GetParam ( Name, xsltContext.DefaultNamespace );
        }

        protected StringExtensionVariable () {
            IsLocal = false;
            IsParam = false;
            VariableType = XPathResultType.Any;
            Name = null;
        }

        public StringExtensionVariable ( string variableName )
            : this () {
            Name = variableName;
        }
    }
}
