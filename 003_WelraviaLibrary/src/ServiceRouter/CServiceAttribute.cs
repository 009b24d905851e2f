/*
 * Declares the access levels, error kinds and module-permission lookup used for service routing,
 * and the attribute that tags classes, methods and parameters with an access level, module ID,
 * modify flag and default value.
 */
using System;
using Welravia.Library.Entities;

namespace Welravia.Library.ServiceRouter
{
    public enum CServiceAccessLevel
    {
        Deny,
        Allow,
        AllowFullAccess,
        AllowBasedOnModulePermission,
        AllowFullAccessBasedOnModule,
        AllowAnonymous
    }

    public enum enCEServiceErrorType
    {
        None,
        NotImplemented,
        Unknown
    }

    /// <summary>
    /// Handed in by the router's caller through CServiceProps.
    /// </summary>
    public interface IPermissionProvider
    {
        CECommonPermissionBase ModulePermission(CEntityBase user, Int32 moduleID);
    }

    /// <summary>
    /// Marks what CGenericServiceRouter may call. An attribute that names no level denies.
    /// </summary>
    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Method | AttributeTargets.Parameter)]
    public class CServiceAttribute : Attribute
    {
        /// <summary>
        /// Every argument is optional, so a bare [CService] gets Deny, module 0, canModify false
        /// and no default value.
        /// </summary>
        public CServiceAttribute(CServiceAccessLevel accessLevel = CServiceAccessLevel.Deny, Int32 moduleID = 0, Boolean canModify = false, object defaultValue = null)
        {
            AccessLevel = accessLevel;
            ModuleID = moduleID;
            CanModify = canModify;
            DefaultValue = defaultValue;
        }

        public CServiceAccessLevel AccessLevel { get; private set; }

        public Int32 ModuleID { get; private set; }

        /// <summary>
        /// CanModify is nullable, but the constructor always sets it from a non-null bool, so it
        /// reads false unless the attribute passes true.
        /// </summary>
        public Boolean? CanModify { get; private set; }

        public object DefaultValue { get; private set; }
    }
}
