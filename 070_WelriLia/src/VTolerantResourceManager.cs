/*
 * Provides a ResourceManager that looks strings up first in a satellite assembly for a chosen
 * culture, loaded directly from disk, and falls back to the resources it was built on. SetCulture
 * sets the culture used by later lookups and also switches the thread's UI culture.
 * LocalizedStringRM loads the satellite lazily and caches it per culture. GetParsedString expands
 * %name% tokens, and LocalizeControls rewrites the Text of a WinForms control tree.
 */
using System;
using System.Text;
using System.Resources;
using System.Reflection;
using System.Globalization;
using System.Windows.Forms;
using System.IO;
using System.Text.RegularExpressions;
using System.Threading;
using System.Diagnostics;

namespace WelriLia
{
	public class VTolerantResourceManager : System.Resources.ResourceManager
	{
		#region Member Vars
		Assembly                _assembly;
		CultureInfo             _cultureInfo;
		/// <summary>
		/// Records the culture _localizedStringsRM was built for. CultureInfo does not overload !=,
		/// so each new instance from SetCulture forces a reload, even for the same code.
		/// </summary>
		CultureInfo             _loadedCultureInfo;
		string                  _localizedStrResName;
		ResourceManager         _localizedStringsRM;
		#endregion
        protected ResourceManager LocalizedStringRM
        {
            get
            {
                if (_localizedStringsRM == null || _cultureInfo != _loadedCultureInfo)
                {
                    // Cleared first, so a missing or failed satellite yields null and callers fall
                    // back to the base resources. A miss leaves _loadedCultureInfo unchanged, so
                    // every later access tries again.
                    _localizedStringsRM = null;
                    try
                    {
                        var location = Path.GetDirectoryName(new Uri(_assembly.GetName().CodeBase).LocalPath);
                        var name = _assembly.GetName().Name;
                        string fullName;
                        // For culture "fr-FR" and assembly "WelriLia", this builds <assembly
                        // folder>\fr-FR\WelriLia.resources.dll.
                        fullName = Path.Combine(location, _cultureInfo.Name, name + ".resources.dll");
                        var uri = new Uri(fullName);
                        fullName = uri.LocalPath;
                        var fileInfo = new FileInfo(fullName);
                        if (fileInfo.Exists)
                        {
                            Assembly satelliteAsm;
                            satelliteAsm = Assembly.LoadFrom(fullName);
                            var list = satelliteAsm.GetManifestResourceNames();
                            foreach (string manifestName in list)
                            {
                                // Only a manifest named exactly
                                // "<localizedStrResName>.<culture>.resources" matches, ignoring
                                // case.
                                if (string.Compare(manifestName, string.Format("{0}.{1}.resources", _localizedStrResName, _cultureInfo.Name), StringComparison.InvariantCultureIgnoreCase) == 0)
                                {
                                    // Trims the trailing ".resources", because ResourceManager
                                    // takes the base name without that suffix.
                                    var resName = manifestName.Substring(0, manifestName.LastIndexOf(".resources", StringComparison.InvariantCultureIgnoreCase));
                                    _localizedStringsRM = new ResourceManager(resName, satelliteAsm);
                                    _loadedCultureInfo = _cultureInfo;
                                    break;
                                }
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        // Every exception is only traced and the getter returns null. This
                        // includes the null reference hit when SetCulture was never called.
                        Trace.WriteLine(e.Message);
                        Trace.WriteLine(string.Format(CultureInfo.InvariantCulture, "Failed loading culture {0}", _cultureInfo == null ? "--" : _cultureInfo.EnglishName));
                    }
                }
                return _localizedStringsRM;
            }
        }
        #region Constructors
        public VTolerantResourceManager(string mainResName, string localizedStrResName, Assembly assembly)
            : base(localizedStrResName, assembly)
        {
            this._assembly = assembly;
            this._localizedStrResName = localizedStrResName;
        }
        #endregion

        #region Member Functions
        public void SetCulture(string cultureCode)
        {
            try
            {

                // An invalid code throws and is ignored, so the previous culture and UI culture
                // stay in place.
                _cultureInfo = new CultureInfo(cultureCode);
                Thread.CurrentThread.CurrentUICulture = this._cultureInfo;
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Uses the thread's current UI culture. With "Hello %App%!" and App mapped to "Lia", the
        /// result is "Hello Lia!". An unknown or empty token stays as written, including its
        /// percent signs.
        /// </summary>
        public virtual string GetParsedString(string name)
        {
            string s;
            s = GetString(name);
            if (s == null) return null;

            string strNew = "";
            int startIndex = 0;

            // regular expression parses for tokens
            var reg = new Regex("%.+?%");
            // The lazy pattern makes "%a% %b%" two separate tokens, while a lone "%" matches
            // nothing and is copied unchanged.
            foreach (Match match in reg.Matches(s))
            {
                strNew = strNew + s.Substring(startIndex, match.Index - startIndex);

                string inStr = match.Value.Substring(1, match.Length - 2);

                // Replacements are not scanned again, so tokens inside them are not expanded.
                string outStr = base.GetString(inStr);
                if (outStr == null || outStr.Length == 0)
                {
                    outStr = match.Value;
                }
                strNew = strNew + outStr;
                startIndex = match.Index + match.Length;
            }

            strNew = strNew + s.Substring(startIndex, s.Length - startIndex);

            return strNew;
        }


        public virtual string GetLocalizedString(string resourceName)
        {
            // try to get the localized version
            string localizedString = null;

            // If there is no culture code, there is no point looking
            if (_cultureInfo != null)
            {
                if (this.LocalizedStringRM != null) // We may or may not have a resources file with localized strings
                {
                    // The satellite lookup takes priority. A null result, meaning the key is
                    // absent, drops through to the base manager.
                    localizedString = this.LocalizedStringRM.GetString(resourceName, _cultureInfo);
                }
            }

            // if we did not find a localized string
            if (localizedString == null)
            {
                // revert to the operational version
                localizedString = _cultureInfo != null ? base.GetString(resourceName, _cultureInfo) : base.GetString(resourceName);
            }

            // return the string
            return localizedString;
        }

        /// <summary>
        /// Each control's current Text is the resource key. Children are handled before their
        /// parent.
        /// </summary>
        public void LocalizeControls(Control.ControlCollection controls)
        {
            if (controls == null) return;
            for (int i = 0; i < controls.Count; i++)
            {
                if (controls[i].Controls != null)
                    LocalizeControls(controls[i].Controls);
                try
                {
                    if (!string.IsNullOrEmpty(controls[i].Text))
                    {
                        string localText = GetLocalizedString(controls[i].Text);
                        // An empty or null result keeps the original text. A control already
                        // translated is looked up again by its translated text.
                        if (!string.IsNullOrEmpty(localText))
                            controls[i].Text = localText;
                    }
                }
                catch (Exception)
                {
                }
            }
        }
        #endregion
    }
}
