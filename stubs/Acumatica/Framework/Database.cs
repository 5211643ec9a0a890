// Stand-in for the Acumatica host: the in-memory database (one table per root DAC) and PXDatabase.
using System;
using System.Collections.Generic;
using System.Linq;
using PX.Common;

namespace PX.Data
{
    /// <summary>A stored row: column values by name, and the DAC type it was saved as.</summary>
    internal sealed class PXRecord
    {
        public Type Type;
        public int Version;
        public readonly Dictionary<string, object> Values = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
    }

    internal static class PXStore
    {
        public static readonly object Sync = new object();
        static readonly Dictionary<Type, List<PXRecord>> tables = new Dictionary<Type, List<PXRecord>>();
        static readonly Dictionary<string, int> identities = new Dictionary<string, int>();
        static readonly System.Collections.Concurrent.ConcurrentDictionary<Type, bool> projections = new System.Collections.Concurrent.ConcurrentDictionary<Type, bool>();
        public static int Version;

        static List<PXRecord> Table(Type dac)
        {
            Type root = Rows.Root(dac);
            if (!tables.TryGetValue(root, out var list)) tables[root] = list = new List<PXRecord>();
            return list;
        }

        /// <summary>A DAC that only re-maps its table (no field of its own, e.g. BAccount2) sees every row of the table.</summary>
        static bool IsProjection(Type dac) => projections.GetOrAdd(dac, t =>
        {
            Type root = Rows.Root(t);
            return root != t && Rows.Columns(t).All(c => c.Ext != null || Rows.Find(root, null, c.Prop.Name) != null);
        });

        /// <summary>Stored rows visible as the given DAC.</summary>
        public static List<PXRecord> Records(Type dac)
        {
            lock (Sync)
            {
                bool all = IsProjection(dac);
                return Table(dac).Where(r => all || dac.IsAssignableFrom(r.Type)).ToList();
            }
        }

        /// <summary>A fresh object of the row (the saved DAC type, or the asked one for projections) with its extensions.</summary>
        public static object Materialize(PXRecord rec, Type asType)
        {
            object row = Rows.New(asType.IsAssignableFrom(rec.Type) ? rec.Type : asType);
            lock (Sync)
                foreach (var c in Rows.Columns(row.GetType()))
                    if (rec.Values.TryGetValue(c.Name, out object v)) c.SetStored(row, v);
            return row;
        }

        public static PXRecord Insert(object row)
        {
            lock (Sync)
            {
                var rec = new PXRecord { Type = row.GetType() };
                foreach (var c in Rows.Columns(rec.Type).Where(c => c.IsIdentity))
                {
                    object v = c.Get(row);
                    if (v == null || System.Convert.ToInt64(v) <= 0)
                    {
                        string key = Rows.Root(rec.Type).FullName + "." + c.Name;
                        identities.TryGetValue(key, out int last);
                        identities[key] = ++last;
                        c.Set(row, last);
                    }
                }
                Write(rec, row);
                Table(rec.Type).Add(rec);
                return rec;
            }
        }

        /// <summary>Writes the row's values; when two fields map to one column, the one that was changed wins.</summary>
        public static void Write(PXRecord rec, object row)
        {
            lock (Sync)
            {
                foreach (var g in Rows.Columns(row.GetType()).GroupBy(c => c.Name, StringComparer.OrdinalIgnoreCase))
                {
                    rec.Values.TryGetValue(g.Key, out object old);
                    var values = g.Select(c => c.GetStored(row)).ToList();
                    int changed = values.FindIndex(v => !Equals(v, old));
                    rec.Values[g.Key] = changed >= 0 ? values[changed] : old;
                }
                rec.Version++;
                Version++;
            }
        }

        public static void Delete(PXRecord rec)
        {
            lock (Sync)
            {
                Table(rec.Type).Remove(rec);
                Version++;
            }
        }

        public static void Assign(PXRecord rec, string column, object value)
        {
            rec.Values[column] = value;
            rec.Version++;
            Version++;
        }
    }

    /// <summary>
    /// Acumatica's PXDbType names many more SQL types, such as Bit, UniqueIdentifier and DateTime,
    /// but this stub has only these two.
    /// </summary>
    public enum PXDbType { Int, NVarChar }

    /// <summary>
    /// Acumatica's PXComp also has ordering and pattern comparisons such as GT, LT and LIKE, but
    /// only these four exist here.
    /// </summary>
    public enum PXComp { EQ, NE, ISNULL, ISNOTNULL }

    public abstract class PXDataFieldParam
    {
        protected PXDataFieldParam(Type field, object value) { Field = field; Value = value; }
        internal Type Field;
        internal object Value;
        internal PXComp Comp = PXComp.EQ;

        internal string Column => Rows.Find(Rows.DacOf(Field) ?? typeof(object), Field)?.Name ?? Field.Name;
    }

    public class PXDataField : PXDataFieldParam
    {
        protected PXDataField(Type field) : base(field, null) { }
    }

    public class PXDataField<TField> : PXDataField where TField : IBqlField
    {
        public PXDataField() : base(typeof(TField)) { }
    }

    public class PXDataFieldAssign<TField> : PXDataFieldParam where TField : IBqlField
    {
        public PXDataFieldAssign(object value) : base(typeof(TField), value) { }
    }

