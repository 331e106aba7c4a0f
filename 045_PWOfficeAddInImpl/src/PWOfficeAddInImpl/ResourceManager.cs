/*
 * Extends the framework resource manager over a main resource set and keeps a second manager for
 * localized strings from the same assembly. SetCulture switches the thread's UI culture, which the
 * base GetString and the token lookups in GetParsedString then follow.
 */
using System;
using System.Globalization;
using System.Reflection;
using System.Resources;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;

namespace PWOfficeAddInImpl
{
    public class ResourceManager : System.Resources.ResourceManager
    {
        protected System.Resources.ResourceManager m_localizedStringsRM;
        private CultureInfo m_cultureInfo;
        private string m_cultureCode = "en";
        public ResourceManager()
        : base("PWOfficeAddInImpl.res.Resources", Assembly.GetExecutingAssembly())
        {
            m_localizedStringsRM = new System.Resources.ResourceManager("PWOfficeAddInImpl.res.LocalizedStrings", Assembly.GetExecutingAssembly());
        }
        public ResourceManager(string mainResName, string localizedStrResName, System.Reflection.Assembly assembly) :
        base(mainResName, assembly)
        {
            m_localizedStringsRM = new System.Resources.ResourceManager(localizedStrResName, assembly);
        }
        public string CultureCode 
        {
            get { return m_cultureCode; }
        
        }
        /// <summary>
        /// An invalid culture name makes the CultureInfo constructor throw before any field
        /// changes, so the failure is only logged.
        /// </summary>
        public void SetCulture(string cultureCode)
        {
            try
            {
                m_cultureInfo = new CultureInfo(cultureCode);
                Thread.CurrentThread.CurrentUICulture = m_cultureInfo;                
                m_cultureCode = cultureCode.ToLower();
            }
            catch (Exception e)
            {
                ScopesLogger.WriteWarnException(e, "ResourceManager.SetCulture, failed to set current culture");
            }
            
        }
        public virtual string GetParsedString(string name)
        {
            string sourceString = GetString(name);

            string parsedString = "";
            int pos = 0;
            // Each non-greedy %...% token is replaced by the localized string of the same name, so
            // "Save %Doc% now" with Doc mapped to "file" gives "Save file now". A token with a
            // missing or empty string is kept with its percent signs.
            foreach (Match match in Regex.Matches(sourceString, "%.+?%"))
            {
                parsedString += sourceString.Substring(pos, match.Index - pos);

                string substitute = match.Value.Substring(1, match.Length - 2);
                string res = m_localizedStringsRM.GetString(substitute);
                if (null == res || 0 == res.Length)
                    res = match.Value;
                
                parsedString += res;

                // pos marks the end of the last match, so the literal text between tokens and
                // after the last one is copied unchanged.
                pos = match.Index + match.Length;
            }
            parsedString += sourceString.Substring(pos, sourceString.Length - pos);

            return parsedString;
        }
        public virtual string GetLocalizedString(string resourceName)
        {
            // Before a successful SetCulture, the lookup falls back to the thread's current UI
            // culture.
            if (null == m_cultureInfo)
                return m_localizedStringsRM.GetString(resourceName);

            return m_localizedStringsRM.GetString(resourceName,m_cultureInfo);
        }
    }
}
