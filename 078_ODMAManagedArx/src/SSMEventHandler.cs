using System;
using System.Linq;
using Interop.ACSMCOMPONENTS19Lib;

namespace ODMAManagedArx {
	/// <summary>
	/// This class handles the message loop events that are received from the sheetset manager (see SheetSetDBDescriptor.ConnectHook in SheetSetMgr)
	/// Many events have no handlers attached to them yet.
	/// </summary>
	class SSMEventHandler : IAcSmEvents {
		private SheetSetMgr m_manager = null; //parent manager.
		public SSMEventHandler(SheetSetMgr setManager) {
			m_manager = setManager;
		}

		/// <summary>
		/// This method processes change events from the sheetset managger. Which events are processed by it are defined in SheetSetDBDescriptor.ConnectHook
		/// </summary>
		/// <param name="eventcode">The eventcode processed by SheetSetMgr.connectHooks</param>
		/// <param name="comp">The persist item that the event refers to (could be sheet, subet or view or null)</param>
		public void OnChanged(AcSmEvent eventcode, IAcSmPersist comp) {
			try {
				odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Event:" + eventcode.ToString());
				switch (eventcode) {
					case AcSmEvent.AcSmEvent_DatabaseImported:
                        //This occurs after new sheet set selected and created
                        m_manager.DatabaseChanged(comp.GetDatabase());
						break;
					case AcSmEvent.AcSmEvent_DatabaseCreated:
						m_manager.CreateDatabase(comp.GetDatabase());
						odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Database:" + comp.GetDatabase().GetSheetSet().GetName() + " is created");
						break;
					case AcSmEvent.AcSmEvent_fDatabaseOpened:
                        //This occurs after an existing sheet set is opened
						m_manager.OpenDatabase(comp.GetDatabase());
						DmsOnOffCommandHandler.RaiseCanExecuteChanged();
						odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Database:" + comp.GetDatabase().GetSheetSet().GetName() + " is opened");
						break;
					case AcSmEvent.AcSmEvent_DatabaseClosed:
						m_manager.CloseDatabase(comp.GetDatabase(), false);
						DmsOnOffCommandHandler.RaiseCanExecuteChanged();
						break;
					case AcSmEvent.AcSmEvent_SheetAdded:
						m_manager.AddSheet(comp.GetDatabase(), comp as IAcSmSheet);
						odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Sheet:" + (comp as IAcSmSheet).GetName() + " is added");
						break;
					case AcSmEvent.AcSmEvent_SheetDeleted:
						m_manager.DeleteSheet(comp.GetDatabase(), comp as IAcSmSheet);
						odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Sheet:" + (comp as IAcSmSheet).GetName() + " is deleted");
						break;
					case AcSmEvent.AcSmEvent_SubsetCreated:
                        //This occurs after a new subset is created
                        m_manager.LastCreatedSheetset = comp as IAcSmSubset;
						break;
					case AcSmEvent.AcSmEvent_DatabaseLocked:
						m_manager.ReRegisterHooks(comp.GetDatabase());
						if (m_manager.IsManagedDatabse(comp.GetDatabase()) == false) {
							break;
						}
						SheetSetDBDescriptor Descr = m_manager.getDatabaseDescrByAcSmDatabase(comp.GetDatabase());
						odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "SSM# Sheet set locked by app:" + Descr.LogingName);
						if (Descr.Lock() == true) {
							Descr.IsLockedByApplication = true;
						}
						else {
							odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_WARNING, "SSM# Unable to loc sheet set on dms:" + Descr.LogingName);
						}
						break;
					case AcSmEvent.AcSmEvent_DatabaseUnlocked:
						m_manager.ReRegisterHooks(comp.GetDatabase());
						if (m_manager.IsManagedDatabse(comp.GetDatabase()) == false) {
							break;
						}
                        Descr = m_manager.getDatabaseDescrByAcSmDatabase(comp.GetDatabase());
                        Descr.IsLockedByApplication = false;
						odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "SSM# Sheet set unlocked by app:" + Descr.LogingName);
                        System.IO.Directory.SetCurrentDirectory(System.IO.Path.GetDirectoryName(comp.GetDatabase().GetFileName()));
						break;
					case AcSmEvent.AcSmEvent_PWProjectMonikerChanged:
						if (m_manager.IsManagedDatabse(comp.GetDatabase()) == false) {
							break;
						}
						SheetSetDBDescriptor _dbCEvents = m_manager.getDatabaseDescrByAcSmDatabase(comp.GetDatabase());
						_dbCEvents.UpdateLocalCopy();
						break;
					case AcSmEvent.AcSmEvent_SubsetModif:
						break;
					case AcSmEvent.AcSmEvent_SheetMoved:
						break;
					case AcSmEvent.AcSmEvent_SheetCopied:
						break;
					case AcSmEvent.AcSmEvent_SheetModif:
						break;
					case AcSmEvent.AcSmEvent_SheetRenamed:
						break;
					case AcSmEvent.AcSmEvent_CustomPropertiesChanged:
						break;
					default:
						odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Unhandled event:" + eventcode.ToString());
						break;
				}
			}
			catch (Exception ex) {
				odmaClient.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_ERROR, "Event handler exception:" + ex.Message);
			}
		}
	}
}
