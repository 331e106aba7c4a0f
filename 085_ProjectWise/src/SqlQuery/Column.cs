/*
 * Describes one result column by its index in a SqlQuery.Buffer; each property calls the buffer
 * anew, which activates the datasource and queries the native buffer, so nothing is cached.
 */
namespace ProjectWise.SqlQuery
{
    public class Column
    {
        private readonly Buffer Buff;
        private readonly uint Idx;

        internal Column(Buffer buffer, uint idx)
        {
            Buff = buffer;
            Idx = idx;
        }

        public SQLDataType Type
        {
            get
            {
                return Buff.GetColumnCType(Idx);
            }
        }

        public NativeSQLDataType NativeType
        {
            get
            {
                return Buff.GetColumnNativeType(Idx);
            }
        }

        public int Length
        {
            get
            {
                return Buff.GetColumnLength(Idx);
            }
        }

        public string Name
        {
            get
            {
                // SqlQuery.Properties reads this once per column it scans during a lookup by name.
                return Buff.GetColumnName(Idx);
            }
        }
    }
} // namespace ProjectWise.SqlQuery;
