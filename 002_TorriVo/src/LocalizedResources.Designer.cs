using System;
using System.CodeDom.Compiler;
using System.ComponentModel;
using System.Diagnostics;
using System.Globalization;
using System.Resources;

namespace TorriVo
{
    /// <summary>Localized resources</summary>
    [GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [DebuggerNonUserCodeAttribute()]
    internal class LocalizedResources
    {
        private static ResourceManager resourceMan;

        private static CultureInfo resourceCulture;

        internal LocalizedResources()
        {
        }

        [EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        internal static ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                {
                    resourceMan = new ResourceManager("TorriVo.LocalizedResources", typeof(LocalizedResources).Assembly);
                }
                return resourceMan;
            }
        }

        [EditorBrowsableAttribute(EditorBrowsableState.Advanced)]
        internal static CultureInfo Culture
        {
            get { return resourceCulture; }
            set { resourceCulture = value; }
        }

        /// <summary>Looks up a localized string similar to Send Report</summary>
        internal static string txtBtnSendReport
        {
            get { return ResourceManager.GetString("txtBtnSendReport", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to The bug report could not be sent. Please try again later.</summary>
        internal static string txtErrorBugReportCouldNotBeSent
        {
            get { return ResourceManager.GetString("txtErrorBugReportCouldNotBeSent", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to Unable to create the crash log folder:</summary>
        internal static string txtErrorMsgUnableToCreateCrashLogFile
        {
            get { return ResourceManager.GetString("txtErrorMsgUnableToCreateCrashLogFile", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to The error report could not be created.</summary>
        internal static string txtErrorReportCouldNotBeCreatedMsg
        {
            get { return ResourceManager.GetString("txtErrorReportCouldNotBeCreatedMsg", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to The bug report was sent successfully. Thank you!</summary>
        internal static string txtMsgBugReportSentSuccessfully
        {
            get { return ResourceManager.GetString("txtMsgBugReportSentSuccessfully", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to {0} ran into an unexpected error, but a newer version is available that may fix it.</summary>
        internal static string txtMsgUnexpectedErrorButNewerVersionAvailable
        {
            get { return ResourceManager.GetString("txtMsgUnexpectedErrorButNewerVersionAvailable", resourceCulture); }
        }

        /// <summary>Looks up a localized string similar to Sending...</summary>
        internal static string txtSending
        {
            get { return ResourceManager.GetString("txtSending", resourceCulture); }
        }
    }
}
