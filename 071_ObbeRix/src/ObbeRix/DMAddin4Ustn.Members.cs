using System;
using System.IO;
using System.Runtime.Remoting;
using System.Runtime.Remoting.Channels;
using System.Runtime.Remoting.Channels.Ipc;

using Bentley.Interop.MicroStationDGN;
using KNAddinShared;
using UstnApplicationLinker;

namespace ObbeRix
{
	/// <summary>
	/// The add-in's members whose bodies were native or are missing: its start (Run) and binding the active design file
	/// to the dependency tools' document.
	/// </summary>
	public partial class DMAddin4Ustn
	{
		/// <summary>
		/// Started by MicroStation: the add-in becomes the instance the key-ins use, hears of design files opening and
		/// closing, and answers the MicroStation linker's questions (UstnProvider).
		/// </summary>
		protected override int Run(string[] commandLine)
		{
			s_pDmAddin = this;
			NewDesignFileEvent += new NewDesignFileEventHandler(OnFileChanged);
			UstnProvider provider = new UstnProvider();
			if (UstnLinker.Provider is UstnProvider)
				RemotingServices.Disconnect((UstnProvider)UstnLinker.Provider);
			UstnLinker.Provider = provider;
			// the linkers of other programs (PartnerApp) reach it on the add-in's IPC port, which the first MicroStation
			// that runs holds: another one goes on without it
			if (null == ChannelServices.GetChannel(PartnerApp.PortName))
			{
				try
				{
					ChannelServices.RegisterChannel(new IpcServerChannel(PartnerApp.PortName, PartnerApp.PortName), false);
				}
				catch (Exception e) when (e is RemotingException || e is System.Reflection.TargetInvocationException)
				{
					return 0;
				}
			}
			RemotingServices.Marshal(provider, PartnerApp.ProviderName);
			return 0;
		}

		/// <summary>
		/// Binds the active design file to the add-in document: signs in on first use and (re)binds when another file is
		/// active. With <paramref name="in_interactive"/> (a key-in) a failure is reported to the user; on a file change
		/// (not interactive) the binding is made quietly.
		/// </summary>
		/// <returns>True when the active design file is a document of the data source.</returns>
		private bool SetupAddinDoc(bool in_interactive)
		{
			DesignFile designFile = (null != ComApp) ? ComApp.ActiveDesignFile : null;
			if (null == designFile)
			{
				m_currentDoc = null;
				return false;
			}
			string fullPath = Module1.RemovedEmbeddedFileNamePart(designFile.FullName);

			if (null == m_AddInDoc)
			{
				KNAddinDocument addInDoc = new KNAddinDocument();
				if (!addInDoc.InitializeUser())
					return false;
				addInDoc.SetApplicationLinker("UstnLinker");
				m_AddInDoc = addInDoc;
			}

			if (null != m_currentDoc && String.Equals(m_currentDoc.m_fullPath, fullPath, StringComparison.OrdinalIgnoreCase) &&
				null != m_AddInDoc.CurrentKNDocumentID)
			{
				return true;
			}

			m_currentDoc = new UstnDocument();
			m_currentDoc.m_fullPath = fullPath;
			bool bound = m_AddInDoc.SetActiveDocument(Path.GetDirectoryName(fullPath), Path.GetFileName(fullPath));
			if (!bound)
			{
				m_currentDoc = null;
				if (in_interactive)
					System.Windows.Forms.MessageBox.Show(fullPath, DranoTo.KNSystem.ProductLongTitle);
			}
			return bound;
		}
	}
}

public partial class UstnProvider : MarshalByRefObject
{
	/// <summary>Published for as long as MicroStation runs.</summary>
	public override object InitializeLifetimeService()
	{
		return null;
	}

	/// <summary>The active design file (Nothing when none is open).</summary>
	public virtual DocumentData GetDocument()
	{
		DesignFile designFile = ObbeRix.DMAddin4Ustn.ComApp.ActiveDesignFile;
		if (null == designFile || designFile.IsClosed)
			return null;
		DocumentData docData = new DocumentData();
		docData.FilePath = Module1.RemovedEmbeddedFileNamePart(designFile.FullName);
		return docData;
	}

	/// <summary>The design file an element lies in: the active one when the element is in one of its models.</summary>
	private DocumentData GetDocumentByElement(Element in_element)
	{
		DesignFile designFile = ObbeRix.DMAddin4Ustn.ComApp.ActiveDesignFile;
		if (null == designFile || null == in_element.ModelReference)
			return null;
		for (int iModel = 1; iModel <= designFile.Models.Count; ++iModel)
		{
			if (designFile.Models[iModel] == in_element.ModelReference)
				return GetDocument();
		}
		return null;
	}

	/// <summary>Redraws MicroStation's views so that a changed selection shows.</summary>
	private static void RedrawMicrostation()
	{
		ObbeRix.DMAddin4Ustn.ComApp.RedrawAllViews();
	}
}
