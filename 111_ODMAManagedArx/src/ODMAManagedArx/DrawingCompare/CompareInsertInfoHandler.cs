/*
 * Adds version numbers and display paths to the comparison info tables that a compare run inserts.
 * WillStart records the names of the table blocks already present, and Ended edits only table
 * blocks created since: matching file-name MText gets a version suffix, and other texts get visual
 * directory paths. The same edits are then replayed onto the cells of Table objects in layouts.
 * The state lives in the shared Instance, so WillStart must precede Ended; otherwise an empty or
 * stale list lets older tables be edited too.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using ODMAManagedArx.Utils;
using ODMAManagedArx.MgdUtils;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ODMAManagedArx.DrawingCompare
{
    public  class CompareInsertInfoHandler
    {
        public static readonly  CompareInsertInfoHandler Instance = new CompareInsertInfoHandler();

        /// <summary>
        /// Names of anonymous table blocks present at WillStart; empty until WillStart first runs.
        /// </summary>
        private List<string> _tablesToExclude = new  List<string>();

        public void WillStart()
        {
            _tablesToExclude = GetActualTableNames();
        }
        public void Ended()
        {
            UpdateCompareInfoTable(_tablesToExclude);
        }
        /// <summary>
        /// Returns the table block names, or an empty list when there is no active document,
        /// database or block table. The transaction is never committed because it only reads.
        /// </summary>
        private List<string> GetActualTableNames()
        {
            Document doc = Application.DocumentManager.MdiActiveDocument;
            if (null == doc)
                return new List<string>();;

            Database db = doc.Database;
            if (null == db)
                return new List<string>();;

            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                BlockTable btable = tr.GetObject(db.BlockTableId, OpenMode.ForRead) as BlockTable;
                if (null == btable)
                    return new List<string>();;

                return btable.GetObjects<BlockTableRecord>(tr, OpenMode.ForRead)
                             .Where((btr) =>btr.IsTableBlock())
                             .Select((btr) => btr.Name ).ToList();
            }
        }

        /// <summary>
        /// First pass edits MText inside the new table blocks and records each edit; second pass
        /// applies the recorded edits to the Table entities in layouts, then commits once.
        /// </summary>
        private void UpdateCompareInfoTable(List<string> excludeTables)
        {
            Document doc = Application.DocumentManager.MdiActiveDocument;
            if (null == doc)
                return;

            Database db = doc.Database;
            if (null == db)
                return;

            using (Transaction tr = db.TransactionManager.StartTransaction())
            {
                BlockTable btable = tr.GetObject(db.BlockTableId, OpenMode.ForRead) as BlockTable;
                if (null == btable)
                    return;

                var compareInfo = new CompareInfoHolder();

                // Before/after Contents of the two file-name edits, kept for the Table pass; they
                // stay "" when no edit happened.
                string replaceableRowIntact = "";
                string replaceableRowFile1 = "";
                string replaceableRowIntact2 = "";
                string replaceableRowFile2 = "";

                // Maps Contents before a path edit to Contents after it; the Table pass replaces
                // whole cells by exact match on these keys.
                var pathContentToMoniker = new Dictionary<string, string>();

                IEnumerable<BlockTableRecord> btrs = btable.GetObjects<BlockTableRecord>(tr, OpenMode.ForRead);

                // Only the first MText equal to FileName1 gets Version1; FileName2 matches count
                // only after that. If both files are named a.dwg with versions 3 and 5, the first
                // a.dwg becomes "a.dwg (3)" and later ones "a.dwg (5)". The flag is set even when
                // Version1 is empty.
                bool firstFileUpdated = false;
                foreach (BlockTableRecord btr in btrs
                                                .Where ((btr)=> btr.IsTableBlock() && !excludeTables.Contains(btr.Name)))
                {
                    foreach (MText text in btr.GetObjects<MText>(tr, OpenMode.ForWrite))
                    {
                        var mtext = text.Text;
                        if (mtext.Equals(compareInfo.FileName1, StringComparison.OrdinalIgnoreCase) && !firstFileUpdated)
                        {
                            firstFileUpdated = true;
                            if (!string.IsNullOrEmpty(compareInfo.Version1))
                            {
                                // The match uses plain Text but the edit is done on formatted
                                // Contents, so formatting codes around the name survive.
                                var replacedContents = text.Contents.Replace(mtext, mtext + string.Format(" ({0})", compareInfo.Version1));
                                replaceableRowIntact = text.Contents;
                                replaceableRowFile1 = replacedContents;
                                text.Contents = replacedContents;
                            }
                        }
                        else
                        {
                            if (firstFileUpdated && mtext.Equals(compareInfo.FileName2, StringComparison.OrdinalIgnoreCase) && !string.IsNullOrEmpty(compareInfo.Version2))
                            {
                                var replacedContents = text.Contents.Replace(mtext, mtext + string.Format(" ({0})", compareInfo.Version2));
                                replaceableRowIntact2 = text.Contents;
                                replaceableRowFile2 = replacedContents;
                                text.Contents = replacedContents;
                            }

                            var visual = PwPathUtils.GetVisualDirPath(mtext);
                            if (!mtext.Equals(visual))
                            {
                                // A literal backslash appears doubled in MText Contents, so both
                                // paths are escaped the same way before replacing.
                                var replacedContents = text.Contents.Replace(mtext.Replace(@"\", @"\\"), visual.Replace(@"\", @"\\"));
                                pathContentToMoniker[text.Contents] = replacedContents;
                                text.Contents = replacedContents;
                            }
                        }
                    }
                }

                foreach (BlockTableRecord btr in btrs
                                                .Where((btr) => btr.IsLayoutForTable()))
                {
                    foreach (Table table in btr.GetObjects<Table>(tr, OpenMode.ForWrite)
                                                .Where((table) => !excludeTables.Contains(table.Name)))
                    {
                        // Path cells first, then file-name cells, using the recorded before/after
                        // Contents.
                        table.ReplaceCellsByDictionary(pathContentToMoniker);
                        if (!string.IsNullOrEmpty(replaceableRowFile1))
                        {
                            // After the first occurrence is replaced, the second file's original
                            // text, if identical, is now the first remaining match.
                            table.ReplaceOccurance(replaceableRowIntact, replaceableRowFile1);
                            if (!string.IsNullOrEmpty(replaceableRowFile2))
                                table.ReplaceOccurance(replaceableRowIntact2, replaceableRowFile2);
                        }
                        else
                            table.ReplaceOccurance(replaceableRowIntact2, replaceableRowFile2, 2);
                    }
                }
                tr.Commit();;
            }
        }
    }

    public static class TableUpdateExtenstions
    {
        /// <summary>
        /// Replaces a cell only when its whole text equals a key.
        /// </summary>
        public static void ReplaceCellsByDictionary(this Table table, Dictionary<string,string> pathContentToMoniker)
        {
            for (int row = 0; row < table.Rows.Count; row++)
            {
                for (int col = 0; col < table.Columns.Count; col ++)
                {
                    string replacement;
                    if (pathContentToMoniker.TryGetValue(table.Cells[row, col].TextString, out replacement))
                    {
                        table.Cells[row, col].TextString = replacement;
                    }
                }
            }

        }
        /// <summary>
        /// Scans row by row and replaces only the occurrence-th cell equal to what. With occurrence
        /// 2 the first match is skipped and the second replaced; with fewer matches nothing
        /// changes.
        /// </summary>
        public static void ReplaceOccurance(this Table table, string what, string replaceWith, int occurance = 1)
        {
            for (int row = 0; row < table.Rows.Count; row++)
            {
                for (int col = 0; col < table.Columns.Count; col++)
                {
                    if (table.Cells[row, col].TextString == what)
                    {
                        if (--occurance == 0)
                        {
                            table.Cells[row, col].TextString = replaceWith;
                            return;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Layout block records that are not dependent, dynamic or from an external or overlay
        /// reference.
        /// </summary>
        public static bool IsLayoutForTable(this BlockTableRecord btRecord)
        {
            if (btRecord.IsDependent || btRecord.IsDynamicBlock || btRecord.IsFromExternalReference || btRecord.IsFromOverlayReference)
                return false;
            return btRecord.IsLayout;
        }

        /// <summary>
        /// Anonymous, non-layout, non-dynamic, non-external block records whose name starts with
        /// "*T".
        /// </summary>
        public static bool IsTableBlock(this BlockTableRecord btRecord)
        {
            if (btRecord.IsLayout || btRecord.IsDependent || btRecord.IsDynamicBlock || btRecord.IsFromExternalReference || btRecord.IsFromOverlayReference)
                return false;
            if (!btRecord.IsAnonymous)
                return false;
            if (!btRecord.Name.StartsWith(@"*T"))
                return false;
            return true;
        }
    }
}
