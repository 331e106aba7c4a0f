// Stand-in for the CAD host's sheet-set manager type library (Interop.ACSMCOMPONENTS24_1Lib): its interfaces, and
// plain in-memory classes for the objects that the plug-in creates itself (the manager, file references, property
// values). A sheet set keeps its sheets in its .dst file (AcSmClasses.cs).
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Interop.ACSMCOMPONENTS24_1Lib
{
    public interface IAcSmObjectId
    {
        string GetHandle();
    }

    public interface IAcSmPersist
    {
        AcSmDatabase GetDatabase();
        IAcSmPersist GetOwner();
        void InitNew(IAcSmPersist owner);
        IAcSmObjectId GetObjectId();
    }

    public interface IAcSmCustomPropertyValue : IAcSmPersist
    {
        object GetValue();
        void SetValue(object value);
        PropertyFlags GetFlags();
        void SetFlags(PropertyFlags flags);
    }

    public interface IAcSmEnumProperty
    {
        void Next(ref string propName, ref AcSmCustomPropertyValue ppValue);
    }

    public interface IAcSmCustomPropertyBag : IAcSmPersist
    {
        AcSmCustomPropertyValue GetProperty(string name);
        void SetProperty(string name, AcSmCustomPropertyValue value);
        IAcSmEnumProperty GetPropertyEnumerator();
    }

    public interface IAcSmComponent : IAcSmPersist
    {
        string GetName();
        void SetName(string name);
        string GetDesc();
        void SetDesc(string desc);
        AcSmCustomPropertyBag GetCustomPropertyBag();
    }

    public interface IAcSmFileReference : IAcSmPersist
    {
        string GetFileName();
        void SetFileName(string fileName);
    }

    public interface IAcSmAcDbObjectReference : IAcSmFileReference
    {
        string GetName();
    }

    public interface IAcSmAcDbLayoutReference : IAcSmAcDbObjectReference
    {
    }

    public interface IAcSmAcDbViewReference : IAcSmAcDbObjectReference
    {
    }

    public interface IAcSmAcDbBlockRecordReference : IAcSmAcDbObjectReference
    {
    }

    public interface IAcSmEnumComponent
    {
        IAcSmComponent Next();
    }

    public interface IAcSmEnumSheetView
    {
        AcSmSheetView Next();
    }

    public interface IAcSmEnumAcDbBlockRecordReference
    {
        AcSmAcDbBlockRecordReference Next();
    }

    public interface IAcSmEnumFileReference
    {
        IAcSmFileReference Next();
    }

    public interface IAcSmEnumDatabase
    {
        AcSmDatabase Next();
    }

    public interface IAcSmViewCategory : IAcSmComponent
    {
    }

    public interface IAcSmSheetView : IAcSmComponent
    {
        IAcSmViewCategory GetCategory();
        IAcSmAcDbViewReference GetNamedView();
    }

    public interface IAcSmSheetViews : IAcSmComponent
    {
        IAcSmEnumSheetView GetEnumerator();
    }

    public interface IAcSmSheet : IAcSmComponent
    {
        IAcSmAcDbLayoutReference GetLayout();
        string GetNumber();
        void SetNumber(string number);
        string GetTitle();
        IAcSmSheetViews GetSheetViews();
    }

    public interface IAcSmSubset : IAcSmComponent
    {
        IAcSmEnumComponent GetSheetEnumerator();
        AcSmAcDbLayoutReference GetDefDwtLayout();
        void SetDefDwtLayout(AcSmAcDbLayoutReference layout);
        AcSmFileReference GetNewSheetLocation();
        void SetNewSheetLocation(IAcSmFileReference location);
        bool GetPromptForDwt();
        void GetDirectlyOwnedObjects(out object[] objects);
        AcSmSheet ImportSheet(IAcSmAcDbLayoutReference layout);
        void RemoveSheet(AcSmSheet sheet);
    }

    public interface IAcSmCalloutBlocks : IAcSmComponent
    {
        IAcSmEnumAcDbBlockRecordReference GetEnumerator();
    }

    public interface IAcSmResources : IAcSmComponent
    {
        IAcSmEnumFileReference GetEnumerator();
        void Add(IAcSmFileReference resource);
    }

    public interface IAcSmPublishOptions : IAcSmPersist
    {
        AcSmFileReference GetDefaultOutputdir();
        void SetDefaultOutputdir(AcSmFileReference dir);
        bool GetDwfType();
        int GetEplotFormat();
        bool GetPromptForName();
    }

    public interface IAcSmEvents
    {
        void OnChanged(AcSmEvent ev, IAcSmPersist comp);
    }

    public interface IAcSmSheetSet : IAcSmSubset
    {
        IAcSmCalloutBlocks GetCalloutBlocks();
        IAcSmFileReference GetAltPageSetups();
        void SetAltPageSetups(IAcSmFileReference pageSetups);
        AcSmAcDbBlockRecordReference GetDefLabelBlk();
        void SetDefLabelBlk(AcSmAcDbBlockRecordReference block);
        IAcSmResources GetResources();
        IAcSmPublishOptions GetPublishOptions();
        int Register(IAcSmEvents eventHandler);
        void Unregister(int cookie);
    }

    public interface IAcSmDatabase : IAcSmComponent
    {
        string GetFileName();
        AcSmSheetSet GetSheetSet();
        AcSmLockStatus GetLockStatus();
        void LockDb(object db);
        void UnlockDb(object db, bool commit);
        string GetDbVersion();
        int Register(IAcSmEvents eventHandler);
        void Unregister(int cookie);
    }

    public interface IAcSmSheetSetMgr
    {
        AcSmDatabase OpenDatabase(string fileName, bool failIfAlreadyOpen);
        AcSmDatabase FindOpenDatabase(string fileName);
        void Close(AcSmDatabase db);
        void CloseAll();
        IAcSmEnumDatabase GetDatabaseEnumerator();
        int Register(IAcSmEvents eventHandler);
        void Unregister(int cookie);
    }
    /// <summary>
    /// Through CoClass, new AcSmDatabase() gives an in-memory AcSmDatabaseClass with no file name,
    /// which never writes a file; the host's type library makes a COM database instead.
    /// </summary>
    [ComImport, Guid("A0C5F001-0000-4000-8000-000000000000"), CoClass(typeof(AcSmDatabaseClass))]
    public interface AcSmDatabase : IAcSmDatabase
    {
    }

    [ComImport, Guid("A0C5F002-0000-4000-8000-000000000000"), CoClass(typeof(AcSmSheetSetClass))]
    public interface AcSmSheetSet : IAcSmSheetSet
    {
    }

    [ComImport, Guid("A0C5F00A-0000-4000-8000-000000000000"), CoClass(typeof(AcSmSheetClass))]
    public interface AcSmSheet : IAcSmSheet
    {
    }

    /// <summary>
    /// Through CoClass, new AcSmSheetSetMgr() in C# builds this stub's managed
    /// AcSmSheetSetMgrClass, whereas the host's type library creates its COM sheet-set manager.
    /// </summary>
    [ComImport, Guid("A0C5F003-0000-4000-8000-000000000000"), CoClass(typeof(AcSmSheetSetMgrClass))]
    public interface AcSmSheetSetMgr : IAcSmSheetSetMgr
    {
    }

    [ComImport, Guid("A0C5F004-0000-4000-8000-000000000000"), CoClass(typeof(AcSmFileReferenceClass))]
    public interface AcSmFileReference : IAcSmFileReference
    {
    }

    [ComImport, Guid("A0C5F005-0000-4000-8000-000000000000"), CoClass(typeof(AcSmCustomPropertyValueClass))]
    public interface AcSmCustomPropertyValue : IAcSmCustomPropertyValue
    {
    }

    [ComImport, Guid("A0C5F006-0000-4000-8000-000000000000"), CoClass(typeof(AcSmCustomPropertyBagClass))]
    public interface AcSmCustomPropertyBag : IAcSmCustomPropertyBag
    {
    }

    [ComImport, Guid("A0C5F007-0000-4000-8000-000000000000"), CoClass(typeof(AcSmSheetViewClass))]
    public interface AcSmSheetView : IAcSmSheetView
    {
    }

    [ComImport, Guid("A0C5F008-0000-4000-8000-000000000000"), CoClass(typeof(AcSmAcDbLayoutReferenceClass))]
    public interface AcSmAcDbLayoutReference : IAcSmAcDbLayoutReference
    {
    }

    [ComImport, Guid("A0C5F009-0000-4000-8000-000000000000"), CoClass(typeof(AcSmAcDbBlockRecordReferenceClass))]
    public interface AcSmAcDbBlockRecordReference : IAcSmAcDbBlockRecordReference
    {
    }

    [ComImport, Guid("A0C5F00A-0000-4000-8000-000000000000"), CoClass(typeof(AcSmPublishOptionsClass))]
    public interface AcSmPublishOptions : IAcSmPublishOptions
    {
    }

    public enum AcSmEvent
    {
        AC_SMEVENT_DATABASE_CREATE = 1, AC_SMEVENT_DATABASE_OPEN = 2, AC_SMEVENT_DATABASE_CLOSE = 3,
        AC_SMEVENT_DATABASE_UPDATED = 4, AC_SMEVENT_DATABASE_LOCK_EXT = 5, AC_SMEVENT_DATABASE_UNLOCK_EXT = 6,
        AC_SMEVENT_SHEETSET_NEW = 7, AC_SMEVENT_SHEET_ADD = 8, AC_SMEVENT_SHEET_DELETE = 9, AC_SMEVENT_SUBSET_NEW = 10,
        AC_SMEVENT_SUBSET_ADD = 11, AC_SMEVENT_PERSIST_TO_BE_DELETED = 12, AC_SMEVENT_PERSIST_DO_NOT_DELETE = 13,
        AC_SMEVENT_BUILD_SHEETSET_CUSTOM_MENU = 14, AC_SMEVENT_BUILD_SUBSET_CUSTOM_MENU = 15, AC_SMEVENT_BUILD_SHEET_CUSTOM_MENU = 16
    }

    [Flags]
    public enum PropertyFlags { EMPTY = 0, CUSTOM_SHEETSET_PROP = 1, CUSTOM_SHEET_PROP = 2, IS_CHILD = 4, kPropertyViewable = 8 }

    public enum AcSmLockStatus
    {
        AcSmLockStatus_UnLocked = 0, AcSmLockStatus_Locked_Local = 1, AcSmLockStatus_Locked_Remote = 2,
        AcSmLockStatus_Locked_ReadOnly = 4, AcSmLockStatus_Locked_NotConnected = 8, AcSmLockStatus_Locked_AccessDenied = 16
    }
}
