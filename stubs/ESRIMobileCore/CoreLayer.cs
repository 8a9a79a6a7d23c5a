// Stand-in for ESRIMobileCore.dll (the native map renderer and cache engine of ESRI.ArcGIS.Mobile):
// a layer of the cache engine (the feature layer of the 9.3 classes, the feature source of the
// 10.x ones). Table F<id> holds the current version of every feature with its edit state
// (0 unedited, 2 deleted, 3 modified, 4 added), O<id> the original version of the edited ones,
// A<id> the attachments.
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Globalization;
using System.Linq;
using System.Text;
using ESRI.ArcGIS.Mobile.Geometries;
using ESRI.ArcGIS.Mobile.FeatureCaching;

namespace ESRI.ArcGIS.Mobile
{
    internal sealed class CoreLayer
    {
        internal static readonly string[] AttachmentFields = { "ATTACHMENTID", "REL_OBJECTID", "CONTENT_TYPE", "ATT_NAME", "DATA_SIZE", "GLOBALID", "REL_GLOBALID" };
        internal static readonly NativeFieldType[] AttachmentFieldTypes = { NativeFieldType.Oid, NativeFieldType.Int32, NativeFieldType.String, NativeFieldType.String, NativeFieldType.Int32, NativeFieldType.GlobalID, NativeFieldType.GlobalID };

        private const int Unedited = 0;

        internal readonly CoreCache Cache;
        internal readonly LayerSchema Schema;
        internal bool AllowDuplicateLabels;

        internal CoreLayer(CoreCache cache, LayerSchema schema)
        {
            Cache = cache;
            Schema = schema;
        }

        private string Features
        {
            get { return "F" + Schema.Id.ToString(CultureInfo.InvariantCulture); }
        }

        private string Originals
        {
            get { return "O" + Schema.Id.ToString(CultureInfo.InvariantCulture); }
        }

        private string Attachments
        {
            get { return "A" + Schema.Id.ToString(CultureInfo.InvariantCulture); }
        }

        private string FidColumn
        {
            get { return Quote(Schema.FidField); }
        }

        private static string Quote(string name)
        {
            return "\"" + name.Replace("\"", "\"\"") + "\"";
        }

        internal void CreateTables()
        {
            StringBuilder columns = new StringBuilder();
            foreach (FieldData field in Schema.Fields)
            {
                columns.Append(Quote(field.Name)).Append(' ').Append(CoreValues.SqlType(field.NativeType));
                if (string.Equals(field.Name, Schema.FidField, StringComparison.OrdinalIgnoreCase))
                {
                    columns.Append(" PRIMARY KEY");
                }
                columns.Append(", ");
            }
            columns.Append("__shape BLOB, __xmin REAL, __ymin REAL, __xmax REAL, __ymax REAL, __edit INTEGER NOT NULL DEFAULT 0");
            Cache.Execute("CREATE TABLE IF NOT EXISTS " + Features + " (" + columns + ")");
            Cache.Execute("CREATE TABLE IF NOT EXISTS " + Originals + " (" + columns + ")");
            Cache.Execute("CREATE TABLE IF NOT EXISTS " + Attachments + " (ATTACHMENTID INTEGER PRIMARY KEY, REL_OBJECTID INTEGER, CONTENT_TYPE TEXT, ATT_NAME TEXT, DATA_SIZE INTEGER, GLOBALID TEXT, REL_GLOBALID TEXT, __url TEXT, __edit INTEGER NOT NULL DEFAULT 0)");
        }

        #region Reading

        private static string StateCondition(EditState state)
        {
            switch (state)
            {
                case EditState.Original:
                    return "__edit = 0";
                case EditState.Deleted:
                    return "__edit = 2";
                case EditState.Modified:
                    return "__edit = 3";
                case EditState.Added:
                    return "__edit = 4";
                default:
                    return "__edit <> 2";
            }
        }

