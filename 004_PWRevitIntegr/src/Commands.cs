/*
 * Maps Revit command identifiers to command objects, so that an incoming command can be looked up
 * and run. The identifiers are numeric window-message ids and string ribbon ids. Each CommandBase
 * carries the ids it handles: a set of numeric ids, and a dictionary from each handled string id
 * to the string id it executes. CommandsRegistry.Initialize creates one instance of each command
 * type and indexes it in two static dictionaries, under every numeric and string id it declares.
 * HasCommand and GetCommand then resolve an id to that shared instance, so Initialize must run
 * before any lookup, since both dictionaries start empty.
 */
#region Namespaces

using System;
using System.Collections.Generic;
using System.Resources;
using System.Windows.Forms;

using Autodesk.Revit;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;

#endregion

namespace PWRevitIntegr
{
    #region CommandBase
    /// <summary>
    /// CommandBase class.
    /// Contains handled RevitCommandId (or several) and ExecutedRibbonCommandId
    /// </summary>

     public class CommandBase : IExternalCommand
    {
        #region Class Implementation

        /// <summary>
        /// Registers one numeric id and one string id. strExecutedCommandId is stored as the value
        /// for strCommandId, so HandledRibbonCommands maps the handled id to the id that gets run.
        /// </summary>
        public CommandBase(int WmCommandId, string strCommandId, string strExecutedCommandId)
        {
            InitCommands( WmCommandId, strCommandId, strExecutedCommandId);
        }
        
        /// <summary>
        /// Same as the three-argument form, with the string id mapped to itself, e.g.
        /// "ID_REVIT_FILE_SAVE" -&gt; "ID_REVIT_FILE_SAVE".
        /// </summary>
        public CommandBase(int WmCommandId, string strCommandId )
        {
            InitCommands(WmCommandId, strCommandId, strCommandId);
        }
        
        /// <summary>
        /// Leaves both id collections null. A subclass using it must call AddCommands before the
        /// instance reaches CommandsRegistry.AddCommand, which enumerates both collections, and
        /// before ExecutedRibbonCommand or HandledRibbonCommand are read.
        /// </summary>
        public CommandBase()
        {
        }

        #endregion

        #region Fields

        /// <summary>
        /// Numeric ids, kept free of duplicates; since it is a list, each Contains check is linear
        /// in its length.
        /// </summary>
        protected List<int>    m_WmCommandIds;
        /// <summary>
        /// Key is a handled string id and value is the string id executed for it; several keys may
        /// share one value.
        /// </summary>
        protected Dictionary<string, string>    m_strCommandIds;
        #endregion

        #region  Methods
        
        /// <summary>
        /// Creates the collections only when they are still null, so this can be combined with
        /// AddCommands on the same instance without losing earlier ids.
        /// </summary>
        private void InitCommands( int WmCommandId, string strCommandId, string strExecutedCommandId )
        {
            if ( null == m_WmCommandIds )
                m_WmCommandIds = new List<int>();
            if ( null == m_strCommandIds )
                m_strCommandIds = new Dictionary<string,string>();

            // Duplicates are ignored: a repeated numeric id is not added twice, and a string id
            // already present keeps its first executed id instead of being overwritten.
            if ( !m_WmCommandIds.Contains(WmCommandId) )
                m_WmCommandIds.Add( WmCommandId );
            if ( !m_strCommandIds.ContainsKey(strCommandId) )
                m_strCommandIds.Add(strCommandId, strExecutedCommandId);
       }

       /// <summary>
       /// Bulk form of InitCommands that maps every string id in strCommandIds to the single
       /// strExecutedCommandId. Both arrays must be non-null because their Length is read; an empty
       /// array adds nothing.
       /// </summary>
       protected void AddCommands( int[] WmCommandIds, string[] strCommandIds, string strExecutedCommandId )
       {
            if ( null == m_WmCommandIds )
                m_WmCommandIds = new List<int>();
            if ( null == m_strCommandIds )
                m_strCommandIds = new Dictionary<string,string>();
            
            for( int i =0; i < WmCommandIds.Length; i++ )
            {
                if ( !m_WmCommandIds.Contains( WmCommandIds[i] ) )
                        m_WmCommandIds.Add( WmCommandIds[i] );
            }    
            
            for( int i =0; i < strCommandIds.Length; i++ )
            {
                if( !m_strCommandIds.ContainsKey(strCommandIds[i]) )
                     m_strCommandIds.Add(strCommandIds[i], strExecutedCommandId);
            }
        }

        /// <summary>
        /// Executes the command. The base implementation does nothing and returns Failed.
        /// </summary>
        /// <returns></returns>
        virtual public Autodesk.Revit.UI.Result Execute()
        {
            return Autodesk.Revit.UI.Result.Failed;
        }

        /// <summary>
        /// IExternalCommand entry point. The command data, message and element set are not passed
        /// on, so subclasses supply behaviour by overriding the parameterless Execute.
        /// </summary>
        virtual public Autodesk.Revit.UI.Result Execute(ExternalCommandData pCommandData, ref string pMessage, ElementSet pElements)
        {
            return Execute();
        }
        #endregion

