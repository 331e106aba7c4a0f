/*
 * Builds two static lookup tables from command objects. Initialize constructs each command, and
 * AddCommand indexes it by every WM id and every ribbon key it handles. GetCommand and HasCommand
 * then query those tables, and RibbonCommandIds exposes the string keys. The tables start empty,
 * so Initialize must run before any lookup. When two commands claim the same id, the first one
 * registered keeps it.
 */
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
	#region Class CommandsRegistry
	/// <summary>
	/// Static commands registry
	/// Data driven regitration of commands
	/// Avoids rewriting code wrapping new UI items
	/// </summary>
	public class CommandsRegistry
	{
		//A static members

		//The command ids of methods handled by Slave...
		static Dictionary<Int32, CommandBase> m_CommandsByCommandID = new Dictionary<Int32, CommandBase>();
		/// <summary>
		/// Maps a ribbon command id to its command object, not to the executed id stored in that
		/// command's HandledRibbonCommands map.
		/// </summary>
		static Dictionary<string, CommandBase> m_CommandsByStringID = new Dictionary<string, CommandBase>();

		//Each command from the complete list
		static void AddCommand(CommandBase command)
		{
			//WM command id's
			foreach (Int32 commandId in command.HandledWMCommands)
			{
				// Zero ids are skipped. An id already taken by an earlier command stays with that
				// command, so the later duplicate is ignored silently rather than throwing.
				if (0 != commandId && !m_CommandsByCommandID.ContainsKey(commandId))
					m_CommandsByCommandID.Add(commandId, command);
			}
			//Ribbon commands
			foreach (string strCommandId in command.HandledRibbonCommands.Keys)
			{
				// Empty keys and the USE_WM_COMMAND_STRCMD placeholder are not indexed. Commands
				// built with either one, such as SaveToFamilyCmd or the SaveAs family, can only be
				// reached through their WM id.
				if ("" != strCommandId && "USE_WM_COMMAND_STRCMD" != strCommandId && !m_CommandsByStringID.ContainsKey(strCommandId))
					m_CommandsByStringID.Add(strCommandId, command);
			}
		}

		/// <summary>
		/// Registration order is meaningful, because AddCommand gives any id that is already taken
		/// to the command added earlier.
		/// </summary>
		public static void Initialize()
		{
			//Files Commands
			AddCommand(new NewProject());
			AddCommand(new NewFamily());
			AddCommand(new NewConceptualMass());
			AddCommand(new NewTitleBlock());
			AddCommand(new NewAnnSymbol());

			AddCommand(new LoadFamilyCmd());
			AddCommand(new LoadFamilyGRPCmd());
			AddCommand(new SaveToFamilyCmd());
			AddCommand(new SaveAsViewCmd());
			AddCommand(new SaveAsViewMenuCmd());
						AddCommand(new SaveToFamilyGRPCmd());
						AddCommand(new SaveToFamilyMenuCmd());
			AddCommand(new SaveToFamilyGRPMenuCmd());

			AddCommand(new ReloadFamilyCmd());
			AddCommand(new ReloadFamilyGRPCmd());

			AddCommand(new AttachCadReference());
			AddCommand(new AttachReference());
			AddCommand(new SaveToCentral());
			AddCommand(new SyncWithCentral());
			AddCommand(new ReloadLatest());
			AddCommand(new AttachDWFReference());
			
			AddCommand(new SaveCmd());
			AddCommand(new ManageLinks());
			AddCommand(new OpenRevitFileCmd());
			AddCommand(new OpenFamilyFileCmd());

			AddCommand(new AttachImage());
			AddCommand(new AttachPDF());			
			AddCommand(new InsertViews());
			AddCommand(new InsertViews2D());
			AddCommand(new Worksets());
			AddCommand(new EditingRequests());
			AddCommand(new RelinquishAllMine());

			AddCommand(new ExportDXF());
			AddCommand(new ExportDGN());
			AddCommand(new ExportCAD());
			AddCommand(new ExportBuilding());
			AddCommand(new ExportSAT());
			AddCommand(new ExportFBX());
			AddCommand(new ExportIFC());
			AddCommand(new ExportToImage());
			AddCommand(new ExportDWF());
			AddCommand(new ExportGBXML());
			AddCommand(new ExportOptionsIFC());
			AddCommand(new ExportLayers());
			AddCommand(new ExportLayersDGN());
			

			AddCommand(new ImportCAD());			
						
			AddCommand(new SaveAsProject());
			AddCommand(new SaveAsFamily());
			AddCommand(new SaveAsTemplate());
			AddCommand(new OpenProjectFileCmd());

			AddCommand(new MakeElementEditable());
			AddCommand(new MakeWorksetEditable());
			AddCommand(new DuplicateViewAsDependent());
			AddCommand(new DeleteView());
			AddCommand(new RenameElement());
			AddCommand(new MakeFamilyElementEditable());
			AddCommand(new ReloadFrom());

			AddCommand(new NewSheet());

			AddCommand(new MaterialsCmd());
			AddCommand(new MaterialLibCmd());
			AddCommand(new FillPatternsCmd());
			AddCommand(new RevitOptionsCmd());

						AddCommand(new ImportGbXMLCmd());
			AddCommand(new RenderCmd());

			AddCommand(new OpenADSKCmd());
			AddCommand(new OpenIFCCmd());

			AddCommand(new ProjectBrowserSwithCmd());

			AddCommand(new ImportIFCOptionsCmd());

			AddCommand(new EditGroupCmd());

			AddCommand(new EditSharedParametersCmd());
			AddCommand(new ProjectParametersCmd());
						AddCommand(new FamilyTypesCmd());
			AddCommand(new ExportFamTypes());
			AddCommand(new ImportFamTypes());

			//The decals are available only when supported
			if (Decals.IsDecalsSupported == true)
            {
				// These three commands are added only when decals are supported; otherwise
				// HasCommand returns false for their ids.
				AddCommand(new DecalTypes());
				AddCommand(new PlaceDecal());
				AddCommand(new TransferStandards());
			}

			AddCommand(new AttachIFCReference());

			AddCommand(new ModifyCmd());
			AddCommand(new ManageImages());

			AddCommand(new Collaborate());
		}

		//Get the command by ID
		public static CommandBase GetCommand(string CommandId)
		{
			// The dictionary indexer throws KeyNotFoundException for an unregistered id, so call
			// HasCommand first.
			return m_CommandsByStringID[CommandId];
		}

		public static CommandBase GetCommand(Int32 CommandId)
		{
			// Like the string overload, this throws for an id that is not registered, including
			// zero, which AddCommand never stores.
			return m_CommandsByCommandID[CommandId];
		}

		//The ribbon command ids of the registered commands
		public static ICollection<string> RibbonCommandIds
		{
			// Returns the dictionary's live key collection, so it reflects commands registered
			// after it was read.
			get { return m_CommandsByStringID.Keys; }
		}

		//Check exisitance of the command
		public static bool HasCommand(string CommandId)
		{
			// A null or empty id returns false before the lookup, which would otherwise throw on
			// null.
			return !string.IsNullOrEmpty(CommandId) ? m_CommandsByStringID.ContainsKey(CommandId) : false;
		}
		public static bool HasCommand(Int32 CommandId)
		{
			// Zero is never stored, so HasCommand(0) always returns false.
			return m_CommandsByCommandID.ContainsKey(CommandId);
		}

	}
	#endregion
}
