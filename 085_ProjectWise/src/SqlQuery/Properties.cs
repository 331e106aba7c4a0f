/*
 * Gives one result row by column position or by name. Columns and values are parallel arrays, and
 * name lookups are cached lazily: the first lookup of a name scans the columns and stores the
 * position found.
 */
using System.Collections.Generic;

namespace ProjectWise.SqlQuery
{
    public class Properties
    {
        private readonly Buffer Buff;
        private readonly uint Idx;
        private readonly Datasource Ds;
        private readonly Column[] Cols;
        private readonly Value[] Vals;
        private readonly Dictionary<string, int> ColNameToIdx;

        internal Properties(Datasource ds, Buffer buffer, uint idx, Column[] columns, Value[] values)
        {
            Buff = buffer;
            Idx = idx;
            Ds = ds;
            Cols = columns;
            Vals = values;

            // Starts empty, with capacity for one entry per column.
            ColNameToIdx = new Dictionary<string, int>(columns.Length);
        }

        public Column[] Columns
        {
            get
            {
                return Cols;
            }
        }

        public Value[] Values
        {
            get
            {
                return Vals;
            }
        }

        public object this[string col]
        {
            get
            {
                int idx = 0;
                if (ColNameToIdx.TryGetValue(col, out idx))
                    return Vals[idx].Data;

                // Example: with columns A and B, this["B"] misses the cache, skips A, matches B at
                // index 1, caches B as 1 and returns Vals[1].Data; with duplicate names the first
                // match wins.
                idx = 0;
                foreach (var column in Cols)
                    if (column.Name == col)
                    {
                        ColNameToIdx.Add(col, idx);
                        return Vals[idx].Data;
                    }
                    else
                        ++idx;

                // Unknown names are not cached, so each miss scans all columns again.
                throw new System.IndexOutOfRangeException();
            }
        }

        public object this[int col]
        {
            get
            {
                // No cache here; an out-of-range index throws from the array access.
                return Vals[col].Data;
            }
        }
    }
} // namespace ProjectWise.SqlQuery;
