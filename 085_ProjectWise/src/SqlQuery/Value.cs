/*
 * Ties one cell, given by row and column index, to its result buffer and exposes the Column it
 * belongs to.
 */
namespace ProjectWise.SqlQuery
{
    public partial class Value
    {
        private readonly Buffer Buff;
        private readonly uint RowIdx;
        private readonly uint ColIdx;
        private readonly Column Col;

        internal Value(Column col, Buffer buff, uint rowIdx, uint colIdx)
        {
            Buff = buff;
            RowIdx = rowIdx;
            ColIdx = colIdx;
            Col = col;
        }

        public Column Column
        {
            get
            {
                return Col;
            }
        }
    }
} // namespace ProjectWise.SqlQuery;
