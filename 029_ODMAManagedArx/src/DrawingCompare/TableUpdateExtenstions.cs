/*
 * Helpers for editing table text and sorting block table records. The two replace methods scan
 * every cell row by row and compare each cell's TextString exactly. IsTableBlock and
 * IsLayoutForTable pick out the anonymous table blocks and the layouts that
 * CompareInsertInfoHandler edits.
 */
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;

namespace ODMAManagedArx.DrawingCompare
{
    public static class TableUpdateExtenstions
    {
        public static void ReplaceCellsByDictionary(
            this Table table, Dictionary<string, string> pathContentToMoniker)
        {
            for (var i = 0; i < table.Rows.Count; i++)
            {
                for (var j = 0; j < table.Columns.Count; j++)
                {
                    string moniker;
                    // Whole-cell, case-sensitive match; a cell whose text is not a key stays
                    // unchanged.
                    if (pathContentToMoniker.TryGetValue(table.Cells[i, j].TextString, out moniker))
                    {
                        table.Cells[i, j].TextString = moniker;
                    }
                }
            }
        }

        public static void ReplaceOccurance(this Table table, string what, string replaceWith, int occurance = 1)
        {
            for (var i = 0; i < table.Rows.Count; i++)
            {
                for (var j = 0; j < table.Columns.Count; j++)
                {
                    // The counter drops only on matching cells: with occurance 2, the first match
                    // leaves it at 1 and the second reaches 0 and is replaced. Break leaves only
                    // the column loop; after that the counter is negative, so nothing else
                    // matches.
                    if (table.Cells[i, j].TextString == what && (--occurance == 0))
                    {
                        table.Cells[i, j].TextString = replaceWith;
                        break;
                    }
                }
            }
        }

        public static bool IsLayoutForTable(this BlockTableRecord btRecord)
        {
            if (btRecord.IsDependent
                || btRecord.IsDynamicBlock
                || btRecord.IsFromExternalReference
                || btRecord.IsFromOverlayReference)
                return false;
            return btRecord.IsLayout;
        }

        public static bool IsTableBlock(this BlockTableRecord btRecord)
        {
            if (btRecord.IsLayout
                || btRecord.IsDependent
                || btRecord.IsDynamicBlock
                || btRecord.IsFromExternalReference
                || btRecord.IsFromOverlayReference)
                return false;

            if (!btRecord.IsAnonymous)
                return false;
            // Only anonymous names starting with *T are accepted, e.g. *T12.
            if (!btRecord.Name.StartsWith("*T"))
                return false;

            return true;
        }
    }
}
