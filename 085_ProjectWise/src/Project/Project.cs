/*
 * Reads project rows from native data buffers. Buffer can select every project, a filtered set
 * under a parent given by numeric id or GUID (with a name and a recursive option) through
 * DmsSelect, or a single project by id. Its getters map each project property id to a typed value.
 * Properties is a lazy per-row view over a shared Buffer.
 */
using System;
using static ProjectWise.NativeMethods;

namespace ProjectWise.Project
{
    public sealed partial class Buffer : ProjectWise.Buffer
    {
        internal unsafe Buffer() : base(Select(SelectType.Project))
        {
        }
        
        internal unsafe Buffer(Datasource ds, int parentProjId, string name, bool recursive)
            : base(DmsSelect(ds, parentProjId, name, recursive))
        {
        }
        
        internal unsafe Buffer(Datasource ds, Guid parentProjId, string name, bool recursive)
            : base(DmsSelect(ds, parentProjId, name, recursive))
        { }

        /// <summary>
        /// Selects the buffer for one project id; a null result follows the base rules for
        /// NOT_FOUND and None.
        /// </summary>
        internal unsafe Buffer(int proj) : base(aaApi_SelectProjectDataBuffer(proj))
        {
        }

        public int GetId(uint ulIdx)
        {
            return GetNumericProperty((int)Property.Id, ulIdx);
        }

        public Guid GetGuid(uint ulIdx)
        {
            return GetGuidProperty((int)Property.ProjGuid, ulIdx);
        }

        public String GetName(uint ulIdx)
        {
            return GetStringProperty((int)Property.Name, ulIdx);
        }

        public String GetDescription(uint ulIdx)
        {
            return GetStringProperty((int)Property.Desc, ulIdx);
        }

        /// <summary>
        /// Takes a row index, so it overloads object.GetType() instead of hiding it.
        /// </summary>
        public Project.Type GetType(uint ulIdx)
        {
            return (Project.Type)GetNumericProperty((int)Property.Type, ulIdx);
        }

        public int GetStorageId(uint ulIdx)
        {
            return GetNumericProperty((int)Property.StorageID, ulIdx);
        }

        public int GetEnvironmentId(uint ulIdx)
        {
            return GetNumericProperty((int)Property.EnvironmentID, ulIdx);
        }

        public int GetWorkflowId(uint ulIdx)
        {
            return GetNumericProperty((int)Property.WorkflowID, ulIdx);
        }

        public int GetManagerId(uint ulIdx)
        {
            return GetNumericProperty((int)Property.ManagerID, ulIdx);
        }

        public ManagerType GetManagerType(uint ulIdx)
        {
            return (ManagerType)GetNumericProperty((int)Property.MgrType, ulIdx);
        }

        internal int GetFlags(uint ulIdx)
        {
            return GetNumericProperty((int)Property.Flags, ulIdx);
        }

        /// <summary>
        /// Native property ids for project rows; the values are not in declaration order.
        /// </summary>
        public enum Property
        {
            Id = 1, VersionNo = 2, ManagerID = 3, StorageID = 4,
            CreatorID = 5, UpdaterID = 6, WorkflowID = 7,
            StateID = 8, Type = 9, ArchiveID = 10, IsParent = 11,
            Name = 12, Desc = 13, Code = 14, Version = 15, CreateTime = 16,
            UpdateTime = 17, Access = 24, MgrType = 23, ParentID = 22,
            EnvironmentID = 21, ProjGuid = 25, PprjGuid = 26, WSpaceProfID = 27,
            ComponentClassID = 28, LocationID = 29, ComponentInstanceID = 31,
            LocationSource = 32, Flags = 30
        }
    }

    public partial class Properties
    {
        internal readonly Buffer Buff;
        internal readonly uint Idx;

        internal Properties(Buffer buffer, uint idx)
        {
            Buff = buffer;
            Idx = idx;
        }

        /// <summary>
        /// Combines the row's numeric id and its GUID into a single ProjectId.
        /// </summary>
        public ProjectId Id
        {
            get
            {
                Guid ProjectGuid = Buff.GetGuid(Idx);
                return new ProjectId(Buff.GetId(Idx), ProjectGuid);
            }
        }

        public String Name
        {
            get
            {
                return Buff.GetName(Idx);
            }
        }

        public String Description
        {
            get
            {
                return Buff.GetDescription(Idx);
            }
        }

        public Project.Type Type
        {
            get
            {
                return Buff.GetType(Idx);
            }
        }

        public Int32 StorageId
        {
            get
            {
                return Buff.GetStorageId(Idx);
            }
        }

        public Int32 EnvironmentId
        {
            get
            {
                return Buff.GetEnvironmentId(Idx);
            }
        }
        public ManagerType ManagerType
        {
            get
            {
                return Buff.GetManagerType(Idx);
            }
        }
        public int WorkflowId
        {
            get
            {
                return Buff.GetWorkflowId(Idx);
            }
        }
        public int ManagerId
        {
            get
            {
                return Buff.GetManagerId(Idx);
            }
        }
        /// <summary>
        /// Tests bit 2 of Flags: with Flags 5 (binary 101), shifting right by two leaves 1, so it
        /// returns true; with Flags 3 (binary 011) it leaves 0, so it returns false.
        /// </summary>
        public bool IsConnected
        {
            get
            {
                return (0 != ((Buff.GetFlags(Idx) >> 2) & 1));
            }
        }
    }
}
