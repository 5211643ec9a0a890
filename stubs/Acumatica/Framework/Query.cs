// Stand-in for the Acumatica host: query execution over the in-memory rows, result sets and results.
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;

namespace PX.Data
{
    /// <summary>A select command read from the generic arguments of a select type: table, then joins, where and order.</summary>
    internal sealed class BqlQuery
    {
        static readonly ConcurrentDictionary<Type, BqlQuery> known = new ConcurrentDictionary<Type, BqlQuery>();
        public readonly Type Table;
        readonly List<Type> parts = new List<Type>();

        BqlQuery(Type table) { Table = table; }

        /// <summary>Whether the query reads the current row of another cache (Current&lt;&gt;, FromCurrent).</summary>
        public bool UsesCurrent => parts.Any(p => p.ToString().Contains("Current"));

        public static BqlQuery Of(Type selectType)
        {
            return known.GetOrAdd(selectType, t =>
            {
                while (!t.IsGenericType) t = t.BaseType;
                Type[] args = t.GetGenericArguments();
                var q = new BqlQuery(args[0]);
                foreach (Type a in args.Skip(1))
                {
                    if (typeof(IFbqlNode).IsAssignableFrom(a)) ((IFbqlNode)Activator.CreateInstance(a)).Describe(q.parts);
                    else if (typeof(IBqlJoin).IsAssignableFrom(a) || typeof(IBqlPred).IsAssignableFrom(a) || typeof(IBqlOrderBy).IsAssignableFrom(a)) q.parts.Add(a);
                }
                return q;
            });
        }

        /// <summary>The command of a selector: Search, Search2 or Search5 (whose GroupBy keeps the first row of each group).</summary>
        public static BqlQuery OfSearch(Type search)
        {
            return known.GetOrAdd(search, t =>
            {
                Type[] args = t.GetGenericArguments();
                var q = new BqlQuery(Rows.DacOf(args[0]));
                foreach (Type a in args.Skip(1))
                    if (a.IsGenericType && a.GetGenericTypeDefinition() == typeof(Aggregate<>)) q.groupBy = a.GetGenericArguments()[0].GetGenericArguments()[0];
                    else q.parts.Add(a);
                return q;
            });
        }

        Type groupBy;

        /// <summary>Runs the query in the graph: rows come from the graph's caches (stored rows merged with unsaved changes).</summary>
        public List<object[]> Select(PXGraph graph, object[] pars, out List<Type> tables, Type searchField = null, object searchValue = null)
        {
            var b = new BqlBuilder(graph, Table, pars);
            Func<BqlRow, bool?> where = null;
            var sorts = new List<BqlSortSpec>();
            foreach (Type p in parts)
            {
                if (typeof(IBqlJoin).IsAssignableFrom(p)) b.Join(p);
                else if (typeof(IBqlPred).IsAssignableFrom(p)) where = b.Pred(p);
                else ((IBqlOrderBy)Activator.CreateInstance(p)).Build(b, sorts);
            }
            if (searchField != null)
            {
                var col = b.Operand(searchField);
                Func<BqlRow, bool?> search = r => BqlLogic.Is(BqlLogic.Compare(col(r), searchValue), c => c == 0);
                where = where == null ? search : BqlLogic.And(where, search);
            }
            int n = b.Tables.Count;
            var rows = graph.Caches[Table].Candidates().Select(r => { var a = new object[n]; a[0] = r; return a; }).ToList();
            for (int j = 0; j < b.Joins.Count; j++)
            {
                var on = b.Joins[j].Value;
                bool left = b.Joins[j].Key;
                var candidates = graph.Caches[b.Tables[j + 1]].Candidates();
                var joined = new List<object[]>();
                foreach (var row in rows)
                {
                    bool any = false;
                    foreach (var c in candidates)
                    {
                        var a = (object[])row.Clone();
                        a[j + 1] = c;
                        if (on(new BqlRow(a)) == true) { joined.Add(a); any = true; }
                    }
                    if (!any && left) joined.Add(row);
                }
                rows = joined;
            }
            if (where != null) rows = rows.Where(r => where(new BqlRow(r)) == true).ToList();
            // Without ORDER BY a table is read in the order of its key, as from its primary key index.
            if (sorts.Count == 0)
                foreach (var k in Rows.Columns(Table).Where(c => c.IsKey && c.Ext == null))
                    sorts.Add(new BqlSortSpec(r => r.Items[0] == null ? null : k.Get(r.Items[0]), false));
            if (sorts.Count > 0)
            {
                var cmp = Comparer<object>.Create((x, y) => BqlLogic.Compare(x, y) ?? (x == null ? (y == null ? 0 : -1) : 1));
                IOrderedEnumerable<object[]> ordered = null;
                foreach (var s in sorts)
                {
                    Func<object[], object> key = r => s.Key(new BqlRow(r));
                    ordered = ordered == null
                        ? (s.Descending ? rows.OrderByDescending(key, cmp) : rows.OrderBy(key, cmp))
                        : (s.Descending ? ordered.ThenByDescending(key, cmp) : ordered.ThenBy(key, cmp));
                }
                rows = ordered.ToList();
            }
            if (groupBy != null)
            {
                var key = b.Operand(groupBy);
                rows = rows.GroupBy(r => key(new BqlRow(r))).Select(g => g.First()).ToList();
            }
            tables = b.Tables;
            return rows;
        }
    }

