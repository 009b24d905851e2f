/*
 * Routes a call, named by assembly, namespace, class and method strings, to a public method on a
 * singleton found by reflection, with arguments given as JSON. CallGenericMethod drives the path.
 * ResolveObject finds or builds the cached class entry and applies the class-level access and
 * module checks. The method is then chosen by name and argument count. HasAccessToMethod applies
 * method-level and per-caller checks. Finally, InvokeMethod fills parameters from the caller
 * context, the JSON or cached defaults. The class cache, the per-method caches and the short-name
 * aliases live on the singleton, so they persist across calls.
 */
using Welravia.Library.Entities;
using Welravia.Library.Events;
using Welravia.Library.Utils;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;

namespace Welravia.Library.ServiceRouter
{
    /// <summary>
    /// Caller context passed with each call. InvokeMethod copies AuthUser, AuthUserID and
    /// AppSettings into parameters with those names. Module-based checks cast AuthUser to
    /// CEntityBase and pass it to PermissionProvider, so both must be usable whenever such checks
    /// run.
    /// </summary>
    public class CServiceProps
    {
        /// <summary>
        /// HasAccessToMethod treats a value of zero or less as an anonymous visitor.
        /// </summary>
        public Int32 AuthUserID;
        public object AuthUser;
        public object AppSettings;
        public IPermissionProvider PermissionProvider;
    }

    /// <summary>
    /// Outcome of a routed call. On success, Data holds the return value, or its JSON text when
    /// IsSerialized is true. On failure, ErrorType and ErrorMessage describe the problem.
    /// </summary>
    public class CServiceResult
    {
        #region Properties
        public String ErrorMessage
        {
            get;set;
        }

        /// <summary>
        /// Only two of the exception handlers set this, to the exception's full text.
        /// </summary>
        public String ErrorMessageFull
        {
            get;
            set;
        }

        public Object Data
        {
            get;set;
        }

        public Boolean IsSerialized
        {
            get;
            set;
        }

        public enCEServiceErrorType ErrorType
        {
            get;set;
        }
        #endregion Properties

        #region Constructor
        public CServiceResult()
        {
            IsSerialized = false;
            ErrorMessage = null;
            Data = null;
            ErrorType = enCEServiceErrorType.None;
        }
        #endregion Constructor
    }

    /// <summary>
    /// With AllowFullAccess, authenticated callers may reach any public method of this router that
    /// has no CService attribute of its own, such as TestHello. Methods marked Deny are refused.
    /// Anonymous callers reach none, because no method here is marked AllowAnonymous.
    /// </summary>
    [CService(CServiceAccessLevel.AllowFullAccess)]
    public class CGenericServiceRouter
    {
        #region Internal Variables
        /// <summary>
        /// A per-class entry that ResolveObject builds once. It holds the singleton instance, which
        /// stays null when the class grants no access, the class-level flags taken from its
        /// CService attribute, and the per-method caches.
        /// </summary>
        private class CObjectCache
        {
            #region Public Variables
            public object Object;
            public Boolean UserBasedAccess;
            public Boolean AllowAccess;
            public Boolean AllowAccessToAllMethods;
            public Int32 ModuleID;
            public Boolean CanModify;

            /// <summary>
            /// Keyed by MethodInfo.ToString(). HasAccessToMethod and GetMethodDefaultParam share
            /// this dictionary, and either may create an entry.
            /// </summary>
            public Dictionary<String, CMethodCache> Methods = new Dictionary<String, CMethodCache>();
            #endregion Public Variables

            #region Constructor
            public CObjectCache()
            {
                Object = null;
                AllowAccess = false;
                AllowAccessToAllMethods = false;
                UserBasedAccess = false;
                ModuleID = 0;
                CanModify = false;
            }
            #endregion Constructor
        }

        /// <summary>
        /// The nullable flags distinguish "not yet read" (null) from a cached decision. An entry
        /// created by GetMethodDefaultParam leaves AllowAccess null, so HasAccessToMethod still
        /// reads the attribute.
        /// </summary>
        private class CMethodCache
        {
            #region Public Variables

            public Boolean? AllowAccess;
            public Boolean? UserBasedAccess;

            //If true then any can use it.
            public Boolean? AllowAnonymousAccess;

            public Int32 ModuleID;
            public Boolean CanModify;

            /// <summary>
            /// Maps a parameter name to its default value. A null is cached too when the parameter
            /// has no default.
            /// </summary>
            public Dictionary<String, object> Defaults = new Dictionary<string, object>();

