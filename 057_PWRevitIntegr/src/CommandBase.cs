#region Namespaces

using System;
using System.Collections.Generic;
using System.Windows.Forms;



using Autodesk.Revit.Attributes;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;

#endregion

namespace PWRevitIntegr
{
    #region Class CommandBase
    /// <summary>
    /// The base class for any Command
    /// </summary>
    /// 
    public partial class CommandBase : IExternalCommand
    {
        //The protected members of the command

        //The command ids which are handled by Slave...
        protected List<int> m_WmCommandIds;
//The command ids which are handled by Slave Ribbon Items...
        protected Dictionary<string, string> m_strCommandIds;

//The 'binding_required' flag for the handled commands...
        protected bool m_bBindingRequired;


        private void InitCommands(int WmCommandId, string strCommandId, string strExecutedCommandId)
        {
            //Create and fill the flags arrays if not created yet
            if (m_WmCommandIds == null)
                m_WmCommandIds = new List<int>(0);
            if (m_strCommandIds == null)
                m_strCommandIds = new Dictionary<string, string>(0);

            //Put flags in the flag arrays
            if (!m_WmCommandIds.Contains(WmCommandId))
                m_WmCommandIds.Add(WmCommandId);
            if (!m_strCommandIds.ContainsKey(strCommandId))
                m_strCommandIds.Add(strCommandId, strExecutedCommandId);
        }

        //Adds more command ids to the handled command lists
        protected void AddCommands(int[] WmCommandIds, string[] strCommandIds, string strExecutedCommandId)
        {
            //Create and fill the flags arrays if not created yet
            if (m_WmCommandIds == null)
                m_WmCommandIds = new List<int>(0);
            if (m_strCommandIds == null)
                m_strCommandIds = new Dictionary<string, string>(0);

            for (int i = 0; WmCommandIds.Length > i; i = i + 1)
            {
                //Put flags in the flag arrays
                if (!m_WmCommandIds.Contains(WmCommandIds[i]))
                    m_WmCommandIds.Add(WmCommandIds[i]);
            }

            for (int i = 0; strCommandIds.Length > i; i = i + 1)
            {
                String strCommand;

                strCommand = strCommandIds[i];
                //Put flags in the flag arrays
                if (!m_strCommandIds.ContainsKey(strCommand))
                    m_strCommandIds.Add(strCommand, strExecutedCommandId);
            }
        }

        //Public members

        //The command constructor with associated WM command message
        public CommandBase(int WmCommandId, string strCommandId, string strExecutedCommandId)
        {
            m_bBindingRequired = false;
            //Internal init
            InitCommands(WmCommandId, strCommandId, strExecutedCommandId);
        }

        //The command constructor without associated WM command message
        public CommandBase(int WmCommandId, string strCommandId)
        {
            m_bBindingRequired = false;
            //Internal init
            InitCommands(WmCommandId, strCommandId, strCommandId);
        }

        public CommandBase()
        {
            m_bBindingRequired = false;
        }

        //Override the revit command 'Execute' method
        public virtual Result Execute()
        {
            return Result.Failed;
        }
        //Override the revit command 'Execute' method
        public virtual Result Execute(ExternalCommandData pCommandData, ref string pMessage, ElementSet pElements)
        {
            return Execute();
        }

        //Get the handled command Ids list
        public List<int> HandledWMCommands
        {
            get { return m_WmCommandIds; }
        }
        public Dictionary<string, string> HandledRibbonCommands
        {
            get { return m_strCommandIds; }
        }

        //Get the command Id executed from the ribbon, supports ribbon commands groping
        //the result is the first command from the list
        public string ExecutedRibbonCommand
        {
            get
            {
                string strCommandId = null;

                foreach (string key in m_strCommandIds.Values)
                {
                    strCommandId = key;
                    break;
                }
                return strCommandId;
            }
        }

        //Get the handled command Id, supports ribbon commands groping
        //the result is the first command from the list
        public string HandledRibbonCommand
        {
            get
            {
                string strCommandId = null;

                foreach (string key in m_strCommandIds.Keys)
                {
                    strCommandId = key;
                    break;
                }
                return strCommandId;
            }
        }

        //Is binding required for the command?
        public bool BindingRequired
        {
            get { return m_bBindingRequired; }
        }
    };
    #endregion
}
