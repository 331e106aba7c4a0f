/*
 * Presents one column of a LinkTableCol.Buffer as properties. It keeps only the shared buffer and
 * a row index, and every getter reads through to the buffer on each access, so nothing is cached
 * and many instances can share one buffer, as LinkTables.Select does.
 */
namespace ProjectWise.LinkTableCol
{
    public class Properties
    {
        private readonly ProjectWise.LinkTableCol.Buffer Buff;
        /// <summary>
        /// Row in Buff; it is not checked here against the buffer's length.
        /// </summary>
        private readonly uint Idx;

        internal Properties(ProjectWise.LinkTableCol.Buffer buffer, uint idx)
        {
            Buff = buffer;
            Idx = idx;
        }

        public int Id
        {
            get
            {
                return Buff.GetId(Idx);
            }
        }

        public int TableId
        {
            get
            {
                return Buff.GetTableId(Idx);
            }
        }

        public int SqlType
        {
            get
            {
                return Buff.GetSqlType(Idx);
            }
        }

        public int Precision
        {
            get
            {
                return Buff.GetPrecision(Idx);
            }
        }

        public int Scale
        {
            get
            {
                return Buff.GetScale(Idx);
            }
        }

        /// <summary>
        /// Type resolves to LinkTableCol.Type, not System.Type, because the class sits in that
        /// namespace.
        /// </summary>
        public Type Type
        {
            get
            {
                return Buff.GetType(Idx);
            }
        }

        public int Length
        {
            get
            {
                return Buff.GetLength(Idx);
            }
        }

        /// <summary>
        /// Returned as the raw number from the buffer, not as a bool.
        /// </summary>
        public int Unique
        {
            get
            {
                return Buff.GetUnique(Idx);
            }
        }

        public string Name
        {
            get
            {
                return Buff.GetName(Idx);
            }
        }

        public string Desc
        {
            get
            {
                return Buff.GetDesc(Idx);
            }
        }

        public string Format
        {
            get
            {
                return Buff.GetFormat(Idx);
            }
        }

    }
} // namespace ProjectWise.LinkTableCol;
