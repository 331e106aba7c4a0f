/*
 * Wraps a native buffer holding the column definitions of one link table, selected by table id,
 * and reads one field of one column row per call by passing a fixed property code to the base
 * reader.
 */
namespace ProjectWise.LinkTableCol
{
    public sealed class Buffer : ProjectWise.Buffer
    {
        internal unsafe Buffer(int tableId)
            : base(Module1.aaApi_SelectColumnsByTableDataBuffer(tableId))
        {
        }

        public int GetId(uint ulIdx)
        {
            return GetNumericProperty(1, ulIdx);
        }

        public int GetTableId(uint ulIdx)
        {
            return GetNumericProperty(2, ulIdx);
        }

        public int GetSqlType(uint ulIdx)
        {
            return GetNumericProperty(3, ulIdx);
        }

        public int GetPrecision(uint ulIdx)
        {
            return GetNumericProperty(4, ulIdx);
        }

        public int GetScale(uint ulIdx)
        {
            return GetNumericProperty(5, ulIdx);
        }

        /// <summary>
        /// The number is cast to LinkTableCol.Type without a range check, so a code not declared in
        /// that enum comes back as an undeclared value.
        /// </summary>
        public LinkTableCol.Type GetType(uint ulIdx)
        {
            return (LinkTableCol.Type)GetNumericProperty(6, ulIdx);
        }

        public int GetLength(uint ulIdx)
        {
            return GetNumericProperty(7, ulIdx);
        }

        public int GetUnique(uint ulIdx)
        {
            return GetNumericProperty(8, ulIdx);
        }

        public string GetName(uint ulIdx)
        {
            return GetStringProperty(9, ulIdx);
        }

        public string GetDesc(uint ulIdx)
        {
            return GetStringProperty(10, ulIdx);
        }

        public string GetFormat(uint ulIdx)
        {
            return GetStringProperty(11, ulIdx);
        }

        /// <summary>
        /// Codes 1 to 8 are numeric and 9 to 11 are strings, matching the getters; the getters use
        /// literals, not these members.
        /// </summary>
        public enum Property
        {
            Format = 11,
            Desc = 10,
            Length = 7,
            Type = 6,
            Unique = 8,
            Scale = 5,
            Precision = 4,
            SqlType = 3,
            TableId = 2,
            Name = 9,
            Id = 1,
        }

    }
} // namespace ProjectWise.LinkTableCol;
