/*
 * Runs a MicroStation add-in and a provider that links the active design file to the add-in's
 * document layer. Keyins forward each keyin to the singleton DMAddin4Ustn handler. Each handler
 * acts only when SetupAddinDoc(true) succeeds, then calls into m_AddInDoc. UstnProvider answers
 * IAppCommunication requests through the COM Application. It turns the current selection into
 * AppParameters, resolves "model/ID" references to elements, and selects, highlights or closes
 * documents. Element parameters come from property-handler access strings, and array-style "[0]"
 * strings are expanded and trimmed to consistent indexes.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Reflection;
using System.Windows.Forms;

using Bentley.Interop.MicroStationDGN;
using Bentley.MicroStation;
using Bentley.MicroStation.InteropServices;

using WelriLia;
using DranoTo;
using KNAddinShared;

using UstnApplicationLinker;

namespace ObbeRix
{
	/// <summary>
	/// Summary description for UstnDocument.
	/// </summary>
	class UstnDocument
	{
		public unsafe void* m_hDatasource;
		public System.String m_fullPath;
		
		public unsafe UstnDocument()
		{
			m_hDatasource = null;
			m_fullPath = null;
		}
	}

	/// <summary>
	/// The MicroStation Addin class
	/// </summary>
	[Bentley.MicroStation.AddIn(MdlTaskID = "DMAddin4Ustn", KeyinTree = "DMAddin4Ustn.Commands.xml")]
	public partial class DMAddin4Ustn : Bentley.MicroStation.AddIn
	{
		//
		// private members
		//
		private static DMAddin4Ustn s_pDmAddin = null;
		/// <summary>
		/// Created on first use by LocalizedResourceManager and shared by every caller, the
		/// SelectBlockType dialog included.
		/// </summary>
		private static VTolerantResourceManager s_resmgr = null;
		private static Bentley.Interop.MicroStationDGN.Application s_pComApp = null;
		/// <summary>
		/// The node type used by OnCreateBlockCmd; it stays set across commands and is changed only
		/// by OnCreateBlockCmd's fallback or an OK in OnBlockTypeCmd.
		/// </summary>
		private string m_defaultBlock;
		private UstnDocument m_currentDoc;
		private KNAddinDocument m_AddInDoc;

		//
		// Constructor & Destructor
		//

		/// <summary>
		/// Initializes a new instance of the DMAddin4Ustn class.
		/// </summary>
		/// <param name="mdlDesc"></param>
		public DMAddin4Ustn(IntPtr mdlDesc) : base(mdlDesc)
		{
			m_defaultBlock = null;
			m_currentDoc = null;
			m_AddInDoc = null;
		}

		//
		// public methods
		//

		/// <summary>
		/// Gets the singleton instance of the addin class.
		/// </summary>
		public static DMAddin4Ustn Instance
		{
			get { return s_pDmAddin; }
		}

		/// <summary>
		/// Gets the Interop Application object
		/// </summary>
		public static Bentley.Interop.MicroStationDGN.Application ComApp
		{
			get
			{
				// Fetched once from InteropServices and cached, so every UstnProvider call reuses
				// the same COM Application object.
				if (null == s_pComApp)
					s_pComApp = Bentley.MicroStation.InteropServices.Utilities.ComApp;

				return s_pComApp;
			}
		}

		/// <summary>
		/// Get a reference to the application's resource manager.
		/// </summary>
		/// <returns>The app's resource manager</returns>
		public static VTolerantResourceManager LocalizedResourceManager()
		{
			if (null == s_resmgr)
			{
				System.Reflection.Assembly assembly = Assembly.GetExecutingAssembly();
				s_resmgr = new VTolerantResourceManager("ObbeRix.DMAddin4Ustn", 
																								"DMAddin4Ustn.LocalizedStrings", 
																								assembly);
				// The culture is set only when the manager is first built, so a later change to
				// KNSystem.CultureCode does not reach it.
				s_resmgr.SetCulture(KNSystem.CultureCode);
			}

			return s_resmgr;
		}

		
		public static void OnFileChanged(Bentley.MicroStation.AddIn addIn, Bentley.MicroStation.AddIn.NewDesignFileEventArgs e)
		{
			// Ignores a null event and the BeforeDesignFileClose phase; any other new-design-file
			// phase closes the viewer and refreshes the add-in document for the new file.
			if (e != null && e.WhenCode != Bentley.MicroStation.AddIn.NewDesignFileEventArgs.When.BeforeDesignFileClose)
			{
				DMAddin4Ustn dmAddin = (DMAddin4Ustn)addIn;
				KNAddinDocument doc = dmAddin.m_AddInDoc;

				if (doc != null)
					doc.CloseEIMViewer(false);

				// Passes false here, where every command handler passes true; the result is not
				// checked.
				dmAddin.SetupAddinDoc(false);
			}
		}

		/////////////////////////////////////////////////////////////////////////
		///    Container Command Handler
		/////////////////////////////////////////////////////////////////////////
		public void OnContainerCmd()
		{
			// Every command handler uses this same gate, and m_AddInDoc is touched only when
			// SetupAddinDoc(true) returns true.
			if (SetupAddinDoc(true))
				m_AddInDoc.SelectContainer();
		}

		/////////////////////////////////////////////////////////////////////////
		///    Create Block Command Handler
		/////////////////////////////////////////////////////////////////////////
		public void OnCreateBlockCmd()
		{
			if (SetupAddinDoc(true))
			{
				// With no block chosen yet, the first node type becomes the default. If the
				// document reports no node types, the command does nothing.
				if (m_defaultBlock == null)
				{
					string[] nodeTypes = m_AddInDoc.GetNodeTypes();
					if (nodeTypes != null && nodeTypes.Length > 0)
						m_defaultBlock = nodeTypes[0];
					else
						return;
				}

				// The block is created only if the document accepts the type. A stale name stored
				// in m_defaultBlock therefore stops creation silently.
				if (m_AddInDoc.SetBlockType(m_defaultBlock))
					m_AddInDoc.CreateBlock();
			}
		}

		/////////////////////////////////////////////////////////////////////////
		///    Navigator Command Handler
		/////////////////////////////////////////////////////////////////////////
		public void OnNavigatorCmd()
		{
			if (SetupAddinDoc(true))
			{
				// Wraps MicroStation's main window handle as an IWin32Window so the viewer can be
				// shown with MicroStation as its owner.
				WindowWrapper wnd = new WindowWrapper(new MicroStationWin32().Handle);
				m_AddInDoc.EIMViewer("", true, wnd);
			}
		}

		/////////////////////////////////////////////////////////////////////////
		///    Commit Command Handler
		/////////////////////////////////////////////////////////////////////////
		public void OnCommitCmd()
		{
			if (SetupAddinDoc(true))
			{
				m_AddInDoc.CommitChange();
			}
		}

		/////////////////////////////////////////////////////////////////////////
		///    Block Type Command Handler
		/////////////////////////////////////////////////////////////////////////
		public void OnBlockTypeCmd()
		{
			if (SetupAddinDoc(true))
			{
				// The dialog gets the current default so it can preselect it, and reads its list
				// of types from m_AddInDoc when it loads.
				SelectBlockType selBlockType = new SelectBlockType();
				selBlockType.AddinDocument = m_AddInDoc;
				selBlockType.DefaultBlock = m_defaultBlock;

				// Only OK changes the default. Cancel, or a document with no types (the dialog
				// then cancels itself), keeps the previous value.
				if (selBlockType.ShowDialog() == System.Windows.Forms.DialogResult.OK)
				{
					m_defaultBlock = selBlockType.DefaultBlock;
				}

				selBlockType.Dispose();
			}
		}

		/////////////////////////////////////////////////////////////////////////
		///    Naming Scheme Command Handler
		/////////////////////////////////////////////////////////////////////////
		public void OnNamingSchemeCmd()
		{
			if (SetupAddinDoc(true))
			{
				m_AddInDoc.Naming();
			}
		}

	};
}

public partial class UstnProvider: IAppCommunication
{
	/// <summary>
	/// Builds link parameters from the first selected element that yields both parameters and a
	/// document, and returns null if no selected element does.
	/// </summary>
	public virtual AppParameters GetParameters()
	{
		AppParameters appParams = new AppParameters();

		DocumentData docData;
		// The document comes from GetDocument first. Without one the method returns null before it
		// looks at the selection.
		DocumentData docData2 = GetDocument();
		appParams.Document = docData2;
		if (null == docData2)
			return null;

		ModelReference pActiveModelRef = ObbeRix.DMAddin4Ustn.ComApp.ActiveModelReference;
		if (null == pActiveModelRef)
			return null;

		Bentley.Interop.MicroStationDGN.ElementEnumerator pElemEnum = pActiveModelRef.GetSelectedElements();
		if (null == pElemEnum)
			return null;

		pElemEnum.Reset();
		// Reset then MoveNext positions the enumerator on the first selected element; an empty
		// selection returns null.
		if (!pElemEnum.MoveNext())	//  again check, if something is selected
			return null;

		do
		{
			Element ustnElement = pElemEnum.Current;

			Parameters elemParams;
			// RefData and Document are overwritten for each element tried, but appParams is
			// returned only once both are non-null.
			elemParams = GetParametersByElement(ustnElement);
			appParams.RefData = elemParams;
			if (null != elemParams)
			{
				docData = GetDocumentByElement(ustnElement);
				appParams.Document = docData;
				if (null != docData)
				{
					// The reference is built from the element's model name and ID by
					// GetElementReference.
					appParams.Reference = GetElementReference(ustnElement);
					return appParams;
				}
			}
		}
		while (pElemEnum.MoveNext());
 
		return null;
	}

	/// <summary>
	/// Tries to get parameters for Custom Links with the specified reference
	/// </summary>
	public virtual Parameters GetParametersByReference(string in_reference)
	{
		// A null or empty reference throws ArgumentNullException, while a missing design file or
		// element returns null.
		if (string.IsNullOrEmpty(in_reference))
			throw new ArgumentNullException();

		//	find our element in the sheet
		Bentley.Interop.MicroStationDGN.DesignFile sheet = ObbeRix.DMAddin4Ustn.ComApp.ActiveDesignFile;
		if (null == sheet)
			return null;

		Bentley.Interop.MicroStationDGN.Element foundElement = GetElementByRef(sheet, in_reference);
		if (null == foundElement)
			return null;

		return GetParametersByElement(foundElement);
	}

	/// <summary>
	/// Activates the object with the specified link id
	/// </summary>
	/// <param name="in_linkID">Object's link id</param>
	public virtual void ActivateLinkObject(LinkObjectID in_linkID)
	{
		if (null == in_linkID)
			throw new ArgumentNullException();

		//	find our element in the project manager
		Bentley.Interop.MicroStationDGN.DesignFile designFile = ObbeRix.DMAddin4Ustn.ComApp.ActiveDesignFile;
		if (null != designFile)
		{
			// Paths are compared case-insensitively by upper-casing both sides after
			// Module1.RemovedEmbeddedFileNamePart processes the active file's name. A mismatch
			// only asserts in debug builds and then returns.
			if (Module1.RemovedEmbeddedFileNamePart(designFile.FullName).ToUpper() != in_linkID.FilePath.ToUpper())
			{
				System.Diagnostics.Debug.Assert(false, "Activate call for invalid file.");
				return;
			}

			Element foundElement = GetElementByRef(designFile, in_linkID.Reference);
			if (null != foundElement)
			{
				ModelReference model = foundElement.ModelReference;
				if (null != model)
				{
					// The element's model is activated before the selection is replaced, so the
					// selected element is shown in the active model.
					model.Activate();
					model.UnselectAllElements();
					model.SelectElement(foundElement, true); 
					RedrawMicrostation();
				}
			}
		}
	}

	/// <summary>
	/// Close the document specified
	/// </summary>
	/// <param name="in_filePath">document path</param>
	public virtual void CloseDocument(string in_filePath)
	{
		if (null == in_filePath)
			throw new ArgumentNullException();

		// Uses the same upper-cased path check as ActivateLinkObject; a different file is left
		// open.
		if (Module1.RemovedEmbeddedFileNamePart(ObbeRix.DMAddin4Ustn.ComApp.ActiveDesignFile.FullName).ToUpper() != in_filePath.ToUpper())
		{
			System.Diagnostics.Debug.Assert(false, "Close Document for invalid file.");
			return;
		}

		// The order is close the design file, unregister the moniker, then quit MicroStation.
		ObbeRix.DMAddin4Ustn.ComApp.ActiveDesignFile.Close();

		Module1.UnregisterMoniker();

		ObbeRix.DMAddin4Ustn.ComApp.Quit();
	}

	/// <summary>
	/// Highlights the objects with the specified link ids in their documents
	/// </summary>
	/// <param name="in_linkIDs"></param>
	public virtual void HighlightObjects(LinkObjectID[] in_linkIDs)
	{
		if (null == in_linkIDs) 
			return;

		// The active sheet path is upper-cased once so that each link's FilePath can be compared
		// with it case-insensitively.
		string sheetpath = Module1.RemovedEmbeddedFileNamePart(ObbeRix.DMAddin4Ustn.ComApp.ActiveDesignFile.FullName).ToUpper();
		if (string.IsNullOrEmpty(sheetpath))
			return;

		ModelReference pModelRef = ObbeRix.DMAddin4Ustn.ComApp.ActiveModelReference;
		if (null != pModelRef)
		{
			// The existing selection is cleared first, so after the loop only elements found from
			// the matching links are selected.
			pModelRef.UnselectAllElements();
			// iterate the pairs, ignore those with wrong documents, unselect the rest
			int i;
			for (i = 0; i < in_linkIDs.Length; ++i)
			{
				LinkObjectID linkID = in_linkIDs[i];
				// ignore non current doc
				if (sheetpath != linkID.FilePath.ToUpper())
					continue;

				// The model-reference overload is used, so only the ID part of each reference is
				// looked up, and only in the active model.
				Element element = GetElementByRef(pModelRef, linkID.Reference);
				if (null != element)
					pModelRef.SelectElement(element, true);
			}

			RedrawMicrostation();
		}
	}

	/// <summary>
	/// Resolves a reference split into model name, element ID and node name by UstnLinker. Any
	/// exception, such as an ID that long.Parse rejects, returns null after a debug print.
	/// </summary>
	private Bentley.Interop.MicroStationDGN.Element GetElementByRef(Bentley.Interop.MicroStationDGN.DesignFile in_designFile, string in_reference)
	{
		if (null != in_designFile && !string.IsNullOrEmpty(in_reference))
		{
			Bentley.Interop.MicroStationDGN.Element foundElement = null;
			string modelname = null, elID = null, nodeName = null;

			UstnLinker.SplitReferenceIntoParts(in_reference, out modelname, out elID, out nodeName);

			try
			{
				Bentley.Interop.MicroStationDGN.ModelReferences modelrefs = in_designFile.Models;


				if (!string.IsNullOrEmpty(modelname))
				{
					int iModel;
					// COM model collections are 1-based, so indexes run from 1 to Count inclusive.
					for (iModel = 1; iModel <= modelrefs.Count; ++iModel)
					{
						Bentley.Interop.MicroStationDGN.ModelReference dmanreference = modelrefs[iModel];
						if (null == dmanreference)
							continue;
						// The model name must match exactly, case included. If no model matches,
						// foundElement stays null.
						if (string.Compare(modelname, dmanreference.Name) == 0)
						{
							// Stops at the first matching model even when the lookup returns null.
							foundElement = dmanreference.GetElementByID64(long.Parse(elID));
							break;
						}
					}
				}
				else
				{
					// Without a model name, each model is tried in turn. A lookup that throws
					// moves on to the next model, and the first one that does not throw ends the
					// search with whatever it returned.
					int iModel;
					for (iModel = 1; iModel <= modelrefs.Count; ++iModel)
					{
						Bentley.Interop.MicroStationDGN.ModelReference dmanreference = modelrefs[iModel];
						if (null == dmanreference)
							continue;
						try
						{
							// A null or non-numeric ID makes long.Parse throw for every model, so
							// the loop ends with foundElement still null.
							foundElement = dmanreference.GetElementByID64(long.Parse(elID));
							break;
						}
						catch (Exception)	{}//search in the next model	
					}
				}
			}
			catch (Exception e)
			{
				System.Diagnostics.Debug.Print("Failed to get element by ID {0}, with error {1}!", in_reference, e.ToString());
				return null;
			}

			return foundElement;
		}
		return null;
	}

	/// <summary>
	/// Ignores the model-name part and looks the ID up only in the given model.
	/// </summary>
	private Bentley.Interop.MicroStationDGN.Element GetElementByRef(Bentley.Interop.MicroStationDGN.ModelReference in_modelRef, string in_reference)
	{
		if (null != in_modelRef && !string.IsNullOrEmpty(in_reference))
		{
			Bentley.Interop.MicroStationDGN.Element foundElement = null;
			string modelname = null, elID = null, nodeName = null;

			UstnLinker.SplitReferenceIntoParts(in_reference, out modelname, out elID, out nodeName);

			try
			{
				foundElement = in_modelRef.GetElementByID64(long.Parse(elID));
			}
			catch (Exception e)
			{
				System.Diagnostics.Debug.Print("Failed to get element by ID {0}, with error {1}!", in_reference, e.ToString());
				return null;
			}

			return foundElement;
		}
		return null;
	}

	/// <summary>
	/// Describes an element as Parameters. Text nodes and text elements give only DisplayText.
	/// Other elements give a ShortText from their Description property and a list of parameters
	/// from their property access strings.
	/// </summary>
	private Parameters GetParametersByElement(Element in_element)
	{
		if (null == in_element)
			throw new ArgumentNullException();

		PropertyHandler handler = ObbeRix.DMAddin4Ustn.ComApp.CreatePropertyHandler(in_element);

		if (null == handler)
			return null;

		Parameters outParams = new Parameters();
		outParams.ShortText = "";
		outParams.DisplayText = "";

		// ShortText is "(ModelName)" followed by the Description display string, for example
		// "(Default)Pipe 12"; it stays empty if there is no Description.
		if (handler.SelectByAccessString("Description"))
		{
			ModelReference pModel = in_element.ModelReference;
			if (null != pModel && !string.IsNullOrEmpty(pModel.Name))
				outParams.ShortText += string.Format("({0})", pModel.Name);

			outParams.ShortText += handler.GetDisplayString();
		}

		if (in_element.IsTextNodeElement())
		{
			TextNodeElement pTextNodeElement = in_element.AsTextNodeElement();
			string displayString = "";
			string cr = "\n";
			int iLine;
			// Text node lines are 1-based, and each line ends with "\n", so two lines "A" and "B"
			// give "A\nB\n".
			for (iLine = 1; iLine <= pTextNodeElement.TextLinesCount; ++iLine)
			{
				displayString += pTextNodeElement.get_TextLine(iLine);
				displayString += cr;
			}

			// An empty result means null for text elements, not an empty Parameters object.
			if (string.IsNullOrEmpty(displayString))
				return null;

			outParams.DisplayText = displayString;
			outParams.Params = new Parameter[0];
			return outParams;
		}

		if (in_element.IsTextElement())
		{
			string displayString = in_element.AsTextElement().Text;

			if (string.IsNullOrEmpty(displayString))
				return null;

			outParams.DisplayText = displayString;
			outParams.Params = new Parameter[0];
			return outParams;
		}

		// Access strings containing this marker are treated as arrays. The marker is replaced with
		// [1], [2] and so on until a read fails or the cap for that base is reached.
		const string strNumerator = "[0]";

		// paramsList collects the Parameter values, resultParamsList maps each array base name to
		// its item cap, and countList maps SubArrayKey(base, index) to the keys read at that
		// index.
		SortedList paramsList = new SortedList();
		SortedList resultParamsList = new SortedList();
		SortedList countList = new SortedList();
		SortedList subArrayList = new SortedList();
		
		string[] accessArray = handler.GetAccessStrings();

		for (int i = 0; i < accessArray.Length; ++i)
		{
			string dmanName = accessArray[i];

			object paramValue = null;
			int indexOfN = dmanName.IndexOf(strNumerator);
			if (indexOfN >= 0)
			{
				// The base keeps the text up to and including "[0]", so "Items[0].Name" and
				// "Items[0].Size" share the base "Items[0]".
				string baseName = dmanName.Substring(0, indexOfN+3);
				int count = 0;

				String name = dmanName;
				// Module1.GetParameterFromHandler returns false to end the loop. The keys it
				// leaves in subArrayList are recorded for the current index.
				while (Module1.GetParameterFromHandler(handler, name, paramsList,subArrayList,ref paramValue))
				{
					// A new base starts with a cap of 200 items.
					if (!resultParamsList.ContainsKey(baseName))
						resultParamsList.Add(baseName, 200);

					int baseCount = (int)resultParamsList[baseName];
					SubArrayKey subArrayKey = new SubArrayKey(baseName, count);
					if (!countList.ContainsKey(subArrayKey))
						countList.Add(subArrayKey, new SortedList());
										
					SortedList subSortedList = (SortedList)countList[subArrayKey];
					foreach (string key in subArrayList.Keys)
					{
						// SortedList.Add throws if the same key is added twice for one index.
						subSortedList.Add(key, null);						
					}

					++count;

					if (count >= baseCount) 
						break;

					// String.Replace swaps every "[0]" in the access string for the next index,
					// such as "[1]".
					name = dmanName.Replace(strNumerator, string.Format("[{0}]", count));
				}

				// The cap is lowered to the shortest run seen. If "Items[0].Name" reads 3 items, a
				// later "Items[0].Size" is read for at most 3.
				if (count > 0)
					if (count < (int)resultParamsList[baseName])
						resultParamsList[baseName] = count;

			}
			else
			{
				Module1.GetParameterFromHandler(handler, dmanName, paramsList,null,ref paramValue);
			}
		}

		// Second pass: for each array, index 0 sets the expected number of keys per item, and
		// parameters at any later index with a different number of keys are removed.
		foreach (string baseName in resultParamsList.Keys)
		{
			SubArrayKey subArrayKey = new SubArrayKey(baseName, 0);
			if (!countList.Contains(subArrayKey))
				continue;

			// For example, if index 0 holds 2 keys and index 2 holds 1, the one parameter at index
			// 2 is removed from paramsList.
			int countOfItems = ((SortedList)countList[subArrayKey]).Count;
			int indx = 1;
			subArrayKey.Index = 1;
			// Walks indexes 1, 2, 3 and so on until the first index missing from countList.
			while (countList.ContainsKey(subArrayKey))
			{
				SortedList subSortedarray = (SortedList)countList[subArrayKey];
				if (subSortedarray.Count != countOfItems)
				{
					foreach (string key in subSortedarray.Keys)
					{
						paramsList.Remove(key);						
					}
				}
				++indx;
				subArrayKey.Index = indx;
			}
		}

		//	Build ResultParams array!!
		outParams.Params = new Parameter[paramsList.Count];
		int paramIndex = 0;
		
		// Params are copied in paramsList's sorted key order.
		foreach (Parameter itemParam in paramsList.Values)
			outParams.Params.SetValue(itemParam, paramIndex++);

		return outParams;
	}

	/// <summary>
	/// Builds a reference from the element's model name (null if it has no model) and its ID as a
	/// decimal string; these are the parts GetElementByRef reads back via
	/// UstnLinker.SplitReferenceIntoParts.
	/// </summary>
	private static string GetElementReference(Bentley.Interop.MicroStationDGN.Element in_element)
	{
		string modelName = null;

		ModelReference modelRef = in_element.ModelReference;
		if (null != modelRef)
			modelName = modelRef.Name;

		long elementID = in_element.ID;

		return UstnLinker.CreateReferenceFromParts(modelName, elementID.ToString(), null);
	}

}
#region usage cref="ObbeRix" Addin entry point class
namespace ObbeRix.UstnAddin
{
	/// <summary>
	/// MicroStation main entry point class
	/// </summary>
	/// <remarks>Connects MicroStation keyin strings to class methods.</remarks>
	public class Keyins
	{
		/////////////////////////////////////////////////////////////////////////
		///    Container Command Handler
		/////////////////////////////////////////////////////////////////////////
		public static void Container(string stringIn)
		{
			// If the add-in instance is null the keyin does nothing, and the keyin argument is not
			// passed on; the same holds for every keyin below.
			DMAddin4Ustn addin = DMAddin4Ustn.Instance;
			if (null != addin)
				addin.OnContainerCmd();
		}

		/////////////////////////////////////////////////////////////////////////
		///    Create Block Command Handler
		/////////////////////////////////////////////////////////////////////////
		public static void CreateBlock(string stringIn)
		{
			DMAddin4Ustn addin = DMAddin4Ustn.Instance;
			if (null != addin)
				addin.OnCreateBlockCmd();
		}

		/////////////////////////////////////////////////////////////////////////
		///    Navigator Command Handler
		/////////////////////////////////////////////////////////////////////////
		public static void Navigator(string stringIn)
		{
			DMAddin4Ustn addin = DMAddin4Ustn.Instance;
			if (null != addin)
				addin.OnNavigatorCmd();
		}
		
		/////////////////////////////////////////////////////////////////////////
		///    Commit Command Handler
		/////////////////////////////////////////////////////////////////////////
		public static void Commit(string stringIn)
		{
			DMAddin4Ustn addin = DMAddin4Ustn.Instance;
			if (null != addin)
				addin.OnCommitCmd();
		}
		
		/////////////////////////////////////////////////////////////////////////
		///    Block Type Command Handler
		/////////////////////////////////////////////////////////////////////////
		public static void BlockType(string stringIn)
		{
			DMAddin4Ustn addin = DMAddin4Ustn.Instance;
			if (null != addin)
				addin.OnBlockTypeCmd();
		}
		
		/////////////////////////////////////////////////////////////////////////
		///    Naming Scheme Command Handler
		/////////////////////////////////////////////////////////////////////////
		public static void NamingScheme(string stringIn)
		{
			DMAddin4Ustn addin = DMAddin4Ustn.Instance;
			if (null != addin)
				addin.OnNamingSchemeCmd();
		}

	}
}
#endregion
