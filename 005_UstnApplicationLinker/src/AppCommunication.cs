using System;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Ipc;
using System.Windows.Forms;
using DranoTo;

namespace UstnApplicationLinker
{
    // The data the linker and the CAD application exchange through IAppCommunication (implemented
    // inside the CAD application by the add-in's UstnProvider).

    /// <summary>A design file open in the CAD application.</summary>
    [Serializable]
    public class DocumentData
    {
        public string FilePath;
    }

    /// <summary>One parameter of an element: name, value, unit, and whether it is picked for the block.</summary>
    [Serializable]
    public class Parameter
    {
        public string Name;
        public string Value;
        public string Unit;
        public bool Selected = true;
    }

    /// <summary>What an element gives to a block: its display text and its parameters.</summary>
    [Serializable]
    public class Parameters
    {
        public string ShortText;
        public string DisplayText;
        public Parameter[] Params;

        /// <summary>The picked parameters as block parameters.</summary>
        public KNParameters GetKNParameters()
        {
            KNParameters result = new KNParameters();
            if (Params == null) return result;
            foreach (Parameter param in Params)
            {
                if (param == null || !param.Selected) continue;
                KNParameter knParam = new KNParameter();
                knParam.Name = param.Name;
                knParam.Value = param.Value;
                knParam.Unit = param.Unit;
                result.Add(knParam);
            }
            return result;
        }
    }

    /// <summary>The selected element: its document, its parameters and its reference ("model|elementID|name").</summary>
    [Serializable]
    public class AppParameters
    {
        public DocumentData Document;
        public Parameters RefData;
        public string Reference;
    }

    /// <summary>Names a linked element: its design file and its reference.</summary>
    [Serializable]
    public class LinkObjectID
    {
        public string FilePath;
        public string Reference;
    }

    /// <summary>
    /// MicroStation, the partner application, as the linker sees it from another program (the DMS client, the
    /// navigator): the provider that the MicroStation add-in publishes on its IPC port answers. While no MicroStation
    /// runs, nothing is open there: the queries answer Nothing and the commands do nothing.
    /// </summary>
    public class PartnerApp : IAppCommunication
    {
        /// <summary>The IPC port of the MicroStation add-in and the name under which it publishes its provider.</summary>
        public const string PortName = "DMAddin4Ustn", ProviderName = "UstnProvider";

        static PartnerApp()
        {
            ChannelServices.RegisterChannel(new IpcClientChannel(), false);
        }

        static T Ask<T>(Func<IAppCommunication, T> question)
        {
            try
            {
                return question((IAppCommunication)Activator.GetObject(typeof(IAppCommunication), "ipc://" + PortName + "/" + ProviderName));
            }
            catch (RemotingException)
            {
                return default(T);
            }
        }

        public AppParameters GetParameters() { return Ask(partner => partner.GetParameters()); }
        public DocumentData GetDocument() { return Ask(partner => partner.GetDocument()); }
        public Parameters GetParametersByReference(string reference) { return Ask(partner => partner.GetParametersByReference(reference)); }
        public void ActivateLinkObject(LinkObjectID linkID) { Ask(partner => { partner.ActivateLinkObject(linkID); return 0; }); }
        public void CloseDocument(string documntPath) { Ask(partner => { partner.CloseDocument(documntPath); return 0; }); }
        public void HighlightObjects(LinkObjectID[] in_linkIDs) { Ask(partner => { partner.HighlightObjects(in_linkIDs); return 0; }); }
    }

    /// <summary>Texts and messages of the linker.</summary>
    internal static class Util
    {
        static WelriLia.VTolerantResourceManager s_resourceManager;

        public static WelriLia.VTolerantResourceManager LocalizedResourceManager
        {
            get
            {
                if (s_resourceManager == null)
                {
                    s_resourceManager = new WelriLia.VTolerantResourceManager("UstnApplicationLinker.ProjectResources", "UstnApplicationLinker.ProjectResources", typeof(Util).Assembly);
                    s_resourceManager.SetCulture(KNSystem.CultureCode);
                }
                return s_resourceManager;
            }
        }

        public static void ShowMessage(string messageId, MessageBoxIcon icon)
        {
            MessageBox.Show(LocalizedResourceManager.GetLocalizedString(messageId), KNSystem.ProductLongTitle, MessageBoxButtons.OK, icon);
        }
    }

    /// <summary>Lets the user pick which of the element's parameters go to the block.</summary>
    public class SelectParameters : Form
    {
        readonly CheckedListBox m_list = new CheckedListBox();
        Parameter[] m_parameters = new Parameter[0];

        public SelectParameters()
        {
            Text = KNSystem.ProductLongTitle;
            ClientSize = new System.Drawing.Size(320, 300);
            StartPosition = FormStartPosition.CenterParent;
            MinimizeBox = false;
            MaximizeBox = false;
            m_list.SetBounds(8, 8, 304, 250);
            m_list.CheckOnClick = true;
            Button ok = new Button { Text = "OK", DialogResult = DialogResult.OK };
            Button cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            ok.SetBounds(156, 266, 75, 24);
            cancel.SetBounds(237, 266, 75, 24);
            AcceptButton = ok;
            CancelButton = cancel;
            Controls.AddRange(new Control[] { m_list, ok, cancel });
        }

        /// <summary>The parameters shown; read back, each one's Selected follows its check box.</summary>
        public Parameter[] Parameters
        {
            get
            {
                for (int i = 0; i < m_parameters.Length; i++) m_parameters[i].Selected = m_list.GetItemChecked(i);
                return m_parameters;
            }
            set
            {
                m_parameters = value ?? new Parameter[0];
                m_list.Items.Clear();
                foreach (Parameter param in m_parameters)
                    m_list.Items.Add(param.Name + " = " + param.Value + (string.IsNullOrEmpty(param.Unit) ? "" : " " + param.Unit), param.Selected);
            }
        }
    }
}
