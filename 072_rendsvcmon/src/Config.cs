/*
 * Keeps per-user window position, window size and ten column-width settings in one string value
 * under HKEY_CURRENT_USER, stored as a small XML document whose child elements pair a name with
 * its text. A single lazily created instance holds the settings in a string dictionary. The first
 * property get loads the registry value into that dictionary once; setters only change the
 * dictionary, and Write serializes the whole dictionary back. Load before setting or writing: a
 * later load overwrites entries already set with stored ones, and a Write before loading saves
 * only the entries set so far.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Xml;
using System.Xml.Linq;
using System.Windows.Forms;
using Microsoft.Win32;
using System.IO;
using System.Diagnostics.CodeAnalysis;

namespace rendsvcmon
{
    /// <summary>
    /// rendsvcmon 个人配置信息，存储到注册表中，跟随当前登录用户
    /// </summary>
    class Config
    {
        /// <summary>
        /// 注册表子键名称
        /// </summary>
        private const string RegKeyName = @"SOFTWARE\Bentley\ProjectWise\ProjectWise Explorer\MISC SETTINGS";
        /// <summary>
        /// 注册表数值名称
        /// </summary>
        private const string RegValueName = "Rendsvcmon";

        /// <summary>
        /// 配置属性名称
        /// </summary>
        private struct Name
        {
            /// <summary>
            /// Each constant serves both as the dictionary key and as the XML element name in the
            /// stored value, so renaming one leaves any value saved under the old name unread.
            /// </summary>
            public const string LX = "LX";
            public const string LY = "LY";
            public const string SW = "SW";
            public const string SH = "SH";
            /// <summary>
            /// CW01 to CW10 are the ten column-width settings; like the others, an absent or empty
            /// entry reads as -1.
            /// </summary>
            public const string CW01 = "CW01";
            public const string CW02 = "CW02";
            public const string CW03 = "CW03";
            public const string CW04 = "CW04";
            public const string CW05 = "CW05";
            public const string CW06 = "CW06";
            public const string CW07 = "CW07";
            public const string CW08 = "CW08";
            public const string CW09 = "CW09";
            public const string CW10 = "CW10";
        }

        /// <summary>
        /// key=配置名称，value=配置的值（字符串）
        /// </summary>
        Dictionary<string, string> m_config = new Dictionary<string, string>();
        /// <summary>
        /// 读取注册表后为 true
        /// </summary>
        bool m_isRead = false;

        /// <summary>
        /// 配置是否向左对齐，以当前屏为主屏的坐标，默认为-1，工作区所在屏的左上角为基准
        /// </summary>
        public int LX { get { return GetIntValue(Name.LX, -1); } set { m_config[Name.LX] = value.ToString(); } }
        /// <summary>
        /// 配置是否向底对齐，以当前屏为主屏的坐标，默认为-1，工作区所在屏的左上角为基准
        /// </summary>
        public int LY { get { return GetIntValue(Name.LY, -1); } set { m_config[Name.LY] = value.ToString(); } }

        /// <summary>
        /// 配置窗口的宽度，如果小于 CFormMain.Width，则与 CFormMain.Width 相同
        /// </summary>
        public int SW { get { return GetIntValue(Name.SW, -1); } set { m_config[Name.SW] = value.ToString(); } }
        /// <summary>
        /// 配置窗口的高度，如果小于 CFormMain.Height，则与 CFormMain.Height 相同
        /// </summary>
        public int SH { get { return GetIntValue(Name.SH, -1); } set { m_config[Name.SH] = value.ToString(); } }

        /// <summary>
        /// 用户配置，列宽，以工作区宽度的千分之一为单位
        /// </summary>
        public int CW01 { get { return GetIntValue(Name.CW01, -1); } set { m_config[Name.CW01] = value.ToString(); } }
        /// <summary>
        /// 用户配置，列宽，以工作区宽度的千分之一为单位
        /// </summary>
        public int CW02 { get { return GetIntValue(Name.CW02, -1); } set { m_config[Name.CW02] = value.ToString(); } }
        /// <summary>
        /// 用户配置，列宽，以工作区宽度的千分之一为单位
        /// </summary>
        public int CW03 { get { return GetIntValue(Name.CW03, -1); } set { m_config[Name.CW03] = value.ToString(); } }
        /// <summary>
        /// 用户配置，列宽，以工作区宽度的千分之一为单位
        /// </summary>
        public int CW04 { get { return GetIntValue(Name.CW04, -1); } set { m_config[Name.CW04] = value.ToString(); } }
        /// <summary>
        /// 用户配置，列宽，以工作区宽度的千分之一为单位
        /// </summary>
        public int CW05 { get { return GetIntValue(Name.CW05, -1); } set { m_config[Name.CW05] = value.ToString(); } }
        /// <summary>
        /// 用户配置，列宽，以工作区宽度的千分之一为单位
        /// </summary>
        public int CW06 { get { return GetIntValue(Name.CW06, -1); } set { m_config[Name.CW06] = value.ToString(); } }
        /// <summary>
        /// 用户配置，列宽，以工作区宽度的千分之一为单位
        /// </summary>
        public int CW07 { get { return GetIntValue(Name.CW07, -1); } set { m_config[Name.CW07] = value.ToString(); } }
        /// <summary>
        /// 用户配置，列宽，以工作区宽度的千分之一为单位
        /// </summary>
        public int CW08 { get { return GetIntValue(Name.CW08, -1); } set { m_config[Name.CW08] = value.ToString(); } }
        /// <summary>
        /// 用户配置，列宽，以工作区宽度的千分之一为单位
        /// </summary>
        public int CW09 { get { return GetIntValue(Name.CW09, -1); } set { m_config[Name.CW09] = value.ToString(); } }
        /// <summary>
        /// 用户配置，列宽，以工作区宽度的千分之一为单位
        /// </summary>
        public int CW10 { get { return GetIntValue(Name.CW10, -1); } set { m_config[Name.CW10] = value.ToString(); } }

        /// <summary>
        /// Singleton
        /// </summary>
        Config() { }

        /// <summary>
        /// 单例访问器
        /// </summary>
        public static Config Ref 
        {
            get
            {
                // The instance is created on first access; the constructor is private, so this is
                // the only place an instance is made.
                if (s_ref == null) s_ref = new Config();
                return s_ref;
            }
        }
        /// <summary>
        /// 单例
        /// </summary>
        static Config s_ref = null;

        /// <summary>
        /// 获取整型值
        /// </summary>
        /// <param name="name"></param>
        /// <param name="defaultValue"></param>
        /// <returns></returns>
        int GetIntValue(string name, int defaultValue)
        {
            // This call can trigger the one-time registry load, so the first property get of any
            // setting pays for reading and parsing the XML.
            string str = GetStringValue(name);
            // A name that is absent or stored as empty text gives the caller's default, which is
            // -1 for every property here.
            if (string.IsNullOrEmpty(str)) return defaultValue;

            int val = defaultValue;
            // If parsing fails, TryParse sets val to 0 and overwrites the default, so a stored
            // "abc" reads as 0 and not -1; " 25" reads as 25.
            int.TryParse(str, out val);
            return val;
        }

        /// <summary>
        /// 获取字符串值，如果未读，则读取
        /// </summary>
        /// <param name="name"></param>
        /// <returns></returns>
        string GetStringValue(string name)
        {
            // Read sets m_isRead even when it fails, so the registry is read at most once per
            // process.
            if (!m_isRead) Read();
            // The dictionary indexer throws on an unknown key, so a missing name is turned into
            // null here.
            if (!m_config.ContainsKey(name)) return null;
            return m_config[name];
        }

        /// <summary>
        /// 读取注册表
        /// </summary>
        void Read()
        {
            try
            {
                // The view follows the operating system's bitness, not the process's; Write picks
                // the view the same way, so both use the same key.
                RegistryView view = (Environment.Is64BitOperatingSystem) ? RegistryView.Registry64 : RegistryView.Registry32;
                RegistryKey rootKey = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, view);
                if (rootKey != null)
                {
                    RegistryKey subKey = rootKey.OpenSubKey(RegKeyName);
                    if (subKey != null)
                    {
                        string nodeValue = subKey.GetValue(RegValueName) as string;
                        if (!String.IsNullOrEmpty(nodeValue))
                        {
                            XDocument doc = XDocument.Parse(nodeValue.TrimStart('\uFEFF')); // Write stores the UTF-8 byte order mark
                            XElement CRoot = doc.Root;
                            foreach (XElement CColumn in CRoot.Elements())
                            {
                                // Element names become keys, and a repeated name keeps its last
                                // value. Value joins all descendant text, so nested markup is
                                // flattened into one string.
                                m_config[CColumn.Name.ToString()] = CColumn.Value;
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Any failure, such as a missing key, denied access or malformed XML, is ignored.
                // Entries parsed before the failure stay, and unset properties fall back to their
                // defaults.
                ;
            }
            m_isRead = true;
        }

        /// <summary>
        /// 写配置
        /// </summary>
        [SuppressMessage("Microsoft.Usage", "CA2202:Do not dispose objects multiple times")]
        public void Write()
        {
            try
            {
                // The root element is always named Config; Read ignores the root's name and takes
                // only its child elements.
                XDocument doc = new XDocument(new XElement("Config"));
                foreach (KeyValuePair<string, string> CPair in m_config)
                {
                    // Setters store int.ToString results, so keys from the constants are valid
                    // element names. Keys loaded by Read came from element names and are valid as
                    // well.
                    doc.Root.Add(new XElement(CPair.Key, CPair.Value.ToString()));
                }
                string nodeValue = null;
                using (MemoryStream ms = new MemoryStream())
                {
                    using (XmlWriter xw = XmlWriter.Create(ms))
                    {
                        doc.Save(xw);
                        // Flushing before the writer is disposed puts the full document in the
                        // stream before ToArray copies it.
                        xw.Flush();
                    }
                    // The default XmlWriter encoding is UTF-8, so the bytes start with an XML
                    // declaration naming utf-8; GetString turns those bytes back into the text
                    // that is stored.
                    nodeValue = Encoding.UTF8.GetString(ms.ToArray());
                }
                if (!string.IsNullOrEmpty(nodeValue))
                {
                    RegistryView view = (Environment.Is64BitOperatingSystem) ? RegistryView.Registry64 : RegistryView.Registry32;
                    RegistryKey rootKey = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, view);
                    if (rootKey != null)
                    {
                        // CreateSubKey opens the key if it exists or creates it, and the true
                        // argument makes it writable, which SetValue needs.
                        RegistryKey subKey = rootKey.CreateSubKey(RegKeyName, true);
                        if (subKey != null)
                        {
                            // The whole XML string replaces the previous value, so any name
                            // missing from m_config at this point is dropped from storage.
                            subKey.SetValue(RegValueName, nodeValue);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                // Write failures are swallowed and the caller is not told, so unsaved settings are
                // lost silently.
                ;
            }
        }
    }
}