        #region Properties
        public List<int> HandledWMCommands { get { return m_WmCommandIds; } }
        public Dictionary<string, string> HandledRibbonCommands { get { return m_strCommandIds; } }
        /// <summary>
        /// Returns the first value the dictionary's enumerator yields, or null when no string id is
        /// registered. With a single registered id this is simply that id's executed id.
        /// </summary>
        public string  ExecutedRibbonCommand
        {
            get {
                string res = null;
                Dictionary<string, string>.ValueCollection.Enumerator enumAllValues = m_strCommandIds.Values.GetEnumerator();
                if (enumAllValues.MoveNext())
                    res = enumAllValues.Current;
                return res;
            }
        }
        /// <summary>
        /// Counterpart of ExecutedRibbonCommand for keys: returns the first handled string id
        /// enumerated, or null when the dictionary is empty.
        /// </summary>
        public string HandledRibbonCommand
        {
            get
            {
                string res = null;
                Dictionary<string, string>.KeyCollection.Enumerator enumAllValues = m_strCommandIds.Keys.GetEnumerator();
                if (enumAllValues.MoveNext())
                    res = enumAllValues.Current;
                return res;
            }
        }
        #endregion
    }
    
    #endregion

    #region Commands registry

    /// <summary>
    /// Process-wide static lookup from command ids to the CommandBase instances created in
    /// Initialize.
    /// </summary>
    public class CommandsRegistry
    {
        static Dictionary<int, CommandBase> m_CommandsByCommandID = new Dictionary<int,CommandBase>();
        static Dictionary<string, CommandBase> m_CommandsByStringID = new Dictionary<string,CommandBase>();

        /// <summary>
        /// Indexes one command under every id it declares. The first command registered for an id
        /// wins and later commands claiming the same id are skipped without notice, so the call
        /// order in Initialize decides any conflict.
        /// </summary>
        private static void AddCommand( CommandBase command )
        {
            foreach(int id in command.HandledWMCommands )
            {
                // Numeric id 0 is never indexed, so HasCommand(0) stays false.
                if ( 0 != id && !m_CommandsByCommandID.ContainsKey(id) )
                    m_CommandsByCommandID.Add( id, command );
            }

            Dictionary<string, string>.KeyCollection.Enumerator enumAllValues = command.HandledRibbonCommands.Keys.GetEnumerator();
            while (enumAllValues.MoveNext())
            {
                string s = enumAllValues.Current;
                // Empty strings and the marker "USE_WM_COMMAND_STRCMD" are not indexed. Commands
                // declaring only that marker, such as SaveToFamilyCmd, can therefore be reached
                // only through their numeric id.
                if (("" != s) && ("USE_WM_COMMAND_STRCMD" != s) && !m_CommandsByStringID.ContainsKey(s))
                    m_CommandsByStringID.Add(s, command);
            }
        }

        /// <summary>
        /// Creates one instance per command type. A second call builds new instances, but because
        /// existing keys are skipped the lookups keep returning the instances from the first call.
        /// </summary>
        public static void Initialize( )
        {
            AddCommand( new NewProject() );
            AddCommand( new NewFamily() );
            AddCommand( new NewConceptualMass() );
            AddCommand( new NewTitleBlock() );
            AddCommand( new NewAnnSymbol());
           
            AddCommand( new LoadFamilyCmd());
            AddCommand( new LoadFamilyGRPCmd());
            AddCommand( new SaveToFamilyCmd());
            AddCommand( new SaveAsViewCmd());
            AddCommand( new SaveAsViewMenuCmd());
            AddCommand( new SaveToFamilyGRPCmd());
            AddCommand( new SaveToFamilyMenuCmd());
            AddCommand( new SaveToFamilyGRPMenuCmd());

            AddCommand( new ReloadFamilyCmd());
            AddCommand( new ReloadFamilyGRPCmd());
             
            AddCommand( new AttachCadReference());
            AddCommand( new AttachReference());

            AddCommand( new SaveToCentral());
            AddCommand( new SyncWithCentral());
            AddCommand( new ReloadLatest());
            
            AddCommand( new AttachDWFReference());

            AddCommand( new SaveCmd());
            AddCommand( new ManageLinks());
            AddCommand( new OpenRevitFileCmd());
            AddCommand( new OpenFamilyFileCmd());
            AddCommand( new ImportImage());
            AddCommand( new InsertViews());
            AddCommand( new InsertViews2D());
            AddCommand( new Worksets());
            AddCommand( new EditingRequests());
            AddCommand( new RelinquishAllMine());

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

            // The three decal commands are registered only when Decals.IsDecalsSupported is true;
            // otherwise their ids are absent and HasCommand returns false for them.
            if (PWRevitIntegr.Decals.IsDecalsSupported)
            {
                AddCommand(new DecalTypes());
                AddCommand(new PlaceDecal());
                AddCommand(new TransferStandards());
            }
        }

        /// <summary>
        /// Throws KeyNotFoundException for an unregistered id and ArgumentNullException for null,
        /// so check with HasCommand first.
        /// </summary>
        public static CommandBase GetCommand(String CommandId)
        {
            return m_CommandsByStringID[ CommandId ];
        }

        public static CommandBase GetCommand(int CommandId )
        {
            return m_CommandsByCommandID[ CommandId ];
        }

        /// <summary>
        /// Unlike GetCommand, returns false for null or empty input instead of throwing.
        /// </summary>
        public static bool HasCommand(String CommandId)
        {
            return (!String.IsNullOrEmpty( CommandId ) && m_CommandsByStringID.ContainsKey( CommandId ));
        }

        public static bool HasCommand(int CommandId)
        {
            return m_CommandsByCommandID.ContainsKey(CommandId);
        }
    }

    #endregion
}
