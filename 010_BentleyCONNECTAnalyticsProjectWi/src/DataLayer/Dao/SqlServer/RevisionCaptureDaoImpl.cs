/*
 * Turns rows of a table's <name>_rev capture table into RevisionCapture records. Select reads the
 * rows with the lowest o_revseqno and sorts each column into one of three kinds: bookkeeping
 * fields, plain properties, or inputs to the object id calculator. Bookkeeping fields are capture
 * time, row id, operation and sequence, plus the XML payload for dynamic tables. Database dates
 * are converted to UTC, and each header and content is stamped with the schema version given at
 * construction. Each capture's row id is the o_revid value that DeleteRow later takes to remove
 * that row.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using System.Xml;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.SqlServer
{
    class RevisionCaptureDaoImpl : IRevisionCaptureDao
    {
        public RevisionCaptureDaoImpl(String schemaVersion)
        {
            SchemaVersion = schemaVersion;
        }

        public String SchemaVersion { get; private set; }

        /// <summary>
        /// dbTimeZone is the zone that non-UTC tables store their times in, and null falls back to
        /// the machine's local zone. maxRows and the table name are formatted into the SQL text.
        /// </summary>
        public List<RevisionCapture> Select(IScopedConnection connection, HookedTable table, string objectType, uint maxRows, Guid uniqueContext, TimeZoneInfo dbTimeZone)
        {
            List<RevisionCapture> results = new List<RevisionCapture>();

            if (dbTimeZone == null)
                dbTimeZone = TimeZoneInfo.Local;
            connection.Process((DbCommand cmd) =>
            {
                cmd.CommandText = string.Format("select top {1} * from {0}_rev order by o_revseqno", table.Name, maxRows);
                using (var reader = cmd.ExecuteReader())
                {
                    int o_revTime_Idx = -1;
                    int o_revId_Idx = -1;
                    int o_revOper_Idx = -1;
                    int o_revSeqNo_Idx = -1;
                    int o_xml_Idx = -1;
                    List<Tuple<int, string>> rowIdxs = new List<Tuple<int, string>>();
                    List<Tuple<int, int>> objIdIdxs = new List<Tuple<int, int>>();
                    var idCalcPrototype = new CapturedObjectIdCalculator(table, objectType, uniqueContext, false);
                    Func<DateTime, DateTime> dateConv;
                    // For UTC tables only the kind is retagged and the ticks stay unchanged; other
                    // tables are shifted from dbTimeZone to UTC. If that conversion throws, for
                    // example for a local time skipped by a daylight-saving change, the value is
                    // kept as read.
                    if (table.IsTimeUtc)
                    {
                        dateConv = (date) => new DateTime(date.Ticks, DateTimeKind.Utc);
                    }
                    else
                    {
                        dateConv = (date) =>
                        {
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
                    Func<object, object> objectConv = (obj) =>
                    {
                        if (obj is DateTime)
                        {
                            return dateConv((DateTime)obj);
                        }
                        else
                        {
                            return obj;
                        }
                    };
                    if (reader.HasRows)
                    {
                        idCalcPrototype = new CapturedObjectIdCalculator(table, objectType, uniqueContext, false);
                        // The column layout is resolved once from the field names, lower-cased so
                        // the matching ignores case. The id mapping is checked for every field, so
                        // a column can be a bookkeeping or property column and an id input at the
                        // same time.
                        for (int fieldIdx = 0; fieldIdx < reader.FieldCount; ++fieldIdx)
                        {
                            var fieldName = reader.GetName(fieldIdx);
                            var fn = fieldName.ToLowerInvariant();
                            bool checkedKnownField = false;
                            if (object.Equals(fn, "o_revtime"))
                            {
                                o_revTime_Idx = fieldIdx;
                                checkedKnownField = true;
                            }
                            else if (object.Equals(fn, "o_revid"))
                            {
                                o_revId_Idx = fieldIdx;
                                checkedKnownField = true;
                            }
                            else if (object.Equals(fn, "o_revoper"))
                            {
                                o_revOper_Idx = fieldIdx;
                                checkedKnownField = true;
                            }
                            else if (object.Equals(fn, "o_revseqno"))
                            {
                                o_revSeqNo_Idx = fieldIdx;
                                checkedKnownField = true;
                            }
                            else if (table.IsDynamic && object.Equals(fn, "o_xml"))
                            {
                                o_xml_Idx = fieldIdx;
                                checkedKnownField = true;
                            }
                            // Columns outside the bookkeeping set become properties under their
                            // original name, so o_xml on a non-dynamic table is a plain property
                            // too.
                            if (!checkedKnownField)
                            {
                                rowIdxs.Add(Tuple.Create(fieldIdx, fieldName));
                            }
                            // other wise try and map this field to a e____ column which is part of the id signiture
                            int colIndex;
                            if (idCalcPrototype.TryGetIndex(fieldName, out colIndex))
                            {
                                objIdIdxs.Add(Tuple.Create(fieldIdx, colIndex));
                            }
                        }
                        while (reader.Read())
                        {
                            // Without an o_revtime column the capture time is the moment the row
                            // is read.
                            UtcDateTime captureTime = UtcDateTime.Now;
                            var idCalc = new CapturedObjectIdCalculator(idCalcPrototype);
                            UInt64 revLine = 0;
                            UInt64 depRef = 0;
                            RevisionRecordOrigin origin = default(RevisionRecordOrigin);
                            // Property names match without regard to case, so an XML attribute and
                            // a column whose names differ only in case make Add throw
                            // ArgumentException.
                            var properties = new Dictionary<string, object>(StringComparer.InvariantCultureIgnoreCase);
                            if (o_revTime_Idx >= 0)
                            {
                                captureTime = reader.GetUtcTime(o_revTime_Idx);
                            }
                            if (o_revId_Idx >= 0)
                            {
                                revLine = (UInt64)reader.GetDecimal(o_revId_Idx);
                            }
                            if (o_revOper_Idx >= 0)
                            {
                                origin = reader.GetEventOrigin(o_revOper_Idx);
                            }
                            if (o_revSeqNo_Idx >= 0)
                            {
                                // The value is read as eight bytes in reverse. For example, 00 00
                                // 00 00 00 00 01 02 becomes 0x0102, which is 258.
                                var data = (Byte[])reader.GetValue(o_revSeqNo_Idx);
                                // Byte array reversed, store: 0x11, 0x22, [Thus, 0x2211] read: [0x22, 0x11, \0, \0, \0, \0, \0, \0] by intel.
                                depRef = (UInt64)BitConverter.ToInt64(data.Reverse().ToArray(), 0);
                            }
                            if (o_xml_Idx >= 0)
                            {
                                // Only the root element's attributes are used. An attribute named
                                // like one of table.IdCols, ignoring case, is skipped, and every
                                // other attribute becomes a property.
                                var xmlFragment = reader.GetString(o_xml_Idx);
                                var xml = new XmlDocument();
                                xml.LoadXml(xmlFragment);

                                var attrs = xml.DocumentElement?.Attributes;
                                if (attrs != null)
                                {
                                    foreach (var attr in attrs.Cast<XmlAttribute>())
                                    {
                                        // Yields the position of the matching id column, or null
                                        // when no id column matches.
                                        int? idCol = table.IdCols.Select((r, n) => r.Equals(attr.LocalName, StringComparison.InvariantCultureIgnoreCase) ? (int?) n : null).FirstOrDefault(e => e.HasValue);
                                        if (!idCol.HasValue)
                                        {
                                            properties.Add(attr.LocalName, objectConv(attr.Value));
                                        }
                                    }
                                }
                            }

                            foreach (var t in rowIdxs)
                            {
                                properties.Add(t.Item2, objectConv(reader.GetValue(t.Item1)));
                            }

                            // Passes each id-bearing column to the calculator under its id column
                            // index; the row's object GUID is then computed from these values.
                            foreach (var t in objIdIdxs)
                            {
                                idCalc.OnColumnValue(t.Item2, reader.GetValue(t.Item1));
                            }
                            var revId = idCalc.CalculateGuid();
                            // The fourth header argument is 0 on every row; depRef carries the
                            // sequence value.
                            var header = new RevisionRecordHeader(objectType, revId, depRef, 0, captureTime.Value, origin);
                            var content = new RevisionRecordContent(properties, SchemaVersion);
                            var revision = new RevisionRecord(header, content);
                            var capture = new RevisionCapture(revLine, revision);
                            results.Add(capture);
                        }
                    }
                }
            });

            return results;
        }

        /// <summary>
        /// Deletes one captured row by its o_revid, the value Select returned as the capture's row
        /// id. The ulong is sent as decimal, and an id with no match deletes nothing.
        /// </summary>
        public void DeleteRow(IScopedConnection connection, HookedTable table, ulong recordRowId)
        {
            connection.Process((DbCommand cmd) =>
            {
                cmd.CommandText = string.Format("delete from {0}_rev where o_revid=@idParam", table.Name);

                DbParameter param;
                param = cmd.CreateParameter();
                param.ParameterName = "idParam";
                param.Direction = System.Data.ParameterDirection.Input;
                param.Value = new decimal(recordRowId);
                cmd.Parameters.Add(param);
                cmd.ExecuteNonQuery();
            });
        }
    }
}
