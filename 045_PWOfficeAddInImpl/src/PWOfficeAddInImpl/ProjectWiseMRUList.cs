/*
 * Keeps a per-application list of up to 20 recently used documents, stored as string values under
 * a current-user registry key that the constructor picks. Items sit in a SortedList keyed by
 * integers, and index 0 holds the newest entry because each Add takes a key one below the current
 * smallest. The constructor loads the stored entries. Every Add and Remove then rewrites the whole
 * registry key from the in-memory order, so the registry mirrors the list after each change.
 */
using System;
using System.Collections;
using Microsoft.Win32;

namespace PWOfficeAddInImpl
{
	/// <summary>
    /// most recently used item list
	/// </summary>
	public class ProjectWiseMRUList
	{
        /// <summary>
        /// constant for registry storage of most recently used items 
        /// </summary>
        #region constants

        public static readonly string REG_NAME_ROOT = @"Software\Bentley\PWOfficeMRU\";
        public static readonly string REG_NAME_WORD = @"Word";
        public static readonly string REG_NAME_EXCEL = @"Excel";
        public static readonly string REG_NAME_POWERPOINT = @"PowerPoint";
        public static readonly string REG_NAME_VISIO = @"Visio";
        public static readonly string REG_NAME_PROJECT = @"Project";

        /// <summary>
        /// Value names are this prefix, a space and a 1-based position, such as "Item 3"; the
        /// reader matches the prefix case-insensitively.
        /// </summary>
        public static readonly string REG_VAL_NAME = @"Item";
        /// <summary>
        /// Separates the four fields of a stored value: path, name, description and read-only flag.
        /// </summary>
        public static readonly char REG_VAL_SEPARATOR = '|';

        /// <summary>
        /// The cap is applied when loading and after each Add, where the entry at the last index is
        /// dropped.
        /// </summary>
        public static readonly int MAX_MRULIST_CNT = 20;
        #endregion
        /// <summary>
        /// type of associated mru application 
        /// </summary>
        public enum MRUApplication{Word=0,Excel=1,PowerPoint=2,Visio=3,MSProject=4}
        /// <summary>
        /// Only used to select the registry subkey in the constructor.
        /// </summary>
        private MRUApplication m_applicationId = MRUApplication.Word; 

		/// <summary>
		/// One list entry whose identity for == and Equals is its path, compared case-insensitively
		/// by lower-casing both sides.
		/// </summary>
		public class MRUItem
		{
            public string m_path = "";
            public string m_name = ""; 
            public string m_description = "";            
            public bool m_readOnly = false;

            public MRUItem(string path, string name,string description, bool readOnly)
            {
                m_path = path;
                m_name = name;
                m_description = description;
                m_readOnly = readOnly;                
            }

            /// <summary>
            /// For example, path "C:\a.docx", name "a", description "d" and read-only false give
            /// "C:\a.docx|a|d|False".
            /// </summary>
            public string GetFormatedItemString()
            {
                return (m_path + REG_VAL_SEPARATOR 
                              + m_name + REG_VAL_SEPARATOR 
                              + m_description + REG_VAL_SEPARATOR
                              + m_readOnly.ToString());
            }
            //
            // The equality operator is defined through comparing the paths. 
            // Microsoft recommends that if the == operator is defined you should also override Equals() and GetHashCode() 
            // See http://msdn.microsoft.com/en-us/library/ms173147.aspx
            //
            public static bool operator == (MRUItem x, MRUItem y)
            {
                // The same reference, including both null, counts as equal; the object casts below
                // keep the null checks from calling this operator again.
                if(object.ReferenceEquals(x,y))
                    return(true);
                else if((object)x == null || null == (object) y)
                    return(false);
                else
                    return(x.m_path.ToLower() == y.m_path.ToLower());
            }
            public static bool operator != (MRUItem x, MRUItem y)
            {             
                return !(x==y);
            }
            public override int GetHashCode()
            {
                return(m_path.GetHashCode());
            }
            public override bool Equals(object obj)
            {
                if(null == obj)
                    return false;
                MRUItem item = (MRUItem)obj;
                if(null == item)
                    return(false);
                else
                    return(m_path.ToLower() == item.m_path.ToLower());
            }
        }

        private string m_regName = REG_NAME_ROOT + REG_NAME_WORD; // registry key buildup analog to ProWise
        /// <summary>
        /// Maps an int key to an MRUItem; ascending key order is list order, so lower keys are
        /// newer.
        /// </summary>
        private SortedList m_mruList = new SortedList();