        /// <summary>
        /// The features in the edit state that lie in the extent, fit the where clause and have one
        /// of the ids (each condition only when given). The original versions are the unedited
        /// features with the originals of the edited ones. A where clause given a value names it @w.
        /// </summary>
        internal List<CoreFeature> Select(EditState state, Envelope extent, string whereClause, int[] fids, object whereValue = null)
        {
            List<object> values = new List<object>();
            StringBuilder filter = new StringBuilder();
            if (extent != null && !extent.IsEmpty)
            {
                filter.Append(" AND __xmax >= @p0 AND __xmin <= @p1 AND __ymax >= @p2 AND __ymin <= @p3");
                values.AddRange(new object[] { extent.XMin, extent.XMax, extent.YMin, extent.YMax });
            }
            if (fids != null && fids.Length > 0)
            {
                filter.Append(" AND ").Append(FidColumn).Append(" IN (");
                for (int i = 0; i < fids.Length; i++)
                {
                    filter.Append(i == 0 ? "" : ",").Append("@p").Append(values.Count);
                    values.Add(fids[i]);
                }
                filter.Append(")");
            }
            if (whereValue != null)
            {
                whereClause = whereClause.Replace("@w", "@p" + values.Count);
                values.Add(whereValue);
            }
            if (!string.IsNullOrEmpty(whereClause))
            {
                filter.Append(" AND (").Append(whereClause).Append(")");
            }
            string sql = "SELECT * FROM " + Features + " WHERE " + StateCondition(state) + filter;
            if (state == EditState.Original)
            {
                sql += " UNION ALL SELECT * FROM " + Originals + " WHERE 1 = 1" + filter;
            }
            sql += " ORDER BY " + FidColumn;
            List<CoreFeature> features = new List<CoreFeature>();
            lock (Cache.Sync)
            using (SQLiteCommand command = Cache.Command(sql, values.ToArray()))
            using (SQLiteDataReader reader = command.ExecuteReader())
            {
                while (reader.Read())
                {
                    features.Add(Read(reader, state == EditState.Original ? EditState.Original : (EditState?)null));
                }
            }
            return features;
        }

        private CoreFeature Read(SQLiteDataReader reader, EditState? state)
        {
            CoreFeature feature = new CoreFeature(this, Convert.ToInt32(reader[Schema.FidField], CultureInfo.InvariantCulture));
            for (int i = 0; i < Schema.Fields.Count; i++)
            {
                FieldData field = Schema.Fields[i];
                feature.Values[i] = CoreValues.FromStored(field.NativeType, reader[field.Name]);
            }
            feature.Geometry = CoreGeometry.FromBytes(reader["__shape"] as byte[]);
            feature.State = state ?? ToState(Convert.ToInt32(reader["__edit"], CultureInfo.InvariantCulture));
            return feature;
        }

        private static EditState ToState(int edit)
        {
            return edit == Unedited ? EditState.Original : (EditState)edit;
        }

        internal CoreFeature Current(int fid)
        {
            return Select(EditState.Current, null, null, new[] { fid }).FirstOrDefault();
        }

        private CoreFeature Stored(int fid)
        {
            lock (Cache.Sync)
            using (SQLiteCommand command = Cache.Command("SELECT * FROM " + Features + " WHERE " + FidColumn + " = @p0", fid))
            using (SQLiteDataReader reader = command.ExecuteReader())
            {
                return reader.Read() ? Read(reader, null) : null;
            }
        }

        internal CoreFeature Original(int fid)
        {
            lock (Cache.Sync)
            using (SQLiteCommand command = Cache.Command("SELECT * FROM " + Originals + " WHERE " + FidColumn + " = @p0", fid))
            using (SQLiteDataReader reader = command.ExecuteReader())
            {
                return reader.Read() ? Read(reader, EditState.Original) : null;
            }
        }

