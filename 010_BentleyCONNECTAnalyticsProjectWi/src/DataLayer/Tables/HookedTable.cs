/*
 * Describes one table that the plugin tracks: its name, id columns, trigger and stored-procedure
 * needs, ignored columns and several flags, all fixed by the constructor and read-only afterwards.
 * The constructor fills any omitted optional settings from the id columns and the guid flag. It
 * also rejects guid-based ids that span more than one column.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables
{
    public class HookedTable
    {
        public HookedTable(
            string name,
            string[] idCols,
            bool isIdByGuid,
            bool isDynamic = false,
            RequiredTriggers neededTriggers = RequiredTriggers.Regular,
            StoredProcedureType storedProcedureType = StoredProcedureType.SnapshotAndEnqueue,
            IEnumerable<string> ignoredColumns = null,
            bool isByForeignGuid = false,
            bool missingTable = false,
            bool isBaseOriginal = true,
            bool isTimeUtc = false,
            bool[] isIdColGuid = null,
            bool isPseudoTable = false,
            SortingColumn[] idColsForInventory = null,
            string[] essentialCols = null)
        {
            MissingTable = missingTable;
            // A missing table is never treated as base-original, whatever the caller passes; this
            // must be set before the inventory-column default below, which reads IsBaseOriginal.
            IsBaseOriginal = missingTable ? false : isBaseOriginal;
            IsByForeignGuid = isByForeignGuid;
            StoredProcType = storedProcedureType;
            Name = name;
            IdCols = idCols;
            // By default every id column gets the same guid flag, e.g. idCols {"a","b"} with
            // isIdByGuid false gives {false,false}.
            IsIdColGuid = isIdColGuid ?? IdCols.Select(c => isIdByGuid).ToArray();
            IsIdByGuid = isIdByGuid;
            // Default inventory ordering is ascending on each id column, e.g. a guid id on a
            // missing table gives NativeGuid because IsBaseOriginal was forced false; non-guid ids
            // get Int32.
            IdColsForInventory = idColsForInventory ?? IdCols.Select(
                c => new SortingColumn(c, isIdByGuid ? (IsBaseOriginal ? IdType.Guid : IdType.NativeGuid) : IdType.Int32, OrderingDirection.Ascending)).ToArray();
            IsPseudoTable = isPseudoTable;
            IsDynamic = isDynamic;
            NeededTriggers = neededTriggers;
            // Column names match case-insensitively, and null yields an empty set so lookups need
            // no null check.
            IgnoredCols = ignoredColumns != null ? new HashSet<string>(ignoredColumns, StringComparer.OrdinalIgnoreCase) : new HashSet<string>();
            IsTimeUtc = isTimeUtc;

            // Runs after all assignments, so a two-column id with isIdByGuid true still throws and
            // no instance is returned.
            if (IsIdByGuid && IdCols.Length != 1)
            {
                throw new NotSupportedException("Only a single guid is supported as an id of the table row.");
            }
            
            // Without essentialCols this is the same array instance as IdCols.
            EssentialCols = essentialCols ?? idCols;
        }
        
        public string Name
        {
            get;
            private set;
        }

        public string[] IdCols
        {
            get;
            private set;
        }

        public string[] EssentialCols
        {
            get;
            private set;
        }

        public SortingColumn[] IdColsForInventory
        {
            get;
            private set;
        }

        public bool[] IsIdColGuid
        {
            get;
            private set;
        }

        public bool IsIdByGuid
        {
            get;
            private set;
        }

        public bool IsByForeignGuid
        {
            get;
            private set;
        }
        
        public bool IsDynamic
        {
            get;
            private set;
        }

        public RequiredTriggers NeededTriggers
        {
            get;
            private set;
        }

        public StoredProcedureType StoredProcType
        {
            get;
            private set;
        }

        public HashSet<string> IgnoredCols
        {
            get;
            private set;
        }

        public bool MissingTable
        {
            get;
            private set;
        }

        public bool IsBaseOriginal
        {
            get;
            private set;
        }

        public bool IsTimeUtc
        {
            get;
            private set;
        }

        public bool IsPseudoTable
        {
            get;
            private set;
        }
    }
}