            #endregion Public Variables

            #region Constructor

            public CMethodCache()
            {
            }

            #endregion Constructor
        }

        /// <summary>
        /// The key is namespace + "_" + class and leaves out the assembly. Two classes with the
        /// same namespace and name in different assemblies would therefore share one entry.
        /// </summary>
        private Dictionary<String, CObjectCache> _cache = new Dictionary<string, CObjectCache>();

        private class CShortNameCache
        {
            #region Public Variables

            public String Assembly;
            public String Namespace;
            public String Class;

            #endregion Public Variables

            #region Constructor

            public CShortNameCache()
            {

            }


            #endregion Constructor
        }
        /// <summary>
        /// Maps an alias to an assembly, namespace and class. ResolveObject uses an alias only when
        /// the caller passes no assembly.
        /// </summary>
        private Dictionary<String, CShortNameCache> _shortNames = new Dictionary<string, CShortNameCache>();
        #endregion Internal Variables

        #region Service Methods

        /// <summary>
        /// Turns exceptions raised while resolving, selecting, checking or invoking into ErrorType
        /// and ErrorMessage on the result instead of letting them propagate. A class or method that
        /// is refused or cannot be found is reported as NotImplemented.
        /// </summary>
        [CService(accessLevel: CServiceAccessLevel.Deny)]
        public CServiceResult CallGenericMethod(CServiceProps InternalProps, string Assembly, string Namespace, string  Class, string Method, string Params)
        {
            CServiceResult res = new CServiceResult();
            try
            {
                CObjectCache objDef = ResolveObject(InternalProps, Assembly, Namespace, Class);

                if (objDef.AllowAccess)
                {
                    //Convert the parameters from json to a json params object.
                    if (Params == null)
                        Params = "{}";
                    // Params must be a JSON object; a JSON array or invalid text throws and is
                    // reported as Unknown. A null Params was replaced by "{}" just above, so the
                    // method then gets only context values and defaults.
                    Newtonsoft.Json.Linq.JObject jsonParams = Newtonsoft.Json.Linq.JObject.Parse(Params);

                    //Find our method info
                    var mi = (from p in objDef.Object.GetType().GetMethods() where p.Name == Method select p);
                    System.Reflection.MethodInfo realMethod = null;

                    // A method name with exactly one match is used whatever the argument count;
                    // missing arguments come from defaults. With overloads, the first one in
                    // reflection order whose parameter count equals the number of JSON properties
                    // wins. Example: for Foo(a) and Foo(a, b), the Params {"a":1} picks Foo(a).
                    // Context parameters such as AuthUser count on the method side but not in the
                    // JSON.
                    if (mi.Count() == 1) //If only one method found then use that method.
                        realMethod = mi.First();
                    else if (mi.Count() > 0) //If more than 1 methods found then find the right matching method.
                    {
                        foreach (System.Reflection.MethodInfo pMethod in mi)
                        {
                            if (pMethod.GetParameters().Count() == jsonParams.Count)
                            {
                                realMethod = pMethod;
                                break;
                            }
                        }
                    }

                    // No overload matched the JSON property count.
                    if (realMethod == null)
                    {
                        res.ErrorType = enCEServiceErrorType.NotImplemented;
                        res.ErrorMessage = "Method not implemented";
                        return res;
                    }

                    if (HasAccessToMethod(InternalProps, realMethod, objDef))
                    {
                        res.Data = InvokeMethod(InternalProps, realMethod, objDef.Object, jsonParams, objDef);

                        //If the object returned from the router is a object we serialize that is an object we need to serialize.
                        if (res.Data != null && !res.Data.GetType().IsPrimitive && !(res.Data is string))
                        {
                            // Non-primitive, non-string results are returned as JSON text. An
                            // Int32 or a string passes through unchanged, while a DateTime, a
                            // decimal or a list becomes a JSON string.
                            res.IsSerialized = true;
                            res.Data = Newtonsoft.Json.JsonConvert.SerializeObject(res.Data);
                        }
                    }
                    else
                    {
                        res.ErrorType = enCEServiceErrorType.NotImplemented;
                        res.ErrorMessage = "Method not implemented or access not specified (2).";
                        return res;
                    }
                }
                else
                {
                    // The class has no usable CService attribute, or its level grants no access.
                    res.ErrorType = enCEServiceErrorType.NotImplemented;
                    res.ErrorMessage = "Method not implemented or access not specified (1).";
                    return res;
                }
            }
            catch (NotImplementedException ex)
            {
                res.ErrorMessage = ex.Message;
                res.ErrorType = enCEServiceErrorType.NotImplemented;
            }
            catch (System.Reflection.TargetInvocationException ex1)
            {
                // MethodInfo.Invoke wraps exceptions thrown by the target method, so the inner
                // exception carries the real message.
                res.ErrorMessage = ex1.InnerException.Message;
                res.ErrorType = enCEServiceErrorType.Unknown;
                res.ErrorMessageFull = ex1.InnerException.ToString();
            }
            catch (Exception ex)
            {
                res.ErrorMessage = ex.Message;
                res.ErrorType = enCEServiceErrorType.Unknown;
                res.ErrorMessageFull = ex.ToString();
            }
            return res;
        }
        #endregion Service Method
        #region Singleton
        /// <summary>
        /// The singleton is created lazily on first access and then shared, so its caches and
        /// aliases serve every caller.
        /// </summary>
        public static CGenericServiceRouter Instance
        {
            get
            {
                if (_instance == null)
                    _instance = new CGenericServiceRouter();
                return _instance;
            }
        }
        private static CGenericServiceRouter _instance;