        internal int Count(EditState state)
        {
            string sql = "SELECT COUNT(*) FROM " + Features + " WHERE " + StateCondition(state);
            long count = Convert.ToInt64(Cache.Scalar(sql), CultureInfo.InvariantCulture);
            if (state == EditState.Original)
            {
                count += Convert.ToInt64(Cache.Scalar("SELECT COUNT(*) FROM " + Originals), CultureInfo.InvariantCulture);
            }
            return (int)count;
        }

        internal EditState StateOf(int fid)
        {
            object edit = Cache.Scalar("SELECT __edit FROM " + Features + " WHERE " + FidColumn + " = @p0", fid);
            return edit == null ? EditState.NotDefined : ToState(Convert.ToInt32(edit, CultureInfo.InvariantCulture));
        }

        internal bool HasEdits
        {
            get { return Convert.ToInt64(Cache.Scalar("SELECT COUNT(*) FROM " + Features + " WHERE __edit <> 0"), CultureInfo.InvariantCulture) > 0; }
        }

        /// <summary>
        /// An id for a feature added here: below zero (the server's ids are above), below every id
        /// stored and every id given out before. The server gives the feature its own id once it
        /// takes it.
        /// </summary>
        internal int NewFid()
        {
            string key = "nextfid" + Schema.Id.ToString(CultureInfo.InvariantCulture);
            byte[] stored = Cache.GetMeta(key);
            long next = stored == null ? -1 : BitConverter.ToInt64(stored, 0);
            foreach (string table in new[] { Features, Originals })
            {
                object min = Cache.Scalar("SELECT MIN(" + FidColumn + ") FROM " + table);
                if (min != null)
                {
                    next = Math.Min(next, Convert.ToInt64(min, CultureInfo.InvariantCulture) - 1);
                }
            }
            Cache.SetMeta(key, BitConverter.GetBytes(next - 1));
            return (int)next;
        }

        #endregion

        #region Writing

        private void Write(string table, CoreFeature feature, int edit)
        {
            StringBuilder names = new StringBuilder();
            StringBuilder parameters = new StringBuilder();
            List<object> values = new List<object>();
            for (int i = 0; i < Schema.Fields.Count; i++)
            {
                FieldData field = Schema.Fields[i];
                names.Append(Quote(field.Name)).Append(", ");
                parameters.Append("@p").Append(values.Count).Append(", ");
                values.Add(i == Schema.FidIndex ? feature.Fid : CoreValues.ToStored(field.NativeType, feature.Values[i]));
            }
            Envelope extent = feature.Geometry == null ? new Envelope() : feature.Geometry.Extent;
            names.Append("__shape, __xmin, __ymin, __xmax, __ymax, __edit");
            for (int i = 0; i < 6; i++)
            {
                parameters.Append(i == 0 ? "" : ", ").Append("@p").Append(values.Count + i);
            }
            values.Add(feature.Geometry == null ? null : feature.Geometry.ToBytes());
            if (extent.IsEmpty)
            {
                values.AddRange(new object[] { null, null, null, null });
            }
            else
            {
                values.AddRange(new object[] { extent.XMin, extent.YMin, extent.XMax, extent.YMax });
            }
            values.Add(edit);
            Cache.Execute("INSERT OR REPLACE INTO " + table + " (" + names + ") VALUES (" + parameters + ")", values.ToArray());
        }

        private void Remove(string table, int fid)
        {
            Cache.Execute("DELETE FROM " + table + " WHERE " + FidColumn + " = @p0", fid);
        }

        /// <summary>
        /// Keeps the stored version of an unedited feature as its original, before it is edited.
        /// </summary>
        private void KeepOriginal(CoreFeature stored)
        {
            if (Original(stored.Fid) == null)
            {
                Write(Originals, stored, Unedited);
            }
        }

        private static void Grow(Envelope changed, CoreFeature feature)
        {
            if (changed != null && feature != null && feature.Geometry != null)
            {
                changed.Union(feature.Geometry.Extent);
            }
        }

