/*
 * Holds application configuration as a plain bag of settable values: site URLs, mail addresses and
 * an SMTP server, log and file paths, skin names and paths, a version string and two integer
 * settings. It has no logic. Whatever loads the settings assigns each property, and readers use
 * the values as assigned. There is no constructor, so any string left unassigned stays null and
 * each Int32 stays zero.
 */
using System;

namespace Welravia.Library.Entities
{
    public class CAppSettings
    {
        public String BaseURL
        {
            get;set;
        }

        public String MainSiteURL
        {
            get;
            set;
        }

        public String EmailRegistration
        {
            get;
            set;
        }

        public String LogFolder
        {
            get;
            set;
        }

        public String FilePath
        {
            get;
            set;
        }

        public String SMTPServer
        {
            get;
            set;
        }

        public String EmailIT
        {
            get;
            set;
        }

        public String AppName
        {
            get;
            set;
        }

        public String AppPhysicalPath
        {
            get;
            set;
        }

        public String EmailLogo
        {
            get;
            set;
        }

        public String EmailLogoAlternate
        {
            get;
            set;
        }

        public String EmailLogoMain
        {
            get;
            set;
        }

        public String EmailRequest
        {
            get;
            set;
        }

        public String EmailAdmin
        {
            get;
            set;
        }

        public String BCCEmail
        {
            get;
            set;
        }

        public String ContentAdmin
        {
            get;
            set;
        }

        public String EmailSupport
        {
            get;
            set;
        }

        /// <summary>
        /// This is an Int32, so an unset value reads as 0. Readers cannot tell a missing setting
        /// from an explicit zero.
        /// </summary>
        public Int32 NumDaysBeforeActivation
        {
            get;
            set;
        }

        public String SkinName
        {
            get;set;
        }

        public String SkinNamePhysical
        {
            get;
            set;
        }

        public String SkinPath
        {
            get;
            set;
        }

        public String MRSSiteURL
        {
            get;
            set;
        }

        public String Version
        {
            get;set;
        }

        /// <summary>
        /// This also defaults to 0 when not assigned, like NumDaysBeforeActivation.
        /// </summary>
        public Int32 CodeModeID
        {
            get;
            set;
        }
    }
}
