/*
 * Holds its datasource and defines Binding, an immutable pair of a SQL data type and a size.
 */
namespace ProjectWise
{
    public partial class SQL
    {
        private readonly Datasource ds;

        internal SQL(Datasource datasource)
        {
            ds = datasource;
        }

        public struct Binding
        {
            public readonly SQLDataType type;
            public readonly uint size;

            public Binding(SQLDataType type, uint size)
            {
                this.type = type;
                this.size = size;
            }

            /// <summary>
            /// Leaves size at 0 when only the type is given.
            /// </summary>
            public Binding(SQLDataType type)
            {
                this.type = type;
                size = 0;
            }
        }
    }
} // namespace ProjectWise;
