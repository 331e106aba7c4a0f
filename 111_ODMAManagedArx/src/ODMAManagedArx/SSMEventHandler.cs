/*
 * Receives sheet set manager events and routes each one to the shared SheetSetMgr passed in at
 * construction, logging what happened through the native ODMA client. Database open, create, close
 * and change events keep the manager's record of databases in step, and sheet add and delete
 * events update its sheet records. Lock and unlock events switch the DMS lock on managed sheet
 * sets, and update events refresh a managed set's local copy. A fixed list of event codes does
 * nothing, and any other code is only logged.
 */
using System;
using Interop.ACSMCOMPONENTS24_1Lib;
using System.Windows.Forms;
using System.IO;

namespace ODMAManagedArx
{
    /// <summary>
    /// Implements the sheet set event sink interface and passes all work to the manager, so it
    /// holds no state beyond that reference.
    /// </summary>
    class SSMEventHandler : IAcSmEvents
    {
        private SheetSetMgr m_manager;

        public SSMEventHandler(SheetSetMgr setManager)
        {
            m_manager = setManager;
        }
        
        #region IAcSmEvents Members

        /// <summary>
        /// Called with the event code and the component that raised it. The whole body sits in one
        /// try block, so a failure in any branch is logged as an error and never reaches the event
        /// source. That includes a null from an "as" cast when comp is not the expected type.
        /// </summary>
        public void OnChanged(AcSmEvent eventcode, IAcSmPersist comp)
        {
            try
            {
                odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Event:" + eventcode.ToString());

                switch (eventcode)
                {
                    // This code is treated as a change to the owning database and passed to the
                    // manager as such.
                    case AcSmEvent.AC_SMEVENT_PERSIST_DO_NOT_DELETE:
                        {
                            m_manager.DatabaseChanged(comp.GetDatabase());
                            break;
                        }


                    case AcSmEvent.AC_SMEVENT_DATABASE_CREATE:
                        {
                            m_manager.CreateDatabase(comp.GetDatabase());
                            odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Database:" + ((comp.GetDatabase() as IAcSmDatabase).GetSheetSet() as IAcSmSheetSet).GetName() + " is created");

                            break;
                        }
                    case AcSmEvent.AC_SMEVENT_DATABASE_OPEN:
                        {
                            m_manager.OpenDatabase(comp.GetDatabase());
                            // Opening a database changes whether the DMS on/off command can run,
                            // so its enabled state is checked again right after the manager
                            // records the open.
                            DmsOnOffCommandHandler.RaiseCanExecuteChanged();
                            odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Database:" + ((comp.GetDatabase() as IAcSmDatabase).GetSheetSet() as IAcSmSheetSet).GetName() + " is opened");
                            break;
                        }
                    case AcSmEvent.AC_SMEVENT_DATABASE_CLOSE:

                        m_manager.CloseDatabase(comp.GetDatabase(), false);
                        // As with open, the command's enabled state is checked again once the
                        // manager has closed the database.
                        DmsOnOffCommandHandler.RaiseCanExecuteChanged();
                        break;

                    case AcSmEvent.AC_SMEVENT_SHEET_ADD:
                        m_manager.AddSheet(comp.GetDatabase(), comp as IAcSmSheet);
                        odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Sheet:" + (comp as IAcSmSheet).GetName() + " is added");
                        break;

                    case AcSmEvent.AC_SMEVENT_SHEET_DELETE:
                        m_manager.DeleteSheet(comp.GetDatabase(), comp as IAcSmSheet);
                        odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Sheet:" + (comp as IAcSmSheet).GetName() + " is deleted");
                        break;

                    case AcSmEvent.AC_SMEVENT_SUBSET_ADD:
                        // Only records the newest subset on the manager; no DMS work happens for
                        // this event.
                        m_manager.LastCreatedSheetset = comp as IAcSmSubset;
                        break;

                    case AcSmEvent.AC_SMEVENT_DATABASE_LOCK_EXT:

                        {
                            // Hooks are registered again on every lock event, whether or not the
                            // database is managed.
                            m_manager.ReRegisterHooks(comp.GetDatabase());
                            if (m_manager.IsManagedDatabse(comp.GetDatabase()))
                            {
                                SheetSetDBDescriptor dbDescr = m_manager.getDatabaseDescrByAcSmDatabase(comp.GetDatabase());
                                odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "SSM# Sheet set locked by app:" + dbDescr.LogingName);

                                // IsLockedByApplication becomes true only when the DMS lock
                                // succeeds. On failure the flag keeps its old value and only a
                                // warning is logged.
                                if (dbDescr.Lock())
                                {
                                    dbDescr.IsLockedByApplication = true;
                                }
                                else
                                {
                                    odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_WARNING, "SSM# Unable to loc sheet set on dms:" + dbDescr.LogingName);
                                }
                            }

                            break;
                        }

                    case AcSmEvent.AC_SMEVENT_DATABASE_UNLOCK_EXT:
                        {
                            // As with locking, hooks are registered again on every unlock event
                            // before the managed check.
                            m_manager.ReRegisterHooks(comp.GetDatabase());
                            if (m_manager.IsManagedDatabse(comp.GetDatabase()))
                            {
                                SheetSetDBDescriptor dbDescr = m_manager.getDatabaseDescrByAcSmDatabase(comp.GetDatabase());
                                // The flag is cleared before the directory change, so the
                                // descriptor shows the unlock even if that change throws.
                                dbDescr.IsLockedByApplication = false;

                                odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "SSM# Sheet set unlocked by app:" + dbDescr.LogingName);

                                // Makes the folder holding the sheet set file the process working
                                // directory, e.g. C:\Sets\a.dst makes C:\Sets current.
                                Directory.SetCurrentDirectory(Path.GetDirectoryName((comp.GetDatabase() as IAcSmDatabase).GetFileName()));
                            }

                            break;
                        }

                    case AcSmEvent.AC_SMEVENT_DATABASE_UPDATED:
                        {
                            if (m_manager.IsManagedDatabse(comp.GetDatabase()))
                            {
                                // The local copy is refreshed only for databases the manager
                                // tracks; unmanaged sets are left alone.
                                m_manager.getDatabaseDescrByAcSmDatabase(comp.GetDatabase()).UpdateLocalCopy();
                            }

                            break;
                        }

                    // These codes do nothing here. Listing them keeps them out of the
                    // unhandled-event log in the default branch.
                    case AcSmEvent.AC_SMEVENT_PERSIST_TO_BE_DELETED:
                    case AcSmEvent.AC_SMEVENT_SHEETSET_NEW:
                    case AcSmEvent.AC_SMEVENT_SUBSET_NEW:
                    case AcSmEvent.AC_SMEVENT_BUILD_SHEETSET_CUSTOM_MENU:
                    case AcSmEvent.AC_SMEVENT_BUILD_SHEET_CUSTOM_MENU:
                    case AcSmEvent.AC_SMEVENT_BUILD_SUBSET_CUSTOM_MENU:
                        break;
                    default:
                        odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_DEBUG, "Unhandled event:" + eventcode.ToString());
                        break;
                }
            }
            catch (Exception ex)
            {
                odmaClient.NativeMethods.writeLogMessage(odmaClient.LOGGER_SEVERITY.LOG_ERROR, "Event handler exception:" +ex.Message);
            }
        }

        #endregion
    }
}
