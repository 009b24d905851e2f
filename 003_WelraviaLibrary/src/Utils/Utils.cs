/*
 * Static helpers for an ASP.NET application: response compression chosen from Accept-Encoding,
 * client and proxy IP discovery, lenient Force* conversions that return a default instead of
 * throwing, reflection tools that copy, dump, compare and set properties by path, file-name
 * cleanup and per-entity archive logging, XML and binary serialization, text tokenizing, edit
 * distance and URL status probing. The request-bound helpers read HttpContext.Current, so they
 * only work inside a request. GetPropertyPath turns a lambda into a dotted path, with "get_Item.N"
 * for indexers, and SetPropertyPathValue walks that same format. LogEntity combines
 * SanitizeFileName, CreateDirectory and ForceString. Serialize and Deserialize rely on CopyStream
 * and must be used as a pair.
 */
using System;
using System.IO.Compression;
using System.IO;
using System.Net;
using System.Web;
using System.Reflection;
using System.Collections;
using System.Collections.Generic;
using System.Text.RegularExpressions;
using System.Linq.Expressions;
using System.Linq;
using System.Text;
using Newtonsoft.Json;
using System.Xml.Serialization;
using System.Data;
using Newtonsoft.Json.Linq;
using Welravia.Library.Entities;
using Welravia.Library.Attributes;
using System.Runtime.Serialization.Formatters.Binary;
using System.Net.Sockets;

namespace Welravia.Library.Utils
{
    public class CLibraryUtils
    {
        /// <summary>
        /// No method in this class reads this field, and it stays null until something outside
        /// assigns it.
        /// </summary>
        public static IUtilsLegacyWrapper Legacy = null;

