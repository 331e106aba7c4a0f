/*
 * Reads the result of a native SQL select: the column count, each column's name, length, native
 * type and C type, and the text of any cell. Every accessor makes the stored datasource active for
 * its native call on Handle through a switch scoped by a using block, which is disposed even if
 * the call throws.
 */
using System;

namespace ProjectWise.SqlQuery
{
    internal partial class Buffer : ProjectWise.Buffer
    {
        private readonly Datasource ds;

        public unsafe Int32 GetColumnCount()
        {
            using (ActiveDatasourceSwitch auto = new ActiveDatasourceSwitch(ds.Handle))
            {
                return Module1.aaApi_SqlSelectDataBufGetColumnCount(Handle);
            }
        }

        public unsafe string GetColumnValue(uint rowIdx, uint columnIdx)
        {
            using (ActiveDatasourceSwitch auto = new ActiveDatasourceSwitch(ds.Handle))
            {
                // Every cell comes back as text copied into a managed string, whatever the
                // column's type; the unsigned indexes are cast to int for the native call.
                return new string(Module1.aaApi_SqlSelectDataBufGetValue(Handle, (int)rowIdx, (int)columnIdx));
            }
        }

        public unsafe string GetColumnName(uint columnIdx)
        {
            using (ActiveDatasourceSwitch auto = new ActiveDatasourceSwitch(ds.Handle))
            {
                // Code 4 gives the name; codes 3, 2 and 1 below give length, native type and C
                // type.
                return new string(Module1.aaApi_SqlSelectDataBufGetStringProperty(Handle, 4, (int)columnIdx));
            }
        }

        public unsafe Int32 GetColumnLength(uint columnIdx)
        {
            using (ActiveDatasourceSwitch auto = new ActiveDatasourceSwitch(ds.Handle))
            {
                return Module1.aaApi_SqlSelectDataBufGetNumericProperty(Handle, 3, (int)columnIdx);
            }
        }

        public unsafe NativeSQLDataType GetColumnNativeType(uint columnIdx)
        {
            using (ActiveDatasourceSwitch auto = new ActiveDatasourceSwitch(ds.Handle))
            {
                return (NativeSQLDataType)Module1.aaApi_SqlSelectDataBufGetNumericProperty(Handle, 2, (int)columnIdx);
            }
        }

        public unsafe SQLDataType GetColumnCType(uint columnIdx)
        {
            using (ActiveDatasourceSwitch auto = new ActiveDatasourceSwitch(ds.Handle))
            {
                return (SQLDataType)Module1.aaApi_SqlSelectDataBufGetNumericProperty(Handle, 1, (int)columnIdx);
            }
        }
    }
} // namespace ProjectWise.SqlQuery;
