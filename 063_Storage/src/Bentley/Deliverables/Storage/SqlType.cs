/*
 * Describes one database column: its name, a column-type code, a native database-type code, a
 * format and a length. Type classifies the column as DateTime, Number or String from those two
 * codes. ToString produces a readable one-line description for diagnostics, using the two label
 * helpers to turn each code into its name.
 */
using System;
using System.Security.Permissions;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Storage;
using Bentley.Deliverables.Common.Support;
using DataType = Bentley.Deliverables.Common.Support.DataType;

namespace Bentley.Deliverables.Storage
{
    class SqlType : ISqlType
    {
        #region ISqlType Implementation

        private string m_name;
        private int m_type;
        private int m_dbType;
        private string m_format;
        private int m_length;

        /// <summary>
        /// The nativeType argument is stored as m_dbType, and only that field decides whether the
        /// column counts as a date.
        /// </summary>
        public SqlType(string name, int type, int nativeType, string format, int length)
        {
            m_name = name;
            m_type = type;
            m_dbType = nativeType;
            m_format = format;
            m_length = length;
        }

        public virtual DataType Type
        {
            // The date check on the native code wins first, and m_type is consulted only after it.
            // For example, m_dbType 15 with m_type 9 gives DateTime, and m_dbType 10 with m_type 3
            // gives Number. A column-type code of 15, 16 or 17 on its own never yields DateTime.
            get
            {
                // 15 -> DATE, 16 -> TIME, 17 -> TIMESTAMP, 8 -> DATETIME
                if (15 != m_dbType && 16 != m_dbType &&
                    17 != m_dbType && 8 != m_dbType)
                {
                    // not a date
                    
                    if (3 != m_type && 4 != m_type &&
                        6 != m_type && 7 != m_type &&
                        24 != m_type && 25 != m_type && 27 != m_type)
                    {
                        // Every column-type code outside the numeric set falls through to String,
                        // including the GUID (21), BIT (22) and binary (18) codes and unknown
                        // values.
                        return DataType.String;
                    }
                    
                    return DataType.Number;
                }

                return DataType.DateTime;               
            }
        }

        public override string ToString()
        {
            // For example, name Title, m_dbType 10, length 64, m_type 12 and format N2 gives
            // "Title VARCHAR(64) [AASQL_C_WCHAR; 'N2']".
            return string.Format("{0} {1}({2}) [{3}; '{4}']", m_name, GetNativeTypeLabel(), m_length, GetColumnTypeLabel(), m_format);
        }

        #region Helpers

        /// <summary>
        /// Maps the column-type code to its label. Codes without a case, such as 10 or 23, return
        /// "?".
        /// </summary>
        private string GetColumnTypeLabel()
        {
            switch (m_type)
            {
                case 3:
                    return "AASQL_C_LONG";
                case 4:
                    return "AASQL_C_SHORT";
                case 6:
                    return "AASQL_C_FLOAT";
                case 7:
                    return "AASQL_C_DOUBLE";
                case 9:
                    return "AASQL_C_CHAR";
                case 12:
                    return "AASQL_C_WCHAR";
                case 15:
                    return "AASQL_C_DATE";
                case 16:
                    return "AASQL_C_TIME";
                case 17:
                    return "AASQL_C_TIMESTAMP";
                case 18:
                    return "AASQL_C_BINARY";
                case 21:
                    return "AASQL_C_GUID";
                case 22:
                    return "AASQL_C_BIT";
                case 24:
                    return "AASQL_C_SBIGINT";
                case 25:
                    return "AASQL_C_UBIGINT";
                case 27:
                    return "AASQL_C_TIMESPAN";
            }

            return "?";
        }

        /// <summary>
        /// Uses a separate code table from GetColumnTypeLabel. Here 23 is BIGINT, while 24 and 25
        /// have no case and return "?", even though they are big-integer codes in the column-type
        /// table.
        /// </summary>
        private string GetNativeTypeLabel()
        {
            switch (m_dbType)
            {
                case 1:
                    return "NUMERIC";
                case 2:
                    return "DECIMAL";
                case 3:
                    return "INTEGER";
                case 4:
                    return "SMALLINT";
                case 5:
                    return "FLOAT";
                case 6:
                    return "REAL";
                case 7:
                    return "DOUBLE";
                case 8:
                    return "DATETIME";
                case 9:
                    return "CHAR";
                case 10:
                    return "VARCHAR";
                case 11:
                    return "LONGVARCHAR";
                case 12:
                    return "WCHAR";
                case 13:
                    return "VARWCHAR";
                case 14:
                    return "LONGVARWCHAR";
                case 15:
                    return "DATE";
                case 16:
                    return "TIME";
                case 17:
                    return "TIMESTAMP";
                case 18:
                    return "BINARY";
                case 19:
                    return "VARBINARY";
                case 20:
                    return "LONGVARBINARY";
                case 21:
                    return "GUID";
                case 22:
                    return "BIT";
                case 23:
                    return "BIGINT";
                case 26:
                    return "TINYINT";
                default:
                    return "?";
            }
        }
        #endregion

        #endregion
    }
}