        internal TransactionErrors SaveNew(CoreFeature feature)
        {
            if (feature.Fid >= 0)
            {
                return TransactionErrors.InvalidFIDForNewFeature;
            }
            if (Stored(feature.Fid) != null || Original(feature.Fid) != null)
            {
                return TransactionErrors.NewFeatureAlreadyExists;
            }
            Write(Features, feature, (int)EditState.Added);
            return TransactionErrors.NoError;
        }

        internal TransactionErrors SaveModified(CoreFeature feature)
        {
            CoreFeature stored = Stored(feature.Fid);
            if (stored == null)
            {
                return TransactionErrors.InvalidFIDForOriginalFeature;
            }
            if (stored.State == EditState.Deleted)
            {
                return TransactionErrors.FeatureIsDeleted;
            }
            int edit = (int)EditState.Modified;
            if (stored.State == EditState.Added)
            {
                edit = (int)EditState.Added;
            }
            else if (stored.State == EditState.Original)
            {
                KeepOriginal(stored);
            }
            Write(Features, feature, edit);
            return TransactionErrors.NoError;
        }

        /// <summary>
        /// A feature as the server has it: it replaces an unedited one; of an edited one only the
        /// original is replaced, the local edit stays.
        /// </summary>
        internal TransactionErrors SaveOriginal(CoreFeature feature)
        {
            CoreFeature stored = Stored(feature.Fid);
            if (stored == null || stored.State == EditState.Original)
            {
                Write(Features, feature, Unedited);
            }
            else if (stored.State == EditState.Added)
            {
                return TransactionErrors.FeatureAlreadyExists;
            }
            else
            {
                Write(Originals, feature, Unedited);
            }
            return TransactionErrors.NoError;
        }

        internal void Delete(IEnumerable<int> fids, Envelope changed)
        {
            foreach (int fid in fids)
            {
                CoreFeature stored = Stored(fid);
                if (stored == null || stored.State == EditState.Deleted)
                {
                    continue;
                }
                Grow(changed, stored);
                if (stored.State == EditState.Added)
                {
                    Remove(Features, fid);
                    continue;
                }
                if (stored.State == EditState.Original)
                {
                    KeepOriginal(stored);
                }
                Cache.Execute("UPDATE " + Features + " SET __edit = 2 WHERE " + FidColumn + " = @p0", fid);
            }
        }

        /// <summary>
        /// Undoes the edits of the features (of every edited feature when no id is given): added
        /// features go, modified and deleted ones get their original back. Returns the ids undone.
        /// </summary>
        internal int[] CancelEdits(int[] fids, Envelope changed)
        {
            if (fids == null || fids.Length == 0)
            {
                fids = Select(EditState.Added, null, null, null).Concat(Select(EditState.Modified, null, null, null)).Concat(Select(EditState.Deleted, null, null, null)).Select(f => f.Fid).ToArray();
            }
            List<int> canceled = new List<int>();
            foreach (int fid in fids)
            {
                CoreFeature stored = Stored(fid);
                if (stored == null || stored.State == EditState.Original)
                {
                    continue;
                }
                Grow(changed, stored);
                Remove(Features, fid);
                CoreFeature original = Original(fid);
                if (original != null)
                {
                    Grow(changed, original);
                    Write(Features, original, Unedited);
                    Remove(Originals, fid);
                }
                canceled.Add(fid);
            }
            return canceled.ToArray();
        }

        /// <summary>
        /// The server took the edits: added features get the ids the server gave them, and every
        /// edit becomes the unedited state.
        /// </summary>
        internal void Commit(int[] oldFids, int[] newFids, int count)
        {
            for (int i = 0; i < count; i++)
            {
                int oldFid = oldFids[i];
                int newFid = newFids != null && i < newFids.Length ? newFids[i] : oldFid;
                CoreFeature stored = Stored(oldFid);
                Remove(Originals, oldFid);
                if (stored == null)
                {
                    continue;
                }
                Remove(Features, oldFid);
                if (stored.State == EditState.Deleted)
                {
                    continue;
                }
                stored.Fid = newFid;
                Write(Features, stored, Unedited);
                Cache.Execute("UPDATE " + Attachments + " SET REL_OBJECTID = @p0 WHERE REL_OBJECTID = @p1", newFid, oldFid);
            }
        }

