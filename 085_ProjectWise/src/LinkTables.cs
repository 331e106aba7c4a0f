/*
 * Lists the columns of a link table: one native buffer is selected per call and shared by every
 * returned Properties object.
 */
using System;

namespace ProjectWise
{
    public class LinkTables
    {
        private readonly Datasource ds;

        internal LinkTables(Datasource datasource)
        {
            ds = datasource;
        }

        public LinkTableCol.Properties[] Select(Int32 tableId)
        {
            using (ActiveDatasourceSwitch auto = new ActiveDatasourceSwitch(ds.Handle))
            {
                LinkTableCol.Buffer buffer = new LinkTableCol.Buffer(tableId);
                // The array size comes from the buffer's row count; zero rows give an empty array.
                LinkTableCol.Properties[] properties = new LinkTableCol.Properties[(int)buffer.Length];
                uint i = 0u;
                while (i < buffer.Length) 
                {
                    properties[i] = new LinkTableCol.Properties(buffer, i);
                    ++i;
                }
                return properties;
            }
        }
    }
} // namespace ProjectWise;