    public class PXDataFieldRestrict<TField> : PXDataFieldParam where TField : IBqlField
    {
        public PXDataFieldRestrict(object value) : base(typeof(TField), value) { }
        /// <summary>
        /// The SQL type and length are ignored here, while Acumatica uses them to type the query
        /// parameter; only the value and the comparison take effect.
        /// </summary>
        public PXDataFieldRestrict(PXDbType valueType, int? valueLength, object value, PXComp comp) : base(typeof(TField), value) { Comp = comp; }
    }

    /// <summary>One row read by PXDatabase.SelectSingle: the values of the fields asked for, by position.</summary>
    public class PXDataRecord : IDisposable
    {
        readonly object[] values;
        internal PXDataRecord(object[] values) { this.values = values; }
        /// <summary>
        /// Only GetBoolean exists in this stub, while Acumatica's PXDataRecord also reads strings,
        /// integers, GUIDs and other types by position.
        /// </summary>
        public bool? GetBoolean(int i) => values[i] == null ? (bool?)null : System.Convert.ToBoolean(values[i]);
        public void Dispose() { }
    }

    public static class PXDatabase
    {
        static readonly Dictionary<string, KeyValuePair<object, int>> slots = new Dictionary<string, KeyValuePair<object, int>>();

        static bool Matches(PXRecord r, IEnumerable<PXDataFieldParam> restricts) => restricts.All(p =>
        {
            r.Values.TryGetValue(p.Column, out object v);
            switch (p.Comp)
            {
                case PXComp.ISNULL: return v == null;
                case PXComp.ISNOTNULL: return v != null;
                case PXComp.NE: return BqlLogic.Compare(v, p.Value) is int ne && ne != 0;
                default: return BqlLogic.Compare(v, p.Value) == 0;
            }
        });

        /// <summary>The first stored row of the table, restricted by any PXDataFieldRestrict; null when there is none.</summary>
        public static PXDataRecord SelectSingle<Table>(params PXDataFieldParam[] pars) where Table : IBqlTable
        {
            lock (PXStore.Sync)
            {
                var rec = PXStore.Records(typeof(Table)).FirstOrDefault(r => Matches(r, pars.Where(p => !(p is PXDataField))));
                if (rec == null) return null;
                return new PXDataRecord(pars.OfType<PXDataField>().Select(p => rec.Values.TryGetValue(p.Column, out object v) ? v : null).ToArray());
            }
        }

        /// <summary>Sets the assigned columns on every stored row that meets the restrictions; true when a row changed.</summary>
        public static bool Update<Table>(params PXDataFieldParam[] pars) where Table : IBqlTable
        {
            lock (PXStore.Sync)
            {
                var assigns = pars.Where(p => p.GetType().IsGenericType && p.GetType().GetGenericTypeDefinition() == typeof(PXDataFieldAssign<>)).ToList();
                var rows = PXStore.Records(typeof(Table)).Where(r => Matches(r, pars.Except(assigns))).ToList();
                foreach (var r in rows)
                    foreach (var a in assigns) PXStore.Assign(r, a.Column, a.Value);
                return rows.Count > 0;
            }
        }

        public static IEnumerable<Table> SelectRecords<Table>() where Table : class, IBqlTable, new()
            => PXStore.Records(typeof(Table)).Select(r => (Table)PXStore.Materialize(r, typeof(Table))).ToList();

        /// <summary>A cached object built once by Prefetch(); built again after ResetSlot or when a watched table changed.</summary>
        public static T GetSlot<T>(string key, params Type[] tables) where T : class, IPrefetchable, new()
        {
            lock (slots)
            {
                // One global store version is compared here, so a write to any stored table
                // rebuilds the slot, while Acumatica rebuilds it only when one of the listed
                // tables changes. With no table type listed, the version is 0 and the slot stays
                // until ResetSlot.
                int version = tables.Any(t => typeof(IBqlTable).IsAssignableFrom(t)) ? PXStore.Version : 0;
                if (slots.TryGetValue(key, out var s) && s.Value == version && s.Key is T found) return found;
                var slot = new T();
                slot.Prefetch();
                slots[key] = new KeyValuePair<object, int>(slot, version);
                return slot;
            }
        }

        public static void ResetSlot<T>(string key, params Type[] tables) where T : class
        {
            lock (slots) slots.Remove(key);
        }
    }

    /// <summary>PXUpdate&lt;Set&lt;F, V&gt;, Table, Where&lt;...&gt;&gt;.Update(graph): a set-based update of stored rows.</summary>
    public static class PXUpdate<TSet, Table, TWhere> where Table : class, IBqlTable, new()
    {
        public static int Update(PXGraph graph, params object[] pars)
        {
            Type[] set = typeof(TSet).GetGenericArguments();
            object value = Activator.CreateInstance(set[1]) is IBqlOperandNode node ? node.Build(new BqlBuilder(graph, typeof(Table), pars))(null) : null;
            var where = new BqlBuilder(graph, typeof(Table), pars).Pred(typeof(TWhere));
            int n = 0;
            lock (PXStore.Sync)
                foreach (var rec in PXStore.Records(typeof(Table)))
                {
                    object row = PXStore.Materialize(rec, typeof(Table));
                    if (where(new BqlRow(new[] { row })) != true) continue;
                    PXStore.Assign(rec, Rows.Find(typeof(Table), set[0])?.Name ?? set[0].Name, value);
                    n++;
                }
            return n;
        }
    }
}