    public abstract class PXResult
    {
        internal object[] Items;

        protected PXResult(params object[] items) { Items = items; }

        public virtual T GetItem<T>() where T : class => (T)GetItem(typeof(T));

        internal object GetItem(Type t) => Items.FirstOrDefault(i => i != null && i.GetType() == t) ?? Items.FirstOrDefault(i => t.IsInstanceOfType(i));

        internal static PXResult Create(IList<Type> types, object[] items)
        {
            // Only one to four tables can be built here: a result with five or more tables indexes
            // past this array and throws, and an empty type list does too, while the host's
            // PXResult has generic forms for many more joined tables.
            Type def = new[] { typeof(PXResult<>), typeof(PXResult<,>), typeof(PXResult<,,>), typeof(PXResult<,,,>) }[types.Count - 1];
            return (PXResult)Activator.CreateInstance(def.MakeGenericType(types.ToArray()), items);
        }
    }

    public class PXResult<T0> : PXResult where T0 : class
    {
        public PXResult(T0 i0) : base(i0) { }
        protected PXResult(params object[] items) : base(items) { }
        public static implicit operator T0(PXResult<T0> r) => r?.Items[0] as T0;
    }

    public class PXResult<T0, T1> : PXResult<T0> where T0 : class where T1 : class
    {
        public PXResult(T0 i0, T1 i1) : base(i0, i1) { }
        protected PXResult(params object[] items) : base(items) { }
        public static implicit operator T1(PXResult<T0, T1> r) => r?.Items[1] as T1;
    }

    public class PXResult<T0, T1, T2> : PXResult<T0, T1> where T0 : class where T1 : class where T2 : class
    {
        public PXResult(T0 i0, T1 i1, T2 i2) : base(i0, i1, i2) { }
        protected PXResult(params object[] items) : base(items) { }
        public static implicit operator T2(PXResult<T0, T1, T2> r) => r?.Items[2] as T2;
    }

    public class PXResult<T0, T1, T2, T3> : PXResult<T0, T1, T2> where T0 : class where T1 : class where T2 : class where T3 : class
    {
        public PXResult(T0 i0, T1 i1, T2 i2, T3 i3) : base(i0, i1, i2, i3) { }
        public static implicit operator T3(PXResult<T0, T1, T2, T3> r) => r?.Items[3] as T3;
    }

    /// <summary>Rows of a select; converts to its first row (or null).</summary>
    public class PXResultset<T0> : List<PXResult<T0>> where T0 : class, IBqlTable, new()
    {
        public PXResultset() { }

        internal PXResultset(IEnumerable<PXResult<T0>> items) : base(items) { }

        /// <summary>Join tuples as results; a table missing from a LEFT JOIN gives an empty row, as in the host.</summary>
        internal static PXResultset<T0> Of(IList<Type> types, IEnumerable<object[]> rows)
            => new PXResultset<T0>(rows.Select(r => (PXResult<T0>)PXResult.Create(types, r.Select((o, i) => o ?? Rows.New(types[i])).ToArray())));

        /// <summary>Wraps what a view delegate yields: results, rows or join tuples.</summary>
        internal static PXResultset<T0> FromObjects(IEnumerable items)
        {
            var set = new PXResultset<T0>();
            if (items == null) return set;
            foreach (object o in items)
            {
                if (o is PXResult<T0> r) set.Add(r);
                else if (o is PXResult pr) set.Add(new PXResult<T0>(pr.GetItem(typeof(T0)) as T0));
                else if (o is T0 t) set.Add(new PXResult<T0>(t));
            }
            return set;
        }

        /// <summary>PXResultset&lt;T&gt;.From&lt;PXSelect&lt;...&gt;&gt;.Select(graph, ...): runs the named select.</summary>
        public static class From<TSelect> where TSelect : PXSelectBase<T0>
        {
            public static PXResultset<T0> Select(PXGraph graph, params object[] pars) => graph.Select<T0>(BqlQuery.Of(typeof(TSelect)), pars);
        }

        public static implicit operator T0(PXResultset<T0> set) => set != null && set.Count > 0 ? (T0)set[0] : null;
    }

    public static class GraphHelper
    {
        /// <summary>Rows of table T from results (picking T out of join tuples) or plain rows.</summary>
        public static IEnumerable<T> RowCast<T>(this IEnumerable source) where T : class
        {
            foreach (object o in source)
            {
                if (o is PXResult r) { if (r.GetItem(typeof(T)) is T t) yield return t; }
                else if (o is T t) yield return t;
            }
        }
    }
}