        /// <summary>
        /// Creates an instance of a list of most recently used ProjectWise Documents 
        /// </summary>
        /// <param name="applicationId">ProjectWiseMRUList.MRUApplication.Word (.....)</param>
        /// 
        public ProjectWiseMRUList(MRUApplication applicationId)
        {
            m_applicationId = applicationId;

            // The switch appends the subkey for the application, so Excel yields REG_NAME_ROOT
            // followed by "Excel".
            m_regName = REG_NAME_ROOT;
            switch(m_applicationId)
            {
                case MRUApplication.Word : m_regName += REG_NAME_WORD;break;
                case MRUApplication.Excel : m_regName += REG_NAME_EXCEL;break;
                case MRUApplication.PowerPoint : m_regName += REG_NAME_POWERPOINT;break;
                case MRUApplication.Visio : m_regName += REG_NAME_VISIO;break;
                case MRUApplication.MSProject : m_regName += REG_NAME_PROJECT;break;
            }
            
            // Loads entries saved by earlier instances before any Add or Remove rewrites the key.
            ReadMRUFromChache();
            
        }
        public int Count
        {
            get{return(m_mruList.Count);}
        }
        public void Add(MRUItem value)
        {
            using (new ScopesLogger())
            {
                // Stays 0 for an empty list, so the first item gets key 0.
                int key = 0;

                // IndexOfValue matches by Equals, that is by path, so re-adding an existing path
                // finds its old slot.
                int position = m_mruList.IndexOfValue(value);
                // find at which position the smallest entry are stored
                if (0 < m_mruList.Count)
                    // key between 0 and -int32.max if add new item, to put it at the beginning of the list
                    key = (int)m_mruList.GetKey(0) - 1;
                // remove old item with same value
                if (!(0 > position))
                    m_mruList.RemoveAt(position);

                // Example: keys {1,2,3} after a reload give the new item key 0 at index 0; if its
                // path was already stored, the old entry has been removed, so it moves to the
                // front instead of appearing twice.
                m_mruList.Add(key, value);

                // At 21 entries the one at the last index, which has the highest key and so is the
                // oldest, is dropped.
                if (MAX_MRULIST_CNT < m_mruList.Count)
                    m_mruList.RemoveAt(m_mruList.Count - 1);

                SynchronizeMRUChache();
            }
        }
        public void Add(string path, string name,string description,bool readOnly)
        {
            using (new ScopesLogger())
            {
                MRUItem item = new MRUItem(path, name, description, readOnly);
                Add(item);
            }
        }
        public void Remove(MRUItem value)
        {
            using (new ScopesLogger())
            {
                // A path not in the list leaves the list unchanged, but the registry is still
                // rewritten below.
                int position = m_mruList.IndexOfValue(value);
                if (!(0 > position))
                    m_mruList.RemoveAt(position);
                SynchronizeMRUChache();
            }
        }
        public bool Contains(MRUItem value)
        {
            return(m_mruList.ContainsValue(value));
        }
        public MRUItem GetAt(int index)
        {
            // Index 0 is the newest entry; an out-of-range index returns null instead of throwing.
            if (index < 0 || index >= m_mruList.Count)
                return null;
            else
                return (MRUItem)(m_mruList.GetByIndex(index));
        }
        
            
        private void ReadMRUFromChache()
        {
            using (new ScopesLogger())
            {
                // CreateSubKey opens the key under the current user's hive, creating it if it does
                // not exist yet.
                RegistryKey key = Registry.CurrentUser.CreateSubKey(m_regName);
                foreach (string keyName in key.GetValueNames())
                {
                    try
                    {
                        // Loading stops once 20 entries are read; which values come first depends
                        // on the order GetValueNames returns.
                        if (MAX_MRULIST_CNT <= m_mruList.Count)
                            break;

                        // A name such as "Item 4" splits into "Item" and "4"; the number becomes
                        // the sort key below.
                        string[] subKey1 = keyName.Split(' ');

                        if (REG_VAL_NAME.ToLower() != subKey1[0].ToLower())
                            continue;

                        string keyValue = key.GetValue(keyName).ToString();

                        string[] subKey2 = keyValue.Split(REG_VAL_SEPARATOR);

                        // read out new entry with attribut readOnly
                        bool readOnly = false;

                        // Only a value with exactly four fields supplies the read-only flag; with
                        // any other count it stays false.
                        if (subKey2.Length == 4)
                            readOnly = bool.Parse(subKey2[3]); // maybe readonly was separeated by regvalseparator ('|')

                        // store most recently used item
                        MRUItem item = new MRUItem(subKey2[0], subKey2[1], subKey2[2], readOnly);

                        // Using the stored position as the key restores the saved order, because
                        // SynchronizeMRUChache writes the newest item as position 1.
                        m_mruList.Add(System.Convert.ToInt32(subKey1[1]), item);
                    }
                    catch (System.NullReferenceException)
                    {
                        // A value name with no value raises NullReferenceException at ToString and
                        // is skipped.
                        continue;
                    }
                    catch (System.FormatException)
                    {
                        // A non-numeric position or a flag other than True or False is skipped,
                        // and the remaining values still load.
                        continue;
                    }

                }
                key.Close();
            }
        }
        
        private void SynchronizeMRUChache()
        {
            using (new ScopesLogger())
            {
                RegistryKey key = Registry.CurrentUser.CreateSubKey(m_regName);
                // Clearing every value first removes stale positions, such as "Item 20" when the
                // list has shrunk to 19.
                foreach (string keyName in key.GetValueNames())
                {
                    key.DeleteValue(keyName);
                }
                for (int n = 0; n < m_mruList.Count; n++)
                {
                    // Positions are 1-based in list order, so index 0, the newest item, becomes
                    // "Item 1".
                    string keyName = REG_VAL_NAME + " " + System.Convert.ToString(n + 1);
                    string keyValue = ((MRUItem)(m_mruList.GetByIndex(n))).GetFormatedItemString();
                    key.SetValue(keyName, keyValue); // overwrites entries by keyname if existing
                }
                key.Close();
            }
        }
	}	
}