        /// <summary>
        /// Takes the features out of the cache altogether, edits and originals.
        /// </summary>
        internal void RemoveAll(IEnumerable<int> fids, Envelope changed)
        {
            foreach (int fid in fids)
            {
                Grow(changed, Stored(fid));
                Remove(Features, fid);
                Remove(Originals, fid);
            }
        }

        /// <summary>
        /// Takes unedited features out of the cache (data removed from a device); returns their ids.
        /// </summary>
        internal int[] RemoveUnedited(Envelope extent, string whereClause, int[] fids)
        {
            int[] removed = Select(EditState.Current, extent, whereClause, fids).Where(f => f.State == EditState.Original).Select(f => f.Fid).ToArray();
            foreach (int fid in removed)
            {
                Remove(Features, fid);
            }
            return removed;
        }

        /// <summary>
        /// Applies the edits of a writer in one transaction and reports what they touched.
        /// </summary>
        internal bool Apply(CoreFeatureWriter writer, List<int> added, List<int> updated, List<int> removed, Envelope changed)
        {
            return Cache.InTransaction(delegate
            {
                foreach (KeyValuePair<EditState, CoreFeature> edit in writer.Edits)
                {
                    CoreFeature feature = edit.Value;
                    switch (edit.Key)
                    {
                        case EditState.Added:
                            if (SaveNew(feature) != TransactionErrors.NoError)
                            {
                                return false;
                            }
                            Grow(changed, feature);
                            added.Add(feature.Fid);
                            break;
                        case EditState.Modified:
                            Grow(changed, Stored(feature.Fid));
                            if (SaveModified(feature) != TransactionErrors.NoError)
                            {
                                return false;
                            }
                            Grow(changed, feature);
                            updated.Add(feature.Fid);
                            break;
                        case EditState.Deleted:
                            Delete(new[] { feature.Fid }, changed);
                            removed.Add(feature.Fid);
                            break;
                    }
                }
                writer.Edits.Clear();
                return true;
            });
        }

        #endregion

        #region Cached areas and metadata

        private string CachedKey
        {
            get { return "cached" + Schema.Id.ToString(CultureInfo.InvariantCulture); }
        }

        internal List<Envelope> CachedAreas
        {
            get
            {
                List<Envelope> areas = new List<Envelope>();
                byte[] data = Cache.GetMeta(CachedKey);
                for (int i = 0; data != null && i + 32 <= data.Length; i += 32)
                {
                    areas.Add(new Envelope(BitConverter.ToDouble(data, i), BitConverter.ToDouble(data, i + 8), BitConverter.ToDouble(data, i + 16), BitConverter.ToDouble(data, i + 24)));
                }
                return areas;
            }
        }

        internal void MarkAsCached(Envelope extent)
        {
            if (extent == null || extent.IsEmpty)
            {
                return;
            }
            List<byte> data = new List<byte>(Cache.GetMeta(CachedKey) ?? new byte[0]);
            foreach (double value in new[] { extent.XMin, extent.YMin, extent.XMax, extent.YMax })
            {
                data.AddRange(BitConverter.GetBytes(value));
            }
            Cache.SetMeta(CachedKey, data.ToArray());
        }

        /// <summary>
        /// The parts of the extent not cached yet.
        /// </summary>
        internal List<Envelope> MissingAreas(Envelope extent)
        {
            List<Envelope> missing = new List<Envelope> { new Envelope(extent) };
            foreach (Envelope cached in CachedAreas)
            {
                List<Envelope> rest = new List<Envelope>();
                foreach (Envelope part in missing)
                {
                    if (!part.Intersects(cached))
                    {
                        rest.Add(part);
                    }
                    else if (!cached.Contains(part))
                    {
                        rest.AddRange(part.Subtract(cached).Where(e => !e.IsEmpty && e.Width > 0 && e.Height > 0));
                    }
                }
                missing = rest;
            }
            return missing;
        }