        #endregion Singleton
        #region Internal Methods

        /// <summary>
        /// This method has no CService attribute, so it is callable by authenticated users only
        /// because the class grants full access. The same holds for TestHelloOneParam.
        /// </summary>
        public string TestHello()
        {
            return "Test message.";
        }

        public string TestHelloOneParam(string Param1)
        {
            return "Test message " + Param1 + ".";
        }

        /// <summary>
        /// Example: Params "{}" gives Param1 "default" and Param2 3, so the result is "Test message
        /// default 3.". Params {"Param2":5} gives "Test message default 5.". The Allow level admits
        /// only authenticated callers.
        /// </summary>
        [CService(accessLevel: CServiceAccessLevel.Allow)]
        public string TestHelloTwoParam([CService(defaultValue: "default")] string Param1, [CService(defaultValue: 3)] Int32 Param2)
        {
            return "Test message " + Param1 + " " + Param2.ToString() + ".";
        }

        /// <summary>
        /// Marked Deny, so a routed call is refused, and a direct call is the way to register an
        /// alias. The first registration of an alias wins; later ones with the same alias are
        /// ignored.
        /// </summary>
        [CService(accessLevel: CServiceAccessLevel.Deny)]
        public void AddShortHand(String ShortHandClassName, String Assembly, String Namespace, String Class)
        {
            //Create cache
            var nameDef = new CShortNameCache { Assembly = Assembly, Namespace = Namespace, Class = Class };
            if (!_shortNames.ContainsKey(ShortHandClassName))
            {
                _shortNames.Add(ShortHandClassName, nameDef);
            }
        }

        #endregion Internal Methods

        #region Functions

        /// <summary>
        /// Invokes the specified method on the object with the provided params.
        /// </summary>
        private object InvokeMethod(CServiceProps InternalProps, System.Reflection.MethodInfo Method, object Obj, Newtonsoft.Json.Linq.JObject JSONParams, CObjectCache ObjectCache)
        {
            // Parameters are matched by name, not by position. Reserved names take caller context,
            // other names take the JSON property of the same name converted to the parameter type,
            // and otherwise the cached default is used. JSON properties with no matching parameter
            // are ignored.
            object[] parms = new object[Method.GetParameters().Length];

            Boolean foundUserIfSet = false;

            for (int i = 0; i < Method.GetParameters().Length; i++)
            {
                var pi = Method.GetParameters()[i];

                // A User parameter placed before AuthUser receives the user, and AuthUser still
                // does too. If AuthUser is filled first, a later User parameter is treated as an
                // ordinary JSON parameter.
                if (pi.Name == "AuthUser")
                {
                    parms[i] = InternalProps.AuthUser;
                    foundUserIfSet = true;
                }
                else if (pi.Name == "User" && !foundUserIfSet)
                {
                    parms[i] = InternalProps.AuthUser;
                    foundUserIfSet = true;
                }
                else if (pi.Name == "AuthUserID")
                {
                    parms[i] = InternalProps.AuthUserID;
                }
                else if (pi.Name == "AppSettings")
                {
                    parms[i] = InternalProps.AppSettings;
                }
                else
                {
                    // TryGetValue matches the name exactly. If ToObject cannot convert the value,
                    // the exception is reported as Unknown by CallGenericMethod.
                    Newtonsoft.Json.Linq.JToken val;
                    if (JSONParams.TryGetValue(pi.Name, out val))
                        parms[i] = val.ToObject(pi.ParameterType);
                    else
                        parms[i] = GetMethodDefaultParam(Method, pi, ObjectCache);
                }
            }
            // Obj is non-null here, because CallGenericMethod only gets this far for entries with
            // AllowAccess set, and ResolveObject loads the instance for those.
            return Method.Invoke(Obj, parms);
        }

