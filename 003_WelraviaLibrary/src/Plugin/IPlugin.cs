/*
 * Defines the contract between a plugin and its host: both report a description, unique ID and
 * version, and a plugin decides through SupportsPluginHost whether a given host suits it.
 */
using System;

namespace Welravia.Library.Plugin
{
    public enum enPluginHostType
    {
        CampusWeb
    }

    public interface IPluginHost
    {
        String GetDescription();
        String GetUniqueID();
        String GetVersion();
        enPluginHostType HostType();
    }

    public interface IPlugin
    {
        String GetDescription();
        String GetName();
        String GetUniqueID();
        String GetVersion();
        Boolean SupportsPluginHost(IPluginHost host);
        String Settings { get; set; }
    }
}