        internal byte[] MetaData
        {
            get { return Cache.GetMeta("metadata" + Schema.Id.ToString(CultureInfo.InvariantCulture)); }
            set { Cache.SetMeta("metadata" + Schema.Id.ToString(CultureInfo.InvariantCulture), value == null || value.Length == 0 ? null : value); }
        }

        #endregion

        #region Attachments

        private static void AttachmentState(EditState state, out string condition)
        {
            switch (state)
            {
                case EditState.Original:
                    condition = "__edit IN (0, 2)";
                    break;
                case EditState.Added:
                    condition = "__edit = 4";
                    break;
                case EditState.Deleted:
                    condition = "__edit = 2";
                    break;
                case EditState.Modified:
                    condition = "0 = 1";
                    break;
                default:
                    condition = "__edit IN (0, 4)";
                    break;
            }
        }

        internal List<CoreAttachment> SelectAttachments(EditState state, int[] fids)
        {
            string condition;
            AttachmentState(state, out condition);
            List<object> values = new List<object>();
            string sql = "SELECT * FROM " + Attachments + " WHERE " + condition;
            if (fids != null && fids.Length > 0)
            {
                sql += " AND REL_OBJECTID IN (" + string.Join(",", fids.Select((f, i) => "@p" + i)) + ")";
                values.AddRange(fids.Cast<object>());
            }
            List<CoreAttachment> attachments = new List<CoreAttachment>();
            lock (Cache.Sync)
            using (SQLiteCommand command = Cache.Command(sql + " ORDER BY ATTACHMENTID", values.ToArray()))
            using (SQLiteDataReader reader = command.ExecuteReader())
            {
                while (reader.Read())
                {
                    CoreAttachment attachment = new CoreAttachment { Values = new object[AttachmentFields.Length] };
                    for (int i = 0; i < AttachmentFields.Length; i++)
                    {
                        attachment.Values[i] = CoreValues.FromStored(AttachmentFieldTypes[i], reader[AttachmentFields[i]]);
                    }
                    attachment.Id = Convert.ToInt32(attachment.Values[0], CultureInfo.InvariantCulture);
                    attachment.FeatureId = Convert.ToInt32(attachment.Values[1], CultureInfo.InvariantCulture);
                    attachments.Add(attachment);
                }
            }
            return attachments;
        }

        /// <summary>
        /// Stores an attachment with the edit state given (0 for one the server has, 4 for a new one).
        /// </summary>
        internal void SaveAttachment(int id, int featureId, string contentType, string name, int size, string globalId, string featureGlobalId, string url, int edit)
        {
            Cache.Execute("INSERT OR REPLACE INTO " + Attachments + " (ATTACHMENTID, REL_OBJECTID, CONTENT_TYPE, ATT_NAME, DATA_SIZE, GLOBALID, REL_GLOBALID, __url, __edit) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8)",
                id, featureId, contentType, name, size,
                CoreValues.ToStored(NativeFieldType.GlobalID, globalId), CoreValues.ToStored(NativeFieldType.GlobalID, featureGlobalId), url, edit);
        }

        /// <summary>
        /// The server took the new attachments: they become unedited.
        /// </summary>
        internal void CommitAttachments(int[] ids, int count)
        {
            for (int i = 0; i < count; i++)
            {
                Cache.Execute("UPDATE " + Attachments + " SET __edit = 0 WHERE ATTACHMENTID = @p0", ids[i]);
            }
        }

        internal void RemoveAttachments(int[] ids, int count)
        {
            for (int i = 0; i < count; i++)
            {
                Cache.Execute("DELETE FROM " + Attachments + " WHERE ATTACHMENTID = @p0", ids[i]);
            }
        }

        #endregion
    }
}