        /// <summary>
        /// Resolves the object and creates cache definition.
        /// </summary>
        private CObjectCache ResolveObject(CServiceProps InternalProps, String AssemblyName, String NamespaceName, String ClassName)
        {
            CObjectCache res = null;

            var classNameChosen = new CShortNameCache { Assembly = AssemblyName, Namespace = NamespaceName, Class = ClassName };
            // Example: after AddShortHand("X", asm, ns, cls), a call with Class "X" and a null
            // Assembly resolves to ns.cls in asm.
            if (ClassName != null && AssemblyName == null && _shortNames.ContainsKey(ClassName))
            {
                classNameChosen = _shortNames[ClassName];
            }

            //First check the cache to see if we can just simply use the default the object.
            String key = classNameChosen.Namespace + "_" + classNameChosen.Class;
            // Example: namespace "A.B" and class "C" give the key "A.B_C". Cached entries, denied
            // ones included, are reused without reading the attributes again.
            if (!_cache.ContainsKey(key))
            {

                //When the object not found in cache.
                res = new CObjectCache();

                // Builds a name such as "A.B.C, Asm", dropping a part whose string is empty. A
                // null namespace or assembly throws here. Type.GetType returns null for an unknown
                // type, and the next line then throws; either way the call is reported as Unknown.
                Type type = Type.GetType(((classNameChosen.Namespace.Length == 0 ? "" : classNameChosen.Namespace + ".")) + classNameChosen.Class + (classNameChosen.Assembly.Length == 0 ? "" : ", " + classNameChosen.Assembly));
                object[] attrs = type.GetCustomAttributes(typeof(CServiceAttribute), true);
                // Exactly one CService attribute is required. Without it the class stays denied
                // and no instance is loaded.
                if (attrs.Length == 1)
                {
                    //Handle the class wide service attribute
                    CServiceAttribute csAttr = (CServiceAttribute)attrs[0];
                    // Allow admits only methods whose own attribute grants access. AllowFullAccess
                    // also admits methods with no attribute, as HasAccessToMethod shows.
                    if(csAttr.AccessLevel == CServiceAccessLevel.Allow
                           || csAttr.AccessLevel == CServiceAccessLevel.AllowFullAccess)
                    {
                        res.AllowAccess = true;

                        if(csAttr.AccessLevel == CServiceAccessLevel.AllowFullAccess)
                        {
                            res.AllowAccessToAllMethods = true;
                        }
                    }
                    else if(csAttr.AccessLevel == CServiceAccessLevel.AllowBasedOnModulePermission ||
                            csAttr.AccessLevel == CServiceAccessLevel.AllowFullAccessBasedOnModule)
                    {
                        // The module-based levels also set AllowAccess. The caller's module
                        // permission is then checked on every call further down.
                        res.UserBasedAccess = true;
                        res.ModuleID = csAttr.ModuleID;

                        res.AllowAccess = true;

                        if (csAttr.AccessLevel == CServiceAccessLevel.AllowFullAccessBasedOnModule)
                        {
                            res.AllowAccessToAllMethods = true;
                        }
                    }

                    //Allow to set a value that can modify access
                    if (csAttr.CanModify != null)
                    {
                        // CanModify raises the module permission required from CanView to CanEdit.
                        if (csAttr.CanModify == true)
                        {
                            res.CanModify = true;
                        }
                    }
                }

                //Only if we have access to call the service methods should we load the instance.
                if (res.AllowAccess || res.UserBasedAccess)
                {
                    //Now we need to get our instance to invoke.
                    var prop = type.GetProperty("Instance", System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.Public);
                    // The instance comes from a public static Instance property, or else from a
                    // public method named Instance called with no arguments. If neither exists,
                    // the exception is thrown before the entry is cached, so the lookup repeats on
                    // the next call.
                    if (prop == null)
                    {
                        var instanceMethod = type.GetMethod("Instance");
                        if (instanceMethod == null)
                        {
                            throw new NotImplementedException("Instance property not implemented by the object.");
                        }
                        res.Object = instanceMethod.Invoke(null, new object[] { });
                    }
                    else
                    {
                        res.Object = prop.GetValue(null, new object[] { });
                    }
                }

                //Add the cached object, regardless of whether we should use it.
                _cache.Add(key, res);
            }
            else
            {
                //The object is found in the cache.
                res = _cache[key];
            }

            // This runs on every call, cached or not, because it depends on the caller. A ModuleID
            // of zero denies everyone. A denial is thrown as NotImplementedException, which
            // CallGenericMethod reports as NotImplemented.
            if (res.UserBasedAccess)
            {
                Boolean allowed = false;
                if (res.ModuleID > 0)
                {
                    if (res.CanModify)
                    {
                        // Edit permission is required when CanModify is set; otherwise view
                        // permission is enough.
                        if (InternalProps.PermissionProvider.ModulePermission((CEntityBase)InternalProps.AuthUser, res.ModuleID).CanEdit)
                            allowed = true;
                    }
                    else
                    {
                        if (InternalProps.PermissionProvider.ModulePermission((CEntityBase)InternalProps.AuthUser, res.ModuleID).CanView)
                            allowed = true;
                    }
                }

                if (!allowed)
                {
                    throw new NotImplementedException("Instance property not implemented by the object.");
                }
            }

            return res;
        }

