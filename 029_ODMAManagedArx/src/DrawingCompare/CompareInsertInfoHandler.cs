/*
 * Edits the tables that a compare info insertion adds to the active drawing. WillStart records the
 * names of table blocks already present, and Ended passes that list to UpdateCompareInfoTable so
 * only tables added in between are edited; if WillStart has not run, nothing is excluded. The
 * update first rewrites MText in anonymous table blocks, appending versions to the two file names
 * and converting other paths with GetVisualDirPath. It then applies the same text changes to the
 * Table entities in layouts and commits once.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices.Core;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.EditorInput;
using Autodesk.AutoCAD.Geometry;
using ODMAManagedArx.MgdUtils;
using ODMAManagedArx.Utils;

namespace ODMAManagedArx.DrawingCompare
{
    public class CompareInsertInfoHandler
    {
        /// <summary>
        /// Names of table blocks that existed before the insertion; empty until WillStart runs.
        /// </summary>
        private List<String> _tablesToExclude = new List<string>();

        /// <summary>
        /// Shared instance, so the list recorded by WillStart is still there when Ended is called.
        /// </summary>
        public static readonly CompareInsertInfoHandler Instance = new CompareInsertInfoHandler();
        public CompareInsertInfoHandler()
        {
        }

        public void WillStart()
        {
            _tablesToExclude = GetActualTableNames();
        }

        public void Ended()
        {
            UpdateCompareInfoTable(_tablesToExclude);
        }

        private List<string> GetActualTableNames()
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            // With no active document or database the list is empty, so nothing is excluded later.
            if (null == doc) return new List<string>();
            var db = doc.Database;
            if (null == db) return new List<string>();

            using (var tr = db.TransactionManager.StartTransaction())
            {
                var bt = tr.GetObject(db.BlockTableId, OpenMode.ForRead) as BlockTable;
                if (null == bt) return new List<string>();
                return bt.GetObjects<BlockTableRecord>(tr, OpenMode.ForRead).Where(btr => btr.IsTableBlock()).Select(btr => btr.Name).ToList();
            }
        }

        private void UpdateCompareInfoTable(List<string> excludeTables)
        {
            var doc = Application.DocumentManager.MdiActiveDocument;
            if (null == doc) return;
            var db = doc.Database;
            if (null == db) return;
            using (var tr = db.TransactionManager.StartTransaction())
            {
                var bt = tr.GetObject(db.BlockTableId, OpenMode.ForRead) as BlockTable;
                if (null == bt) return;

                var info = new CompareInfoHolder();
                String oldStr1 = "", newStr1 = "";
                String oldStr2 = "", newStr2 = "";
                var pathToMonikerDict = new Dictionary<String, String>();
                var blockRecords = bt.GetObjects<BlockTableRecord>(tr, OpenMode.ForRead);

                var firstPathFound = false;
                foreach (var btr in blockRecords.Where(btr => btr.IsTableBlock() && !excludeTables.Contains(btr.Name)))
                {
                    var mtexts = btr.GetObjects<MText>(tr, OpenMode.ForWrite);
                    foreach (var mtext in mtexts)
                    {
                        var origCont = mtext.Text;
                        // Only the first MText equal to FileName1, ignoring case, counts as the
                        // first file; later equal texts fall to the else branch.
                        if (origCont.Equals(info.FileName1, StringComparison.OrdinalIgnoreCase) && !firstPathFound)
                        {
                            firstPathFound = true;

                            // We should fix file1 before file2 because (usually) file2 contains file1 and we will broke its moniker afterwards
                            if (!String.IsNullOrEmpty(info.Version1))
                            {
                                var name1NewCont = mtext.Contents.Replace(origCont, origCont + String.Format(" ({0})", info.Version1));
                                oldStr1 = mtext.Contents;
                                newStr1 = name1NewCont;
                                mtext.Contents = name1NewCont;
                            }

                            // Second file should be found after first
                        }
                        else
                        {
                            // FileName2 is matched only after the first file was seen, so if both
                            // files are named a.dwg, the first a.dwg gets Version1 and a later
                            // a.dwg gets Version2.
                            if (firstPathFound && origCont.Equals(info.FileName2, StringComparison.OrdinalIgnoreCase) && !String.IsNullOrEmpty(info.Version2))
                            {
                                var name2NewCont = mtext.Contents.Replace(origCont, origCont + String.Format(" ({0})", info.Version2));
                                oldStr2 = mtext.Contents;
                                newStr2 = name2NewCont;
                                mtext.Contents = name2NewCont;
                            }

                            var visDir = PwPathUtils.GetVisualDirPath(origCont);
                            if (!origCont.Equals(visDir))
                            {
                                // Backslashes are doubled in both search and replacement because
                                // MText contents write a literal backslash as two, while the plain
                                // Text value does not.
                                var newCont = mtext.Contents.Replace(origCont.Replace("\\", "\\\\"), visDir.Replace("\\", "\\\\"));
                                // Keyed by the contents before the rewrite, so layout Table cells
                                // holding the same text can be swapped in the second pass.
                                pathToMonikerDict[mtext.Contents] = newCont;
                                mtext.Contents = newCont;
                            }
                        }
                    }
                }

                var layoutBlocks = blockRecords.Where(btr => btr.IsLayoutForTable());
                foreach (var btr in layoutBlocks)
                {
                    var tables = btr.GetObjects<Table>(tr, OpenMode.ForWrite);
                    foreach (var table in tables.Where(table => !excludeTables.Contains((table).Name)))
                    {
                        // Path cells change first, then the recorded first and second file
                        // strings, each at its first matching cell.
                        table.ReplaceCellsByDictionary(pathToMonikerDict);
                        if (!String.IsNullOrEmpty(newStr1))
                        {
                            table.ReplaceOccurance(oldStr1, newStr1);
                            if (!String.IsNullOrEmpty(newStr2))
                            {
                                table.ReplaceOccurance(oldStr2, newStr2);
                            }
                        }
                        else
                        {
                            // Without a first-file change, only the second cell matching oldStr2
                            // receives newStr2; e.g. with oldStr2 in cells (1,1) and (2,1), only
                            // (2,1) is rewritten.
                            table.ReplaceOccurance(oldStr2, newStr2, 2);
                        }
                    }
                }

                // One commit covers the MText and Table edits from both passes.
                tr.Commit();
            }
        }
     }
}
