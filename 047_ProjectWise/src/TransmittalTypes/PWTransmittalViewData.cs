/*
 * Describes how transmittal view rows are fetched and which attribute columns are shown.
 * PWTransmittalViewData pairs its columns with a PWViewDataForFindItems. That object gathers
 * property-set Guids, referenced properties, extra table joins and join conditions, and mappings
 * from SQL columns to properties.
 */
using System;

namespace TransmittalTypes
{
    public class PWFindItemsPropertyDescription
    {
        public uint propSetIndex;
        public int propertyId;
        public string propertyName;
    }

    public class PWFindItemsTableJoin
    {
        public uint propIndex1;
        public uint propOrCondIndex2;
        public bool isLeftOuter;
        public bool isIndex2Condition;
        public uint combineWith;
    }

    public class PWFindItemsTableJoinCondition
    {
        /// <summary>
        /// Operator and value type are plain ints and the value is a string.
        /// </summary>
        public int sqlOperator;
        public int sqlValType;
        public string sqlValue;
    }

    public class PWQueryPropertyColumn
    {
        public int propertyId;
        public uint columnIndex;
    }

    public class PWViewDataForFindItems
    {
        public Guid[] propertySets;
        public PWFindItemsPropertyDescription[] referencedProperties;
        public uint[] propertiesFromSqlColumns;
        public PWFindItemsTableJoin[] extraJoins;
        public PWFindItemsTableJoinCondition[] extraJoinConditions;
        public PWQueryPropertyColumn[] wellKnownPropertiesFromSqlColumns;
    }

    public class PWTransmittalViewData
    {
        public PWViewDataForFindItems infoForFetchingData;
        public TransmittalPWAttribute[] columns;
    }
}