        /// <summary>
        /// A plain substring test, so any header value containing "gzip" or "deflate" counts. It
        /// reads HttpContext.Current and needs a live request.
        /// </summary>
        public static bool IsGZipSupported()
        {
            string AcceptEncoding = HttpContext.Current.Request.Headers["Accept-Encoding"];
            if (!string.IsNullOrEmpty(AcceptEncoding))
            {
                if (AcceptEncoding.Contains("gzip") || AcceptEncoding.Contains("deflate"))
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// When both encodings are accepted, gzip wins. The compressor wraps the current
        /// Response.Filter, so everything written afterwards is compressed, and the
        /// Content-Encoding header names the scheme that was picked.
        /// </summary>
        public static void GZipEncodePage(HttpResponse Response)
        {
            if (IsGZipSupported())
            {
                if (HttpContext.Current.Request.Headers["Accept-Encoding"].Contains("gzip"))
                {
                    Response.Filter = new GZipStream(Response.Filter, CompressionMode.Compress);
                    Response.AppendHeader("Content-Encoding", "gzip");
                }
                else
                {
                    Response.Filter = new DeflateStream(Response.Filter, CompressionMode.Compress);
                    Response.AppendHeader("Content-Encoding", "deflate");
                }
            }
        }

        /// <summary>
        /// Result of GetUserIP. ClientIP is the originating address. ProxyIP is set only when a
        /// forwarded header supplied ClientIP, and then holds the address of the peer that actually
        /// connected.
        /// </summary>
        public class CUserIP
        {
            public string ClientIP;
            public string ProxyIP;
            public Exception Exception;

            /// <summary>
            /// Prefers the directly connected peer: the proxy address when there is one, otherwise
            /// the client address.
            /// </summary>
            public string RequestIP
            {
                get
                {
                    if (ProxyIP != null) return ProxyIP;
                    return ClientIP;
                }
            }
        }

        /// <summary>
        /// With an X-Forwarded-For of "A, B", ClientIP becomes "A" (the first entry, untrimmed) and
        /// ProxyIP becomes REMOTE_ADDR. Without that header, ClientIP is REMOTE_ADDR and ProxyIP
        /// stays null. Outside a request ClientIP is "NA". Any exception is stored in Exception,
        /// and ClientIP then falls back to a fixed literal.
        /// </summary>
        public static CUserIP GetUserIP()
        {
            CUserIP ret = new CUserIP();
            try
            {
                var Context = HttpContext.Current;
                if (Context == null || Context.Request == null)
                {
                    ret.ClientIP = "NA";
                    return ret;
                }

                var xforwardedipAddress = Context.Request.ServerVariables["HTTP_X_FORWARDED_FOR"];
                if (!string.IsNullOrEmpty(xforwardedipAddress))
                {
                    string[] addresses = xforwardedipAddress.Split(',');
                    if (addresses.Length != 0)
                    {
                        ret.ClientIP = addresses[0];
                    }
                }

                // ClientIP is still null here only when no forwarded header supplied it, so
                // REMOTE_ADDR plays the client role. Otherwise REMOTE_ADDR is recorded as the
                // proxy.
                if (ret.ClientIP == null)
                    ret.ClientIP = Context.Request.ServerVariables["REMOTE_ADDR"];
                else ret.ProxyIP = Context.Request.ServerVariables["REMOTE_ADDR"];
            }
            catch (Exception ex)
            {
                ret.Exception = ex;
                ret.ClientIP = "192.168.0.1";
            }

            return ret;
        }


        /// <summary>
        /// Convenience overload that copies every instance property, public or not, with nothing
        /// ignored.
        /// </summary>
        public static TDerived BaseTypeToDerivedType<TBase, TDerived>(TBase tBase) where TDerived : TBase, new()
        {
            BindingFlags flags = BindingFlags.Instance |
                                 BindingFlags.Public |
                                 BindingFlags.NonPublic;

            return BaseTypeToDerivedType<TBase, TDerived>(tBase, flags, null);
        }

        // https://stackoverflow.com/questions/912636/is-there-a-short-hand-way-to-convert-parent-type-object-to-a-child-typeduck-ty?rq=1
        public static TDerived BaseTypeToDerivedType<TBase, TDerived>(TBase tBase, BindingFlags bindingFlags, ICollection<string> propertiesToIgnore) where TDerived : TBase, new()
        {
            // Builds a fresh TDerived and copies each readable property declared on the static
            // type TBase into the same-named, same-typed, writable and non-indexed property of the
            // result. Properties of the derived type that fail any of these tests are skipped
            // without error. The copy is shallow: reference-typed values are shared between source
            // and result.
            if (tBase == null) throw new ArgumentNullException("tBase");

            // Decides whether non-public getters and setters count when the accessor checks below
            // test for readability and writability.
            bool allowNonPublic = (bindingFlags & BindingFlags.NonPublic) == BindingFlags.NonPublic;
            TDerived ret = new TDerived();
            foreach (PropertyInfo propBase in typeof(TBase).GetProperties(bindingFlags)
                .Where(propBase => propertiesToIgnore == null || !propertiesToIgnore.Contains(propBase.Name))
                .Where(propBase => propBase.GetGetMethod(allowNonPublic) != null))
            {
                // The lookup asks for the exact property type and no index parameters. A
                // same-named property of another type returns null and is skipped.
                PropertyInfo propDerived = typeof(TDerived)
                     .GetProperty(propBase.Name, bindingFlags, null, propBase.PropertyType, new Type[0], null);
                if (propDerived == null) continue;
                if (propDerived.GetSetMethod(allowNonPublic) == null) continue;
                if (propBase.GetIndexParameters().Length != 0) continue;
                if (propDerived.GetIndexParameters().Length != 0) continue;
                propDerived.SetValue(ret, propBase.GetValue(tBase, null), null);
            }

            return ret;
        }

        /// <summary>
        /// Null becomes false.
        /// </summary>
        public static bool ForceBool(object obj)
        {
            return ForceBool(obj, false);
        }

        /// <summary>
        /// Integer text goes through int first, so "0" gives false and any other integer such as
        /// "2" gives true. Other values go to Convert.ToBoolean, which accepts bools and
        /// "True"/"false". Text such as "yes" throws and yields DefaultValue, as does null.
        /// </summary>
        public static bool ForceBool(object obj, bool DefaultValue)
        {
            bool ret = false;
            int IntTest = 0;
            try
            {
                if (obj == null) ret = DefaultValue;
                else if (int.TryParse(obj.ToString(), out IntTest))
                {
                    ret = Convert.ToBoolean(int.Parse(obj.ToString()));
                }
                else ret = Convert.ToBoolean(obj);
            }
            catch (Exception Ex)
            {
                ret = DefaultValue;
            }
            return ret;
        }

        /// <summary>
        /// Null and unconvertible input give null rather than a number.
        /// </summary>
        public static int? ForceIntN(object obj)
        {
            return ForceIntN(obj, null);
        }

        /// <summary>
        /// Convert.ToInt32 rounds doubles half to even (12.5 gives 12, 13.5 gives 14). It rejects a
        /// string such as "12.5" and rejects DBNull; both cases return DefaultValue.
        /// </summary>
        public static int? ForceIntN(object obj, int? DefaultValue)
        {
            int? ret = null;
            try
            {
                if (obj == null) ret = DefaultValue;
                else ret = Convert.ToInt32(obj);
            }
            catch (Exception Ex)
            {
                ret = DefaultValue;
            }
            return ret;
        }

        /// <summary>
        /// Values outside the short range, such as 40000, overflow in Convert.ToInt16 and return
        /// DefaultValue.
        /// </summary>
        public static short ForceShort(object obj, short DefaultValue)
        {
            short ret = 0;
            try
            {
                if (obj == null) ret = DefaultValue;
                else ret = Convert.ToInt16(obj);
            }
            catch (Exception)
            {
                ret = DefaultValue;
            }
            return ret;
        }

        /// <summary>
        /// Null and unparseable input give 0.
        /// </summary>
        public static int ForceInt(object obj)
        {
            return ForceInt(obj, 0);
        }

        /// <summary>
        /// Strings are parsed with surrounding whitespace, a sign and current-culture thousands
        /// separators allowed, so " -1,234 " gives -1234 under an English culture. Decimal text
        /// such as "3.0" fails and returns DefaultValue. Non-strings go through Convert.ToInt32 and
        /// its rounding.
        /// </summary>
        public static int ForceInt(object obj, int DefaultValue)
        {
            int ret = 0;
            try
            {
                if (obj == null) ret = DefaultValue;
                else if (obj is string)
                {
                    ret = int.Parse(obj.ToString(), System.Globalization.NumberStyles.AllowLeadingWhite
                        | System.Globalization.NumberStyles.AllowTrailingWhite
                        | System.Globalization.NumberStyles.AllowLeadingSign
                        | System.Globalization.NumberStyles.AllowThousands);
                }
                else ret = Convert.ToInt32(obj);
            }
            catch (Exception Ex)
            {
                ret = DefaultValue;
            }
            return ret;
        }

        /// <summary>
        /// Same pattern as ForceShort for long. Overflow or an unconvertible value gives
        /// DefaultValue.
        /// </summary>
        public static long ForceLng(object obj, long DefaultValue)
        {
            long ret = 0;
            try
            {
                if (obj == null) ret = DefaultValue;
                else ret = Convert.ToInt64(obj);
            }
            catch (Exception Ex)
            {
                ret = DefaultValue;
            }
            return ret;
        }

        /// <summary>
        /// Converts through double and then narrows. A double beyond the float range, such as 1e40,
        /// becomes infinity rather than DefaultValue, because the cast does not throw.
        /// </summary>
        public static float ForceFloat(object obj, float DefaultValue)
        {
            float ret = 0;
            try
            {
                if (obj == null) ret = DefaultValue;
                else ret = (float)Convert.ToDouble(obj);
            }
            catch (Exception Ex)
            {
                ret = DefaultValue;
            }
            return ret;
        }

        /// <summary>
        /// Nullable twin of ForceFloat. Null or failing input gives DefaultValue, which may itself
        /// be null.
        /// </summary>
        public static float? ForceFloatN(object obj, float? DefaultValue)
        {
            float? ret = null;
            try
            {
                if (obj == null) ret = DefaultValue;
                else ret = (float)Convert.ToDouble(obj);
            }
            catch (Exception Ex)
            {
                ret = DefaultValue;
            }
            return ret;
        }

        /// <summary>
        /// String input is parsed under the current culture, so the decimal separator depends on
        /// the thread's culture.
        /// </summary>
        public static double ForceDouble(object obj, double DefaultValue)
        {
            double ret = 0;
            try
            {
                if (obj == null) ret = DefaultValue;
                else ret = Convert.ToDouble(obj);
            }
            catch (Exception Ex)
            {
                ret = DefaultValue;
            }
            return ret;
        }

        /// <summary>
        /// The initial 0 is always replaced: null and failures give DefaultValue, and everything
        /// else gives the converted value.
        /// </summary>
        public static double? ForceDoubleN(object obj, double? DefaultValue)
        {
            double? ret = 0;
            try
            {
                if (obj == null) ret = DefaultValue;
                else ret = Convert.ToDouble(obj);
            }
            catch (Exception)
            {
                ret = DefaultValue;
            }
            return ret;
        }

        /// <summary>
        /// Null becomes the empty string.
        /// </summary>
        public static string ForceString(object obj)
        {
            return ForceString(obj, "");
        }

        /// <summary>
        /// Strings come back unchanged. Other values use Convert.ToString, where DBNull gives the
        /// empty string rather than DefaultValue. A null result or a throwing conversion falls back
        /// to DefaultValue.
        /// </summary>
        public static string ForceString(object obj, string DefaultValue)
        {
            string ret = null;
            if (obj == null) ret = DefaultValue;
            else if (obj.GetType() == typeof(string)) ret = Convert.ToString(obj);
            else
            {
                try
                {
                    ret = Convert.ToString(obj);
                }
                catch (Exception Ex)
                {
                    ret = DefaultValue;
                }
                if (ret == null) ret = DefaultValue;
            }
            return ret;
        }

        /// <summary>
        /// This function will return a date from a string best guess, I don't know what formats are supported, but the Convert.ToDateTime() function is in use, it probably supports all formats allowed by system settings
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public static DateTime ForceDate(object obj)
        {
            // set default return value to January 1, 1900
            return ForceDate(obj, DateTime.Parse("01/01/1900 00:00:00"));
        }

        /// <summary>
        /// No explicit null check is needed, because Convert.ToDateTime(null) yields
        /// DateTime.MinValue, which the test below swaps for DefaultValue. A value that really
        /// equals MinValue is replaced the same way. Unparseable text throws and also returns
        /// DefaultValue.
        /// </summary>
        public static DateTime ForceDate(object obj, DateTime DefaultValue)
        {
            DateTime ret = new DateTime();
            try
            {
                ret = Convert.ToDateTime(obj);
                if (ret == DateTime.MinValue)
                {
                    ret = DefaultValue;
                }
            }
            catch (Exception Ex)
            {
                ret = DefaultValue;
            }
            return ret;
        }

        /// <summary>
        /// Extends the platform's invalid file-name set with square brackets and both slashes, then
        /// removes every such character, because the replacement is the empty string.
        /// </summary>
        public static string SanitizeOfficeFileName(string input)
        {
            char[] invalidFileChars = Path.GetInvalidFileNameChars();
            char[] invalidChars = new[] { '[', ']', '\\', '/'};

            char[] rvc = new char[invalidFileChars.Length + invalidChars.Length];
            invalidFileChars.CopyTo(rvc, 0);
            invalidChars.CopyTo(rvc, invalidFileChars.Length);

            return SanitizeFileName(input, "", rvc);
        }

        public static string SanitizeFileName(string input)
        {
            return SanitizeFileName(input, "");
        }

        public static string SanitizeFileName(string input, string errorChar)
        {
            return SanitizeFileName(input, errorChar, Path.GetInvalidFileNameChars());
        }

        /// <summary>
        /// Each character found in invalidChars is replaced by errorChar, and all other characters
        /// are kept. On Windows, "a:b" with errorChar "_" gives "a_b". BinarySearch expects a
        /// sorted array, and the linear Contains fallback catches anything it misses, so the result
        /// does not depend on the array's order. Null input returns null.
        /// </summary>
        public static string SanitizeFileName(string input, string errorChar, char[] invalidChars)
        {
            if (input == null) return null;

            StringBuilder out_ = new StringBuilder();
            foreach (char c in input)
            {
                if (Array.BinarySearch(invalidChars, c) >= 0)
                {
                    out_.Append(errorChar);
                }
                else if (invalidChars.Contains(c))
                {
                    out_.Append(errorChar);
                }
                else
                {
                    out_.Append(c);
                }
            }
            return out_.ToString();
        }

        /// <summary>
        /// Null and unparseable input give null.
        /// </summary>
        public static DateTime? ForceDateN(object obj)
        {
            return ForceDateN(obj, null);
        }

        /// <summary>
        /// Null returns DefaultValue at once, and unparseable input also gives DefaultValue. Unlike
        /// ForceDate, a parsed DateTime.MinValue is returned as is.
        /// </summary>
        public static DateTime? ForceDateN(object obj, DateTime? DefaultValue)
        {
            DateTime? ret = null;
            try
            {
                if (obj == null)
                {
                    return DefaultValue;
                }
                ret = Convert.ToDateTime(obj);
            }
            catch (Exception Ex)
            {
                ret = DefaultValue;
            }
            return ret;
        }

        /// <summary>
        /// Produces one "Name: value" line per public property of the runtime type, with "NULL" for
        /// null values. When html is true, "&lt;br/&gt;" is added before each line break. A
        /// throwing getter aborts the dump with an exception that names the property.
        /// </summary>
        public static string ToString(object obj, bool html)
        {
            if (obj == null) return "";

            StringBuilder output = new StringBuilder();
            Type type = obj.GetType();

            string myspace = html ? "<br/>" : "";

            PropertyInfo[] pInfos = type.GetProperties();
            foreach (PropertyInfo pInfo in pInfos)
            {
                try
                {
                    object value = pInfo.GetValue(obj, null);
                    output.AppendLine(pInfo.Name + ": " + (value != null ? value.ToString() : "NULL") + myspace);
                }
                catch (Exception Ex)
                {
                    throw new Exception("Error accessing: " + pInfo.Name, Ex);
                }
            }
            return output.ToString();
        }

        // http://stackoverflow.com/questions/7024268/set-value-on-a-property-by-property-name-evalproperty-reverse
        public static void SetPropertyPathValue(object target, string propPath, object val)
        {
            // Walks a dotted path as produced by GetPropertyPath. For "Items.get_Item.2.Name",
            // "Items" is read, then get_Item is invoked with index 2, and "Name" is the last
            // piece, so it becomes the property to set on that item. The final value goes through
            // ForceInt for int or enum targets and through Convert.ChangeType otherwise. The path
            // has to end on a property name.
            PropertyInfo prop = null;
            object obj = target;
            string[] propPathPieces = propPath.Split('.');
            int i = 0;
            while (propPathPieces.Length > i)
            {
                string propertyName = propPathPieces[i];
                // The indexer segment consumes the following piece as its integer argument, so
                // both pieces are skipped together.
                if (propertyName == "get_Item")
                {
                    obj = obj.GetType().GetMethod(propertyName).Invoke(obj, new object[] { ForceInt(propPathPieces[i + 1], 0) });
                    i += 2;
                }
                else
                {
                    prop = obj.GetType().GetProperty(propertyName);
                    i++;

                    //if length is the same as i at this point, then this is the end, all pats of the path check out
                    //else the next section needs to be checked to make sure it is valid
                    if (propPathPieces.Length > i)
                    {
                        obj = prop.GetValue(obj, null);
                    }
                }
            }
            if(prop.PropertyType.IsEnum || prop.PropertyType == typeof(int))
            {
                val = ForceInt(val, 0);
            }
            else val = Convert.ChangeType(val, prop.PropertyType);
            prop.SetValue(obj, val, null);
        }

        /// <summary>
        /// Walks the lambda body from the outermost member back to the parameter, collecting names,
        /// then reverses them. For x =&gt; x.Items[2].Name this collects "Name", then "2" and
        /// "get_Item" from the indexer call, then "Items", and gives "Items.get_Item.2.Name".
        /// Convert nodes appear when a value-type member is boxed to object and are unwrapped to
        /// their member.
        /// </summary>
        public static string GetPropertyPath<T>(Expression<Func<T, object>> expression)
        {
            IList<string> pathPieces = new List<string>();
            Expression item = expression.Body;
            while (item.NodeType != ExpressionType.Parameter)
            {
                switch (item.NodeType)
                {
                    case ExpressionType.Convert:
                    case ExpressionType.MemberAccess:

                        MemberExpression member = item.NodeType == ExpressionType.MemberAccess
                            ? (MemberExpression)item
                            : (MemberExpression)((UnaryExpression)item).Operand;

                        if (member.Member.MemberType != MemberTypes.Property
                            && member.Member.MemberType != MemberTypes.Field)
                            throw new InvalidOperationException("The member '" + member.Member.Name
                                                                + "' is a " + member.Member.MemberType
                                                                + " but a Property or Field is expected.");

                        pathPieces.Add(member.Member.Name);
                        item = member.Expression;
                        break;

                    // The argument is stored before the method name, so after the final reversal
                    // the method name comes first and its argument follows, the order
                    // SetPropertyPathValue expects. A constant argument renders as its literal
                    // text, such as "2".
                    case ExpressionType.Call:

                        MethodCallExpression methodCall = (MethodCallExpression)item;

                        //Assumes that there is one, and only one, method arguement and that it is const
                        pathPieces.Add(methodCall.Arguments[0].ToString());
                        //Get the calling method name, (ex: get_Item to get values from IList objects)
                        pathPieces.Add(methodCall.Method.Name);
                        item = methodCall.Object;
                        break;

                    default:
                        throw new InvalidOperationException("The expression NodeType '" + item.NodeType
                                                            + "' is not supported, expected MemberAccess, Convert, or Call.");
                }
            }
            return String.Join(".", pathPieces.Reverse().ToArray());
        }

        /// <summary>
        /// Joins the values of every public string property of the runtime type, each followed by
        /// one space. A null value adds only the space. The two keyword-cache properties are left
        /// out.
        /// </summary>
        public static string GetEntityKeywords<T>(T _base)
        {
            StringBuilder keyWords = new StringBuilder();

            Type type = _base.GetType();

            PropertyInfo[] propertyInfos = type.GetProperties();
            foreach (PropertyInfo propertyInfo in propertyInfos)
            {
                if (propertyInfo.PropertyType == typeof(string))
                {
                    if (propertyInfo.Name == "Keywords_Cache" || propertyInfo.Name == "KeywordsCache") continue;

                    keyWords.Append(propertyInfo.GetValue(_base, null)?.ToString() + " ");
                }
            }

            return keyWords.ToString();
        }
        
        /// <summary>
        /// Returns the first CAttributeFieldSetting attribute on the named public property. A
        /// missing property and a property without the attribute both produce the same
        /// InternalHidden placeholder setting.
        /// </summary>
        public static CAttributeFieldSetting GetEntityAttributeSettings(Type type, string field)
        {
            PropertyInfo info = type.GetProperty(field);

            if (info == null) return new CAttributeFieldSetting(enAttributeFieldType.InternalHidden, "NONE", "1 AS NONE");

            CAttributeFieldSetting setting = null;

            // assumption is more than one custom attribute could be attached to the same property
            foreach (object attribute in info.GetCustomAttributes(false))
            {
                if (attribute is CAttributeFieldSetting)
                {
                    setting = (CAttributeFieldSetting)attribute;
                    break;
                }
            }

            if (setting == null) return new CAttributeFieldSetting(enAttributeFieldType.InternalHidden, "NONE", "1 AS NONE");

            return setting;
        }

        /// <summary>
        /// Uses -10 as the marker that makes the main overload name the folder after
        /// ArchiveTable(), and uses the entity's own archive key as the file name.
        /// </summary>
        public static void LogEntity(CAppSettings appSettings, IArchiveable obj, string additionalPath)
        {
            LogEntity(appSettings, obj, -10, obj.ArchiveKeyString(), additionalPath);
        }

        /// <summary>
        /// Same as the string overload, with the id formatted as decimal text.
        /// </summary>
        public static void LogEntity(CAppSettings appSettings, IArchiveable obj, int foreignType, int foriegnID, string additionalPath)
        {
            LogEntity(appSettings, obj, foreignType, foriegnID.ToString(), additionalPath);
        }

        public static void LogEntity(CAppSettings appSettings, IArchiveable obj, int foreignType, string foriegnID, string additionalPath)
        {
            // Appends one '|'-separated record to LogFolder\Archives\(today as
            // yyyy-MM-dd)\additionalPath\folder\id.txt, where folder is ArchiveTable() for -10 and
            // the foreignType number otherwise. For example, "Sales", -10, table "Invoice" and id
            // "42" give ...\Sales\Invoice\42.txt. A relative part longer than 230 characters is
            // cut to 230 plus a separator. Every failure is rethrown wrapped as "LogEntity error".
            try
            {
                // Without settings there is no log folder, so logging is skipped silently.
                if (appSettings == null) return;

                // construct path
                string path = additionalPath + "\\" + (foreignType == -10 ? obj.ArchiveTable() : foreignType.ToString()) + "\\";

                // sanitize path
                foreach (char c in Path.GetInvalidFileNameChars())
                {
                    // The backslash is kept so that subfolders given in additionalPath survive,
                    // while other invalid characters such as ':' on Windows are dropped.
                    if (c.ToString() == "\\") continue;
                    path = path.Replace(c.ToString(), "");
                }

                // append appsettings log directory
                path = appSettings.LogFolder + "\\Archives\\" + string.Format("{0:yyyy-MM-dd}", DateTime.Now) + "\\" + (path.Length > 230 ? path.Substring(0, 230) + "\\" : path);

                // create path if it doesn't exist
                CreateDirectory(path);

                // name file
                path = path + SanitizeFileName(foriegnID) + ".txt";

                // ready too archive contents
                // if the path doesn't already exist then create a new config file with the attribute names
                if (!File.Exists(path))
                {
                    // A header line of property names is written only when the file is new. Later
                    // records reuse the same GetProperties order, so their columns line up with
                    // it.
                    StringBuilder heading = new StringBuilder();
                    foreach (PropertyInfo item in obj.GetType().GetProperties())
                    {
                        heading.Append(item.Name + "|");
                    }
                    File.WriteAllText(path, heading.ToString() + "\r\n");
                }

                // append entries to file
                if (obj != null)
                {
                    StringBuilder retval = new StringBuilder();
                    foreach (PropertyInfo item in obj.GetType().GetProperties())
                    {
                        // Nulls become empty fields. The pipe, LF and CR are then replaced with
                        // HTML character references, so each record stays on one line and splits
                        // cleanly on '|'.
                        string field = ForceString(item.GetValue(obj, null), "");
                        field = field.Replace("|", "&#166;");
                        field = field.Replace("\n", "&#10;");
                        field = field.Replace("\r", "&#13;");
                        retval.Append(field + "|");
                    }
                    File.AppendAllText(path, retval.ToString() + "\r\n");
                }
            }
            catch (Exception Ex)
            {
                throw new Exception("LogEntity error", Ex);
            }
        }

        /// <summary>
        /// Serializes with the runtime type of item, while DeserializeXML uses the static itemType.
        /// Text written for a derived instance therefore needs that derived type when it is read
        /// back.
        /// </summary>
        public static string SerializeXML<itemType>(itemType item)
        {
            XmlSerializer xsSubmit = new XmlSerializer(item.GetType());
            StringWriter sww = new StringWriter();
            xsSubmit.Serialize(sww, item);
            return sww.ToString();
        }

        public static itemType DeserializeXML<itemType>(string str)
        {
            XmlSerializer xsSubmit = new XmlSerializer(typeof(itemType));
            return (itemType)xsSubmit.Deserialize(new StringReader(str));
        }

        /// <summary>
        /// BinaryFormatter output, Base64 encoded and not compressed. It pairs only with
        /// DeserializeSimple, not with Deserialize, and the type must be marked serializable.
        /// </summary>
        public static string SerializeSimple<itemType>(itemType item)
        {
            var stream = new MemoryStream();
            var bf = new BinaryFormatter();
            bf.Serialize(stream, item);
            return Convert.ToBase64String(stream.ToArray());
        }

        public static itemType DeserializeSimple<itemType>(string str)
        {
            var stream = new MemoryStream(Convert.FromBase64String(str));
            var bf = new BinaryFormatter();
            return (itemType)bf.Deserialize(stream);
        }

        /// <summary>
        /// Binary-formats the item, compresses it with Ionic zlib at BestSpeed and Base64 encodes
        /// the result. The zlib stream is disposed before ToArray runs, so its final block is
        /// flushed, and ToArray still works on the closed MemoryStream.
        /// </summary>
        public static string Serialize<itemType>(itemType item)
        {
            BinaryFormatter formatter = new BinaryFormatter();
            MemoryStream serializationStream = null;
            using (MemoryStream rawStream = new MemoryStream())
            {
                formatter.Serialize(rawStream, item);
                serializationStream = new MemoryStream();
                using (Ionic.Zlib.ZlibStream z = new Ionic.Zlib.ZlibStream(serializationStream, Ionic.Zlib.CompressionMode.Compress, Ionic.Zlib.CompressionLevel.BestSpeed))
                {
                    byte[] b = rawStream.ToArray();
                    z.Write(b, 0, b.Length);
                }
            }
            return Convert.ToBase64String(serializationStream.ToArray());
        }

        /// <summary>
        /// Reverses Serialize: Base64 decode, zlib inflate into a second stream, then
        /// BinaryFormatter. Null input is treated as an empty string.
        /// </summary>
        public static itemType Deserialize<itemType>(string str)
        {
            MemoryStream serializationStream = null;
            str = str ?? "";
            using (MemoryStream rawStream = new MemoryStream())
            {
                byte[] s = Convert.FromBase64String(str);
                rawStream.Write(s, 0, s.Length);
                // Rewinds after the write so the decompressor reads the data from the beginning.
                rawStream.Seek(0, SeekOrigin.Begin);

                serializationStream = new MemoryStream();

                using (Ionic.Zlib.ZlibStream z = new Ionic.Zlib.ZlibStream(rawStream, Ionic.Zlib.CompressionMode.Decompress))
                {
                    CopyStream(z, serializationStream);
                }
            }
            // CopyStream leaves the position at the end, so this rewind lets the formatter read
            // from the start.
            serializationStream.Seek(0, SeekOrigin.Begin);
            BinaryFormatter formatter = new BinaryFormatter();
            return (itemType)formatter.Deserialize(serializationStream);
        }

        /// <summary>
        /// Copies in chunks of up to 2000 bytes until Read returns 0, so 4500 bytes are written as
        /// 2000, 2000 and 500. Neither stream is rewound or closed here.
        /// </summary>
        public static void CopyStream(Stream input, Stream output)
        {
            byte[] b = new byte[2001];
            int r = 0;
            r = input.Read(b, 0, 2000);
            while (r > 0)
            {
                output.Write(b, 0, r);
                r = input.Read(b, 0, 2000);
            }
            output.Flush();
        }

        /// <summary>
        /// Each row becomes a column-name-to-value dictionary, and the list is rendered as a JSON
        /// array of objects. JToken.ToString output is indented, and no rows give "[]".
        /// </summary>
        public static string DataSetToJSON(DataRowCollection rows)
        {
            Dictionary<string, object> drow;
            List<Dictionary<string, object>> rowlist = new List<Dictionary<string, object>>();


            foreach (DataRow dr in rows)
            {
                drow = new Dictionary<string, object>();
                foreach (DataColumn col in dr.Table.Columns)
                {
                    drow.Add(col.ColumnName, dr[col.ColumnName]);
                }
                rowlist.Add(drow);
            }

            return JArray.FromObject(rowlist).ToString();
        }

        /// <summary>
        /// Empty or null content becomes a non-breaking space entity, so the table cell still has
        /// content when rendered.
        /// </summary>
        public static string HTMLTableContent(string content) { return content == null || content == "" ? "&nbsp;" : content; }


        public static string HtmlDecode(string strHTML) { return HtmlDecode(strHTML, false); }
        /// <summary>
        /// Soft hyphens and non-breaking hyphens become '-'. With blnKeepSpace, "&amp;nbsp;" is
        /// parked behind a placeholder during decoding and restored afterwards, so
        /// "a&amp;amp;b&amp;nbsp;c" gives "a&amp;b&amp;nbsp;c". Without it, the entity decodes to
        /// U+00A0.
        /// </summary>
        public static string HtmlDecode(string strHTML, bool blnKeepSpace) 
        {
            if (strHTML == null) return null;

            //Microsoft sql server tricks: &shy;
            // http://www.codeproject.com/KB/aspnet/e_mail_validator.aspx
            strHTML = strHTML.Replace('\u00AD', '-');
            // http://www.fileformat.info/info/unicode/char/00ad/index.htm
            strHTML = strHTML.Replace("‑", "-");


            //Keep non-breaking spaces when down to words array
            if (blnKeepSpace) strHTML = strHTML.Replace("&nbsp;", "$$$nbsp;$$$");

            //Clean up HTML - for now
            strHTML = HttpUtility.HtmlDecode(strHTML);


            //Keep non-breaking spaces when down to words array
            if (blnKeepSpace) strHTML = strHTML.Replace("$$$nbsp;$$$", "&nbsp;");

            return strHTML;
        }

        /// <summary>
        /// Keeps whitespace and newline tokens in the output.
        /// </summary>
        public static string[] TextToWords(string strText) { return TextToWords(strText, false); }
        /// <summary>
        /// Decodes the HTML without keeping &amp;nbsp;, normalizes lone CR to LF, turns tab runs
        /// and "&lt;br/&gt;" into markers and newlines, strips spaces before line breaks, drops
        /// blank lines, then tokenizes. For "a\n\nb" the blank line collapses to "a\nb".
        /// </summary>
        public static string[] TextToWords(string strText, bool blnIgnoreEmptySpaceStrings)
        {
            List<string> Words = new List<string>();

            //Clean up HTML - for now
            strText = HtmlDecode(strText);


            // Decoded non-breaking spaces become ordinary spaces here, so they split words like
            // normal spaces.
            if (strText == null) { strText = ""; } strText = strText.Replace('\u00A0', ' ');



            //Special line feed chars
            strText = Regex.Replace(strText, "\r(?!\n)", "\n", RegexOptions.Multiline);


            //Convert tabs into double spaces, and return line foods to something standard, and clean up surrounding spaces
            strText = Regex.Replace(strText, "\t+", "&nbsp;", RegexOptions.Multiline);

            //Convert spaces around non-breaking spaces into double spaces
            strText = Regex.Replace(strText, "(&nbsp;)\u0020+(&nbsp;)", "&nbsp;&nbsp;", RegexOptions.Multiline);

            //Clean double breaks
            strText = Regex.Replace(strText, "<br/>", "\n", RegexOptions.Multiline);



            //Clean lines starting with spaces
            strText = Regex.Replace(strText, "(&nbsp;| )+?(\n)", "\n", RegexOptions.Multiline);

            //Clean lines starting with line feeds
            strText = Regex.Replace(strText, @"^[\r\n|\n]*", "", RegexOptions.Multiline);

            //Turn non-breaking spaces into spaces
            strText = Regex.Replace(strText, "(&nbsp;)", " ", RegexOptions.Multiline);



            //Search for words in the text
            MatchCollection MatchAll = Regex.Matches(strText, "( +)|(\n)+|([^ \n]+)");
            // Each match is a run of spaces, a run of newlines or a run of other characters.
            // "Hello, world\n" gives "Hello,", " ", "world" and "\n".
            foreach (Match M in MatchAll)
            {
                //What did we find
                string strTemp = M.Value;

                // With blnIgnoreEmptySpaceStrings, whitespace-only runs are dropped before the
                // finer split. In the example above, only "Hello," and "world" remain.
                if (!blnIgnoreEmptySpaceStrings || strTemp.Trim().Length != 0)
                {
                    //Search for each individual setences & delimiters
                    MatchCollection MatchWords = Regex.Matches(strTemp, @"([A-Za-z0-9'""\u201c\u201d\u2018\u2019\u00b1()\u2013\-\u00ae&:;-_,$?.]+|[^A-Za-z0-9'""\u201c\u201d\u2018\u2019\u00b1()\u2013\-\u00ae&:;-_,$?.\n\s]+|[\n]+|[\s]+)");
                    // Splits a run further into word-like characters, punctuation-like symbols,
                    // newlines and whitespace, so mixed text inside one run can produce several
                    // entries.
                    foreach (Match M2 in MatchWords)
                    {
                        //Add it to the array
                        if (!blnIgnoreEmptySpaceStrings || M2.Value.Trim().Length != 0)
                        {
                            Words.Add(M2.Value);
                        }
                    }
                }
            }


            return Words.ToArray();
        }

        /// <summary>
        /// Levenshtein edit distance with unit costs for insertion, deletion and substitution: 0
        /// for identical strings, 1 for "cat" and "cut", 3 for "" and "abc". A lower value means
        /// more similar. The table uses (n+1)*(m+1) ints. The space prefixes below make the strings
        /// 1-indexed so that they line up with the table.
        /// </summary>
        public static int StringGetSimilarity(string a, string b)
        {
            int NWOffset = 1;
            int n = a.Length;
            int m = b.Length;
            int[,] d = new int[n + 1, m + 1];

            d[0, 0] = 0;
            for (int i = 1; i <= n; i++)
            {
                d[i, 0] = i;
            }
            for (int j = 1; j <= m; j++)
            {
                d[0, j] = j;
            }
            a = " " + a;
            b = " " + b;
            for (int j = 1; j <= m; j++)
            {
                for (int i = 1; i <= n; i++)
                {
                    if (a[i] == b[j])
                    {
                        d[i, j] = d[i - 1, j - 1];
                    }
                    else
                    {
                        d[i, j] = Math.Min(
                            d[i - 1, j] + NWOffset,
                            Math.Min(
                                d[i, j - 1] + NWOffset,
                                d[i - 1, j - 1] + NWOffset
                            )
                        );
                    }
                }
            }

            return d[n, m];
        }


        /// <summary>
        /// Create complete directory path, if the directory already exists then nothing is done.
        /// </summary>
        /// <param name="strPath">The directory path for creation.</param>
        /// <returns></returns>
        public static bool CreateDirectory(string strPath)
        {
            //Assume Nothing
            string[] strPaths = strPath.Split(new char[] { Path.DirectorySeparatorChar });


            //Check each directory
            string strPathCumlative = "";
            // Holds the segment being processed when an error occurs. It is assigned in the loop
            // but not included in the error message.
            string strPathsTemp = null;
            try
            {
                // Builds each prefix in turn and creates it when it is missing, so "C:\a\b" checks
                // "C:\", then "C:\a\", then "C:\a\b\". Existing folders are left alone. A failure
                // is rethrown with the failing prefix and the full path, without the original
                // exception attached.
                foreach (string strPathTemp in strPaths)
                {
                    strPathsTemp = strPathTemp;
                    strPathCumlative += strPathsTemp + Path.DirectorySeparatorChar;

                    if (!Directory.Exists(strPathCumlative)) Directory.CreateDirectory(strPathCumlative);
                }
            }
            catch (Exception Ex)
            {
                //Fatal Exception
                throw new Exception(Ex.Message + " -->" + strPathCumlative + " : " + strPath);
            }

            return true;
        }

        /// <summary>
        /// Add a period with mapping correction.
        /// </summary>
        /// <param name="Date">The Date to which add a period.</param>
        /// <param name="MappdPeriod">Period (Negative for deductions)</param>
        /// <returns></returns>
        public static DateTime DateAddDaysMapped(DateTime Date, int MappdPeriod)
        {
            //2010.09.09 - Mapping Fixes for Periods (Amortizations)
            if (MappdPeriod % 30 == 0)
            {
                // A period that is an exact multiple of 30 counts as whole months: 90 adds 3
                // months, -30 subtracts one, and 0 leaves the date unchanged. Any other value,
                // such as 45, adds plain days.
                return Date.AddMonths(MappdPeriod / 30);
            }
            else
            {
                return Date.AddDays(MappdPeriod);
            }
        }

        /// <summary>
        /// Sends a HEAD request with auto-redirect off and a 10-second timeout, and returns the
        /// status. A 302 whose Location differs from the URL is followed recursively, adding 1000
        /// per hop: 302 to a 200 gives 1200, and two such hops give 2200. Other redirect codes are
        /// returned as they are. Changing ServicePointManager.SecurityProtocol affects every later
        /// request in the process.
        /// </summary>
        public static System.Net.HttpStatusCode GetURLStatusCode(string url)
        {
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

            System.Net.HttpStatusCode returnStatus = 0;

            // attempt to determine status with a HEAD request
            HttpWebRequest httpRequest = (HttpWebRequest)System.Net.WebRequest.Create(url);
            httpRequest.AllowAutoRedirect = false;
            httpRequest.Method = "HEAD";
            httpRequest.Timeout = 10000;
            httpRequest.UserAgent = "Mozilla/5.0 (Windows NT 6.1) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/41.0.2228.0 Safari/537.36";
            try
            {
                using (HttpWebResponse httpResponse = httpRequest.GetResponse() as HttpWebResponse)
                {
                    if (httpResponse != null)
                    {
                        returnStatus = httpResponse.StatusCode;
                        if (httpResponse.StatusCode == System.Net.HttpStatusCode.Found)
                        {
                            string location = httpResponse.Headers["Location"];
                            if (location != url)
                            {
                                returnStatus = (System.Net.HttpStatusCode)(1000 + (int)GetURLStatusCode(location));
                            }
                        }

                        httpResponse.Close() ;
                    }
                }

                return returnStatus;
            }
            catch(WebException ex)
            {
                using (WebResponse response = ex.Response)
                {
                    HttpWebResponse errorResponse = response as HttpWebResponse;
                    if (errorResponse == null) return System.Net.HttpStatusCode.InternalServerError;
                    return errorResponse.StatusCode;
                }
            }
            catch (Exception ex)
            {
                return System.Net.HttpStatusCode.InternalServerError;
            }

        }

        /// <summary>
        /// Checks the public fields and then the public properties of val1's runtime type, and
        /// lists each member whose values differ under object.Equals. Boxed ints 5 and 5 count as
        /// equal, and reference types without an Equals override compare by identity. A throwing
        /// property getter is listed with "error" for both values, while field access has no such
        /// guard.
        /// </summary>
        public static List<CPropVariance> DetailedCompare<T>(T val1, T val2)
        {
            List<CPropVariance> retVal = new List<CPropVariance>();
            FieldInfo[] fi = val1.GetType().GetFields();
            foreach (var f in fi)
            {
                CPropVariance prop = new CPropVariance();
                prop.Prop = f.Name;
                prop.valA = f.GetValue(val1);
                prop.valB = f.GetValue(val2);
                if (!object.Equals(prop.valA, prop.valB))
                    retVal.Add(prop);

            }
            PropertyInfo[] pi = val1.GetType().GetProperties();
            foreach (PropertyInfo p in pi)
            {
                try
                {
                    CPropVariance prop = new CPropVariance();
                    prop.Prop = p.Name;
                    prop.valA = p.GetValue(val1);
                    prop.valB = p.GetValue(val2);
                    if (!object.Equals(prop.valA, prop.valB))
                        retVal.Add(prop);
                }
                catch(Exception ex)
                {
                    CPropVariance prop = new CPropVariance();
                    prop.Prop = p.Name;
                    prop.valA = "error";
                    prop.valB = "error";
                    retVal.Add(prop);
                }


            }
            return retVal;
        }


    }

    /// <summary>
    /// One differing member from DetailedCompare: its name and the values read from the first and
    /// second object.
    /// </summary>
    public class CPropVariance
    {
        public string Prop { get; set; }
        public object valA { get; set; }
        public object valB { get; set; }
    }
}
