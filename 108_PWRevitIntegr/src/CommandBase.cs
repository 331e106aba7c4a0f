/*
 * Tracks which command identifiers a Revit external command responds to. It keeps two collections:
 * a list of integer window-message ids without repeats, and a map from each handled ribbon id to
 * the id reported as executed. Constructors and AddCommands fill both collections and skip ids
 * already present, so the first mapping for a ribbon id wins. The properties expose the
 * collections and the first ribbon pair. Revit's Execute entry point forwards to a parameterless
 * Execute that subclasses override; the base version returns Failed.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

namespace PWRevitIntegr
{
    public class CommandBase : IExternalCommand
    {
        /// <summary>
        /// Integer ids in registration order. This stays null after the parameterless constructor
        /// until AddCommands runs.
        /// </summary>
        protected List<int> m_WmCommandIds;
        /// <summary>
        /// Maps a handled ribbon command id to its executed id. A key that is already present keeps
        /// its first value.
        /// </summary>
        protected Dictionary<String, String> m_strCommandIds;
        /// <summary>
        /// Creates either collection on first use, then adds one id pair. The Contains checks stop
        /// a repeated key from reaching Dictionary.Add, which would throw.
        /// </summary>
        void InitCommands(int WmCommandId, String strCommandId, String strExecutedCommandId)
        {
            if (null == m_WmCommandIds)
            {
                m_WmCommandIds = new List<int>(0);
            }

            if (null == m_strCommandIds)
            {
                m_strCommandIds = new Dictionary<string, string>(0);
            }

            if (!m_WmCommandIds.Contains(WmCommandId))
            {
                m_WmCommandIds.Add(WmCommandId);
            }

            if (!m_strCommandIds.ContainsKey(strCommandId))
            {
                m_strCommandIds.Add(strCommandId, strExecutedCommandId);
            }
        }

        /// <summary>
        /// Registers many ribbon ids that all share one executed id. For ints {5, 5, 7} and strings
        /// {"a", "b"} with "x", the list gains 5 and 7 and the map gains a→x and b→x, skipping any
        /// already present.
        /// </summary>
        protected void AddCommands(int[] WmCommandIds, String[] strCommandIds, String strExecutedCommandId)
        {
            if (null == m_WmCommandIds)
            {
                m_WmCommandIds = new List<int>(0);
            }

            if (null == m_strCommandIds)
            {
                m_strCommandIds = new Dictionary<string, string>(0);
            }

            if (WmCommandIds.Length > 0)
            {
                for (int i = 0; i < WmCommandIds.Length; i++)
                {
                    int wmCommandId = WmCommandIds[i];

                    if (!m_WmCommandIds.Contains(wmCommandId))
                    {
                        m_WmCommandIds.Add(wmCommandId);
                    }
                }
            }

            if (strCommandIds.Length > 0)
            {
                for (int i = 0; i < strCommandIds.Length; i++)
                {
                    string strCommandId = strCommandIds[i];

                    if (!m_strCommandIds.ContainsKey(strCommandId))
                    {
                        m_strCommandIds.Add(strCommandId, strExecutedCommandId);
                    }
                }
            }
        }


        public CommandBase(int WmCommandId, String strCommandId, String strExecutedCommandId)
        {
            InitCommands(WmCommandId, strCommandId, strExecutedCommandId);
        }

        /// <summary>
        /// Here the executed id is the handled ribbon id itself.
        /// </summary>
        public CommandBase(int WmCommandId, String strCommandId)
        {
            InitCommands(WmCommandId, strCommandId, strCommandId);
        }
        /// <summary>
        /// Leaves both collections null, so the two Handled properties return null until
        /// AddCommands is called.
        /// </summary>
        public CommandBase()
        {

        }

        public virtual Result Execute()
        {
            return Result.Failed;
        }

        /// <summary>
        /// Revit's entry point. The arguments are ignored and the result comes from the
        /// parameterless overload.
        /// </summary>
        public virtual Result Execute(ExternalCommandData pCommandData, ref string pMessage, Autodesk.Revit.DB.ElementSet pElements)
        {
            return Execute();
        }

        public List<int> HandledWMCommands 
        {
            get 
            {
                return m_WmCommandIds;
            }
        }

        public Dictionary<String, String> HandledRibbonCommands 
        {
            get 
            {
                return m_strCommandIds;
            }
        }

        public String ExecutedRibbonCommand 
        {
            get 
            {
                string executedCmd = null;

                // Takes the first value the dictionary enumerates. With one registered pair that
                // is its executed id; with none the result is null. The dictionary must already
                // exist.
                Dictionary<String, String>.ValueCollection.Enumerator iter = m_strCommandIds.Values.GetEnumerator();
               
                if (iter.MoveNext())
                {
                    executedCmd = iter.Current;
                }

                return executedCmd;
            }
        }

        public String HandledRibbonCommand 
        {
            get
            {
                string executedCmd = null;

                // Same first-entry read as above, but over the keys.
                Dictionary<String, String>.KeyCollection.Enumerator iter = m_strCommandIds.Keys.GetEnumerator();

                if (iter.MoveNext())
                {
                    executedCmd = iter.Current;
                }

                return executedCmd;
            }
        }
    }
}