        /// <summary>
        /// The method's own attribute decision is cached, but the per-caller checks run on every
        /// call. For a method with no attribute nothing is cached, so the lookup repeats each time.
        /// Authenticated callers need class access plus either the module permission, the method's
        /// own grant, or, when the method has no attribute, the class's full access. Anonymous
        /// callers pass only AllowAnonymous methods.
        /// </summary>
        private Boolean HasAccessToMethod(CServiceProps InternalProps, System.Reflection.MethodInfo Method, CObjectCache ObjectCache)
        {
            Boolean? access = null;
            //Overloads differ in access, so the cache is kept per signature.
            String methodKey = Method.ToString();

            if (ObjectCache.Methods.ContainsKey(methodKey))
            {
                access = ObjectCache.Methods[methodKey].AllowAccess;
            }

            if (access == null)
            {
                //If it isnt already cached then buld the cache
                object[] attrs = Method.GetCustomAttributes(typeof(CServiceAttribute), true);
                // Exactly one attribute is required. With none, access stays null and the
                // class-wide rule decides below.
                if (attrs.Length == 1)
                {
                    //Handle the class wide service attribute
                    CServiceAttribute csAttr = (CServiceAttribute)attrs[0];

                    //Create cache on method & store allowed access for the method
                    if (!ObjectCache.Methods.ContainsKey(methodKey))
                        ObjectCache.Methods.Add(methodKey, new CMethodCache());

                    if (csAttr.AccessLevel == CServiceAccessLevel.Allow)
                    {
                        access = true;

                        ObjectCache.Methods[methodKey].UserBasedAccess = false;
                        ObjectCache.Methods[methodKey].AllowAnonymousAccess = false;
                    }
                    else if (csAttr.AccessLevel == CServiceAccessLevel.AllowAnonymous)
                    {
                        access = true;
                        ObjectCache.Methods[methodKey].AllowAnonymousAccess = true;
                    }
                    else if (csAttr.AccessLevel == CServiceAccessLevel.Deny)
                    {
                        access = false;

                        ObjectCache.Methods[methodKey].UserBasedAccess = false;
                        ObjectCache.Methods[methodKey].AllowAnonymousAccess = false;
                    }
                    else
                    {
                        // Any other level here, AllowFullAccess and AllowBasedOnModulePermission
                        // included, leaves access false. A module-based method can then pass only
                        // through the user-based branch below.
                        access = false;
                        ObjectCache.Methods[methodKey].AllowAnonymousAccess = false;
                    }

                    //Allow to set a value that can modify access
                    if (csAttr.CanModify != null)
                    {
                        if (csAttr.CanModify == true)
                        {
                            ObjectCache.Methods[methodKey].CanModify = true;
                        }
                    }

                    // These values are reset after the branches. Only AllowBasedOnModulePermission
                    // turns user-based checking back on; AllowFullAccessBasedOnModule on a method
                    // does not.
                    ObjectCache.Methods[methodKey].UserBasedAccess = false;
                    ObjectCache.Methods[methodKey].AllowAccess = access;
                    if (csAttr.AccessLevel == CServiceAccessLevel.AllowBasedOnModulePermission)
                    {
                        ObjectCache.Methods[methodKey].ModuleID = csAttr.ModuleID;
                        ObjectCache.Methods[methodKey].UserBasedAccess = true;
                    }
                }
            }

            //Check if user based access.
            Boolean allowed = false;

            // An AuthUserID of zero or less is treated as an anonymous visitor.
            if (InternalProps.AuthUserID > 0)
            {
                if (ObjectCache.Methods.ContainsKey(methodKey) && ObjectCache.Methods[methodKey].UserBasedAccess != null && ObjectCache.Methods[methodKey].UserBasedAccess.Value == true)
                {
                    Boolean allowedPermission = false;

                    // A module-based method with a ModuleID of zero is denied to everyone.
                    if (ObjectCache.Methods[methodKey].ModuleID > 0)
                    {
                        if (ObjectCache.Methods[methodKey].CanModify)
                        {
                            if (InternalProps.PermissionProvider.ModulePermission(
                                     (CEntityBase)InternalProps.AuthUser, ObjectCache.Methods[methodKey].ModuleID).CanEdit)
                                allowedPermission = true;
                        }
                        else
                        {
                            if (InternalProps.PermissionProvider.ModulePermission(
                                    (CEntityBase)InternalProps.AuthUser, ObjectCache.Methods[methodKey].ModuleID).CanView)
                                allowedPermission = true;
                        }
                    }

                    // ResolveObject sets AllowAccess whenever it sets AllowAccessToAllMethods, so
                    // this reduces to class AllowAccess together with the module permission.
                    allowed = (ObjectCache.AllowAccessToAllMethods && allowedPermission) || (ObjectCache.AllowAccess && allowedPermission);
                }
                else if (access != null)
                {
                    // By the same reasoning, this reduces to class AllowAccess together with the
                    // method's own grant. An AllowAnonymous method is therefore open to
                    // authenticated callers only if the class allows it.
                    allowed = ((ObjectCache.AllowAccessToAllMethods && access.Value == true) || (ObjectCache.AllowAccess && access.Value == true));
                }
                else
                {
                    // Reached only for a method without a CService attribute. It is allowed only
                    // when the class grants full access.
                    allowed = ObjectCache.AllowAccessToAllMethods;
                }
            }
            else
            {
                // Visitor, not authenicated user.

                if (ObjectCache.Methods.ContainsKey(methodKey) && ObjectCache.Methods[methodKey].AllowAnonymousAccess != null && ObjectCache.Methods[methodKey].AllowAnonymousAccess == true)
                {
                    // Anonymous access depends only on the method's AllowAnonymous level. The
                    // class check in ResolveObject has still been applied before this point.
                    allowed = true;
                }
            }

            return allowed;
        }

