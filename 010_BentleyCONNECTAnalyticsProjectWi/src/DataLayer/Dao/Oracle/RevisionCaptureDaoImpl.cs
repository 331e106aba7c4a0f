/*
 * Reads captured revision rows for a hooked table from its Oracle revision table and turns each
 * row into a RevisionCapture. DeleteRow removes one captured row by its o_revid. Select runs a
 * single query through ScopedCommand.Process and inspects the column names once. It sorts them
 * into header columns, plain value columns and columns that feed the object id hash. It then
 * builds, for every row, a case-insensitive value dictionary, an id GUID computed from a per-row
 * calculator, and a header. DateTime values are normalised to UTC on the way into the dictionary.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using System.Xml;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.Oracle
{
    internal class RevisionCaptureDaoImpl : IRevisionCaptureDao
    {
        /// <summary>
        /// Supplies the Oracle-specific names, such as the revision table name derived from the
        /// hooked table's name.
        /// </summary>
        private readonly ISchemaWisdom m_schemaWisdom = SchemaWisdomFactory.GetWisdom(DatabaseType.Oracle);

        public RevisionCaptureDaoImpl(string schemaVersion)
        {
            SchemaVersion = schemaVersion;
        }

        public string SchemaVersion { get; private set; }

        public List<RevisionCapture> Select(
            IScopedConnection connection,
            HookedTable table,
            string objectType,
            uint maxRows,
            Guid uniqueContext,
            TimeZoneInfo dbTimeZone)
        {
            var results = new List<RevisionCapture>();

            // A null zone falls back to the machine's local zone; it only matters for tables whose
            // times are not already UTC.
            if (dbTimeZone == null)
                dbTimeZone = TimeZoneInfo.Local;

            ScopedCommand.Process(connection, cmd =>
                {
                    // ROW_NUMBER numbers rows 1, 2, 3… in o_revseqno order and the outer filter
                    // keeps numbers up to maxRows, so maxRows 100 yields the 100 lowest sequence
                    // numbers and maxRows 0 yields no rows.
                    cmd.CommandText =
                        String.Format(
                            "SELECT * FROM (SELECT r.*,ROW_NUMBER() OVER (ORDER BY o_revseqno) o_result_row_number FROM {0} r) t WHERE t.o_result_row_number <= {1}",
                            m_schemaWisdom.GetRevTableName(table.Name), maxRows);
                    using (var reader = cmd.ExecuteReader())
                    {
                        Func<DateTime, DateTime> dateConv;
                        
                        // When IsTimeUtc is set, the ticks are kept unchanged and only the Kind is
                        // relabelled, so 10:00 stays 10:00 but is now marked UTC.
                        if (table.IsTimeUtc)
                        {
                            // times *look* like they are in UTC.
                            dateConv = date => new DateTime(date.Ticks, DateTimeKind.Utc);
                        }
                        else
                        {
                            // times should be converted to UTC from the database time zone.
                            dateConv = date =>
                                {
                                    // ConvertTimeToUtc throws for times the zone cannot map, such
                                    // as ones inside a daylight-saving gap; those values are
                                    // returned unconverted instead of failing the whole read.
                                    try
                                    {
                                        return TimeZoneInfo.ConvertTimeToUtc(date, dbTimeZone);
                                    }
                                    catch (Exception)
                                    {
                                        return date;
                                    }
                                };
                        }

                        // Only DateTime values are converted; every other type, including the
                        // string values of XML attributes, passes through as is.
                        Func<object, object> conv = obj => obj is DateTime ? dateConv((DateTime) obj) : obj;

                        // An ordinal of -1 means the column was not found, and the matching header
                        // field keeps its default.
                        int recordTimeOrdinal = -1;
                        int recordIdOrdinal = -1;
                        int recordOperationOrdinal = -1;
                        int recordSequenceOrdinal = -1;
                        int xmlDataOrdinal = -1;

                        // local non-data ordinals
                        var otherOrdinals = new List<Tuple<int, string>>();
                        // Pairs a reader ordinal with the parameter index the id calculator
                        // assigned to that column name.
                        var mappedOrdinals = new List<Tuple<int, int>>();

                        var hashMaker = new CapturedObjectIdCalculator(table, objectType, uniqueContext, false);

                        if (reader.HasRows)
                        {
                            hashMaker = new CapturedObjectIdCalculator(table, objectType, uniqueContext, false);
                            // if we really have rows
                            for (int n = 0; n < reader.FieldCount; n++)
                            {
                                string nm = reader.GetName(n).ToLowerInvariant();
                                switch (nm)
                                {
                                    // The helper row-number column is skipped entirely; continue
                                    // also bypasses the id-column check below.
                                    case "o_result_row_number":
                                        continue;
                                    case "o_revtime":
                                        recordTimeOrdinal = n;
                                        break;
                                    case "o_revid":
                                        recordIdOrdinal = n;
                                        break;
                                    case "o_revoper":
                                        recordOperationOrdinal = n;
                                        break;
                                    case "o_revseqno":
                                        recordSequenceOrdinal = n;
                                        break;
                                    // Dynamic tables carry their values as attributes of an XML
                                    // document in o_xml; for other tables o_xml is treated as an
                                    // ordinary value column.
                                    case "o_xml":
                                        if (table.IsDynamic)
                                            xmlDataOrdinal = n;
                                        else
                                            otherOrdinals.Add(Tuple.Create(n, nm));
                                        break;
                                    default:
                                        otherOrdinals.Add(Tuple.Create(n, nm));
                                        break;
                                }

                                int paramNo;

                                // This check runs for header and value columns alike, so one
                                // column can both appear in the values and feed the id hash.
                                if (hashMaker.TryGetIndex(nm, out paramNo))
                                    mappedOrdinals.Add(Tuple.Create(n, (int) paramNo));
                            }
                        }

                        while (reader.Read())
                        {
                            // A row with no o_revtime column is stamped with the current time.
                            UtcDateTime recTime = UtcDateTime.Now; // unknown is *now*

                            // Each row starts from a new calculator built from the template, and
                            // only this row's id columns are fed into it.
                            CapturedObjectIdCalculator idHash =
                                new CapturedObjectIdCalculator(hashMaker);

                            ulong sequenceNo = 0;
                            ulong recordId = 0;

                            RevisionRecordOrigin origin = RevisionRecordOrigin.None;

                            var vals = new Dictionary<string, object>(StringComparer.InvariantCultureIgnoreCase);

                            if (recordTimeOrdinal >= 0)
                                recTime = reader.GetUtcTime(recordTimeOrdinal);
                            // The decimal is cast to ulong, which drops any fraction (42.0 becomes
                            // 42) and throws OverflowException for negative or too-large values.
                            if (recordIdOrdinal >= 0)
                                recordId = (ulong) (reader.GetDecimal(recordIdOrdinal));
                            if (recordOperationOrdinal >= 0)
                                origin = reader.GetEventOrigin(recordOperationOrdinal);
                            if (recordSequenceOrdinal >= 0)
                                sequenceNo = (ulong) (reader.GetDecimal(recordSequenceOrdinal));
                            if (xmlDataOrdinal >= 0)
                            {
                                var xmlStr = reader.GetString(xmlDataOrdinal);
                                var xmlDoc = new XmlDocument();
                                // With no resolver, the XML parser does not fetch external
                                // entities or DTDs referenced by the stored XML.
                                xmlDoc.XmlResolver = null;
                                xmlDoc.LoadXml(xmlStr);

                                var attrs = xmlDoc.DocumentElement == null ? null : xmlDoc.DocumentElement.Attributes;
                                if (attrs != null)
                                {
                                    foreach (var attr in attrs.Cast<XmlAttribute>())
                                    {
                                        // find the column ordinal
                                        int? rowordinal =
                                            table.IdCols.Select((r, n) =>
                                                                r.Equals(attr.LocalName, StringComparison.InvariantCultureIgnoreCase)
                                                                    ? n
                                                                    : new int?())
                                                 .FirstOrDefault(
                                                     e => e.HasValue);

                                        // Attributes whose name matches an id column, ignoring
                                        // case, are left out of the values. For example, with
                                        // IdCols {"o_id"}, an attribute O_ID is skipped while an
                                        // attribute named title is kept.
                                        if (!rowordinal.HasValue)
                                        {
                                            var val = conv(attr.Value);
                                            // Dictionary.Add throws if the same key, compared
                                            // case-insensitively, arrives twice, for example from
                                            // an attribute and a column with the same name.
                                            vals.Add(attr.LocalName.ToLowerInvariant(), val);
                                        }
                                    }
                                }
                            }

                            foreach (var valpair in otherOrdinals)
                            {
                                var conVal = conv(reader.GetValue(valpair.Item1));
                                vals.Add(valpair.Item2, conVal);
                            }

                            foreach (var valpair in mappedOrdinals)
                            {
                                // all columns that *can* be mapped must be pre-loaded into the id hash object.
                                idHash.OnColumnValue((int) valpair.Item2, reader.GetValue(valpair.Item1));
                            }

                            // The GUID depends only on the id-column values fed in above.
                            var id = idHash.CalculateGuid();

                            var recordHeader = new RevisionRecordHeader(
                                objectType,
                                id, sequenceNo, 0, recTime.Value, origin);

                            // The schema version given to the constructor is stamped onto every
                            // record's content.
                            var recordContent = new RevisionRecordContent(vals, SchemaVersion);

                            var recordObject = new RevisionRecord(recordHeader, recordContent);

                            var recordContainer = new RevisionCapture(recordId, recordObject);

                            results.Add(recordContainer);
                        }
                    }
                });

            return results;
        }

        /// <summary>
        /// Deletes the single revision row whose o_revid equals the record id that Select placed in
        /// the RevisionCapture.
        /// </summary>
        public void DeleteRow(IScopedConnection connection, HookedTable table, UInt64 recordRowId)
        {
            ScopedCommand.Process(connection, cmd =>
                {
                    cmd.CommandText =
                        String.Format("delete from {0} where o_revid=:idParam",
                                      m_schemaWisdom.GetRevTableName(table.Name));

                    var parm = cmd.CreateParameter();

                    parm.ParameterName = ":idParam";
                    parm.Direction = System.Data.ParameterDirection.Input;
                    // Bound as a decimal, mirroring how Select reads o_revid with GetDecimal.
                    parm.Value = (decimal) recordRowId;
                    cmd.Parameters.Add(parm);
                    cmd.ExecuteNonQuery();
                });
        }
    }
}
