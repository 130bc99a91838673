using System;
using System.Security.Principal;

namespace CTCSUtils
{
    /// <summary>
    /// Local names of well-known accounts, which differ by system language, found by translating
    /// their well-known SIDs.
    /// </summary>
    public static class AcctHelper
    {
        /// <summary>
        /// The administrators group: sDomain gets its domain part (BUILTIN), sGroup its name.
        /// </summary>
        public static bool GetAdminsGrpName(ref string sDomain, ref string sGroup, ref string sErrors)
        {
            string sName = string.Empty;
            if (!Translate(WellKnownSidType.BuiltinAdministratorsSid, ref sName, ref sErrors)) return false;
            int iSep = sName.IndexOf('\\');
            sDomain = iSep < 0 ? string.Empty : sName.Substring(0, iSep);
            sGroup = sName.Substring(iSep + 1);
            return true;
        }

        /// <summary>
        /// "network service", "local service" or "local system" as DOMAIN\name.
        /// </summary>
        public static bool GetBuiltInUserName(string sAccount, ref string sName, ref string sErrors)
        {
            switch ((sAccount ?? string.Empty).Trim().ToLowerInvariant())
            {
                case "network service": return Translate(WellKnownSidType.NetworkServiceSid, ref sName, ref sErrors);
                case "local service": return Translate(WellKnownSidType.LocalServiceSid, ref sName, ref sErrors);
                case "local system": return Translate(WellKnownSidType.LocalSystemSid, ref sName, ref sErrors);
            }
            sErrors = "Unknown built-in account: " + sAccount;
            return false;
        }

        private static bool Translate(WellKnownSidType eSid, ref string sName, ref string sErrors)
        {
            try
            {
                sName = new SecurityIdentifier(eSid, null).Translate(typeof(NTAccount)).Value;
                return true;
            }
            catch (Exception ex)
            {
                sErrors = "Error translating " + eSid + " to an account name; " + ex.Message;
                return false;
            }
        }
    }
}