        /// <summary>
        /// Gets the default value for the specified param.
        /// </summary>
        private object GetMethodDefaultParam(System.Reflection.MethodInfo Method, System.Reflection.ParameterInfo Param, CObjectCache ObjectCache)
        {
            // Reads the method's Defaults cache first, then the parameter's CService DefaultValue.
            // The result, null included, is cached, so each parameter's attribute is read once.
            // Example: Param2 of TestHelloTwoParam yields 3, cached under "Param2".
            object res = null;
            String methodKey = Method.ToString();

            //Check if we already hvae a cached value.
            if (ObjectCache.Methods.ContainsKey(methodKey) && ObjectCache.Methods[methodKey].Defaults.ContainsKey(Param.Name))
            {
                res = ObjectCache.Methods[methodKey].Defaults[Param.Name];
                return res;
            }
            //We dont in cache check object
            object[] attrs = Param.GetCustomAttributes(typeof(CServiceAttribute), true);
            if (attrs.Length == 1)
            {
                //Handle the class wide service attribute
                CServiceAttribute csAttr = (CServiceAttribute)attrs[0];

                // A null DefaultValue counts the same as having no default.
                if (csAttr.DefaultValue != null)
                {
                    res = csAttr.DefaultValue;
                }
            }

            //Store our cached item.
            if (!ObjectCache.Methods.ContainsKey(methodKey))
            {
                // For a method with no CService attribute, HasAccessToMethod creates no entry, so
                // one is made here. Its AllowAccess stays null, which leaves later access checks
                // unchanged.
                ObjectCache.Methods.Add(methodKey, new CMethodCache());
            }

            if (!ObjectCache.Methods[methodKey].Defaults.ContainsKey(Param.Name))
            {
                ObjectCache.Methods[methodKey].Defaults[Param.Name] = res;
            }
            return res;
        }
        #endregion Functions
    }
}
