// Stand-in for the Acumatica host: classic BQL building blocks, each of which knows how to evaluate itself in memory.
using System;
using System.Collections.Generic;
using Pred = System.Func<PX.Data.BqlRow, bool?>;

namespace PX.Data
{
    // Evaluation contracts. A BQL type is instantiated and builds a closure; parameters are taken in textual order.
    internal interface IBqlPred { Pred Build(BqlBuilder b); }
    internal interface IBqlComparison { Func<BqlRow, object, bool?> Build(BqlBuilder b); }
    internal interface IBqlOperandNode { Func<BqlRow, object> Build(BqlBuilder b); }
    internal interface IBqlChain { void Build(BqlBuilder b, BqlTerms terms); }
    internal interface IBqlJoin { void Build(BqlBuilder b); }
    internal interface IBqlSort { void Build(BqlBuilder b, List<BqlSortSpec> list); }
    internal interface IBqlOrderBy { void Build(BqlBuilder b, List<BqlSortSpec> list); }

    public sealed class Where<TOperand, TComparison> : IBqlPred
    {
        Pred IBqlPred.Build(BqlBuilder b) => b.Compare(typeof(TOperand), typeof(TComparison));
    }

    public sealed class Where<TOperand, TComparison, TNextOperator> : IBqlPred
    {
        Pred IBqlPred.Build(BqlBuilder b) => b.Chain(b.Compare(typeof(TOperand), typeof(TComparison)), typeof(TNextOperator));
    }

    public sealed class Where<TCondition> : IBqlPred
    {
        Pred IBqlPred.Build(BqlBuilder b) => b.Pred(typeof(TCondition));
    }

    public sealed class Where2<TCondition, TNextOperator> : IBqlPred
    {
        Pred IBqlPred.Build(BqlBuilder b) => b.Chain(b.Pred(typeof(TCondition)), typeof(TNextOperator));
    }

    public sealed class Not<TOperand, TComparison> : IBqlPred
    {
        Pred IBqlPred.Build(BqlBuilder b) => BqlLogic.Not(b.Compare(typeof(TOperand), typeof(TComparison)));
    }

    public sealed class And<TOperand, TComparison> : IBqlChain
    {
        void IBqlChain.Build(BqlBuilder b, BqlTerms t) => t.Add(false, b.Compare(typeof(TOperand), typeof(TComparison)));
    }

    public sealed class And<TOperand, TComparison, TNextOperator> : IBqlChain
    {
        void IBqlChain.Build(BqlBuilder b, BqlTerms t)
        {
            t.Add(false, b.Compare(typeof(TOperand), typeof(TComparison)));
            b.ChainInto(typeof(TNextOperator), t);
        }
    }

    public sealed class And<TCondition> : IBqlChain
    {
        void IBqlChain.Build(BqlBuilder b, BqlTerms t) => t.Add(false, b.Pred(typeof(TCondition)));
    }

    public sealed class And2<TCondition, TNextOperator> : IBqlChain
    {
        void IBqlChain.Build(BqlBuilder b, BqlTerms t)
        {
            t.Add(false, b.Pred(typeof(TCondition)));
            b.ChainInto(typeof(TNextOperator), t);
        }
    }

    public sealed class Or<TOperand, TComparison> : IBqlChain
    {
        void IBqlChain.Build(BqlBuilder b, BqlTerms t) => t.Add(true, b.Compare(typeof(TOperand), typeof(TComparison)));
    }

    public sealed class Or<TOperand, TComparison, TNextOperator> : IBqlChain
    {
        void IBqlChain.Build(BqlBuilder b, BqlTerms t)
        {
            t.Add(true, b.Compare(typeof(TOperand), typeof(TComparison)));
            b.ChainInto(typeof(TNextOperator), t);
        }
    }

    public sealed class Or<TCondition> : IBqlChain
    {
        void IBqlChain.Build(BqlBuilder b, BqlTerms t) => t.Add(true, b.Pred(typeof(TCondition)));
    }

    public sealed class Or2<TCondition, TNextOperator> : IBqlChain
    {
        void IBqlChain.Build(BqlBuilder b, BqlTerms t)
        {
            t.Add(true, b.Pred(typeof(TCondition)));
            b.ChainInto(typeof(TNextOperator), t);
        }
    }

    public sealed class Equal<TOperand> : IBqlComparison
    {
        Func<BqlRow, object, bool?> IBqlComparison.Build(BqlBuilder b) { var r = b.Operand(typeof(TOperand)); return (row, v) => BqlLogic.Is(BqlLogic.Compare(v, r(row)), c => c == 0); }
    }

    public sealed class NotEqual<TOperand> : IBqlComparison
    {
        Func<BqlRow, object, bool?> IBqlComparison.Build(BqlBuilder b) { var r = b.Operand(typeof(TOperand)); return (row, v) => BqlLogic.Is(BqlLogic.Compare(v, r(row)), c => c != 0); }
    }

    public sealed class GreaterEqual<TOperand> : IBqlComparison
    {
        Func<BqlRow, object, bool?> IBqlComparison.Build(BqlBuilder b) { var r = b.Operand(typeof(TOperand)); return (row, v) => BqlLogic.Is(BqlLogic.Compare(v, r(row)), c => c >= 0); }
    }

    /// <summary>Substring match (LIKE '%x%'), case-insensitive.</summary>
    public sealed class Contains<TOperand> : IBqlComparison
    {
        Func<BqlRow, object, bool?> IBqlComparison.Build(BqlBuilder b)
        {
            var r = b.Operand(typeof(TOperand));
            return (row, v) =>
            {
                object s = r(row);
                if (v == null || s == null) return null;
                return v.ToString().IndexOf(s.ToString(), StringComparison.OrdinalIgnoreCase) >= 0;
            };
        }
    }

    public sealed class IsNull : IBqlComparison
    {
        Func<BqlRow, object, bool?> IBqlComparison.Build(BqlBuilder b) => (row, v) => v == null;
    }

    public sealed class IsNotNull : IBqlComparison
    {
        Func<BqlRow, object, bool?> IBqlComparison.Build(BqlBuilder b) => (row, v) => v != null;
    }

    /// <summary>Positional parameter of Select(graph, params).</summary>
    public sealed class Required<TField> : IBqlOperandNode
    {
        Func<BqlRow, object> IBqlOperandNode.Build(BqlBuilder b) { object v = b.NextParam(); return r => v; }
    }

    /// <summary>Positional parameter if one is passed, else the value of the current row.</summary>
    public sealed class Optional<TField> : IBqlOperandNode
    {
        Func<BqlRow, object> IBqlOperandNode.Build(BqlBuilder b)
        {
            if (!b.HasParam) return b.Current(typeof(TField));
            object v = b.NextParam();
            return r => v;
        }
    }

    public sealed class Current<TField> : IBqlOperandNode
    {
        Func<BqlRow, object> IBqlOperandNode.Build(BqlBuilder b) => b.Current(typeof(TField));
    }

    public sealed class Current2<TField> : IBqlOperandNode
    {
        Func<BqlRow, object> IBqlOperandNode.Build(BqlBuilder b) => b.Current(typeof(TField));
    }

    public sealed class InnerJoin<TTable, TOn> : IBqlJoin
    {
        void IBqlJoin.Build(BqlBuilder b) => b.AddJoin(typeof(TTable), false, typeof(TOn));
    }

    public sealed class InnerJoin<TTable, TOn, TNextJoin> : IBqlJoin
    {
        void IBqlJoin.Build(BqlBuilder b) { b.AddJoin(typeof(TTable), false, typeof(TOn)); b.Join(typeof(TNextJoin)); }
    }

    public sealed class LeftJoin<TTable, TOn> : IBqlJoin
    {
        void IBqlJoin.Build(BqlBuilder b) => b.AddJoin(typeof(TTable), true, typeof(TOn));
    }

    public sealed class LeftJoin<TTable, TOn, TNextJoin> : IBqlJoin
    {
        void IBqlJoin.Build(BqlBuilder b) { b.AddJoin(typeof(TTable), true, typeof(TOn)); b.Join(typeof(TNextJoin)); }
    }

    public sealed class On<TOperand, TComparison> : IBqlPred
    {
        Pred IBqlPred.Build(BqlBuilder b) => b.Compare(typeof(TOperand), typeof(TComparison));
    }

    public sealed class On<TOperand, TComparison, TNextOperator> : IBqlPred
    {
        Pred IBqlPred.Build(BqlBuilder b) => b.Chain(b.Compare(typeof(TOperand), typeof(TComparison)), typeof(TNextOperator));
    }

    public sealed class OrderBy<TSort> : IBqlOrderBy
    {
        void IBqlOrderBy.Build(BqlBuilder b, List<BqlSortSpec> list) => b.Sort(typeof(TSort), list);
    }

    public sealed class Asc<TField> : IBqlSort
    {
        void IBqlSort.Build(BqlBuilder b, List<BqlSortSpec> list) => list.Add(new BqlSortSpec(b.Operand(typeof(TField)), false));
    }

    public sealed class Desc<TField> : IBqlSort
    {
        void IBqlSort.Build(BqlBuilder b, List<BqlSortSpec> list) => list.Add(new BqlSortSpec(b.Operand(typeof(TField)), true));
    }

    // The commands of selectors (see BqlQuery.OfSearch): the searched field's table, joins, where and grouping.
    public sealed class Search<TField, TWhere> { }
    public sealed class Search2<TField, TJoin, TWhere> { }
    public sealed class Search5<TField, TJoin, TWhere, TAggregate> { }
    /// <summary>
    /// Aggregate and GroupBy hold only their type arguments and evaluate nothing themselves, unlike
    /// Acumatica's, where each of these types renders its own part of the SQL statement.
    /// </summary>
    public sealed class Aggregate<TFunction> { }
    public sealed class GroupBy<TField> { }

    /// <summary>Rows the user may see; the stand-in has no row-level access rights, so every row.</summary>
    public sealed class Match<TUser> : IBqlPred
    {
        Pred IBqlPred.Build(BqlBuilder b) => r => true;
    }

    /// <summary>Assignment in PXUpdate&lt;Set&lt;F, V&gt;, ...&gt;.</summary>
    public sealed class Set<TField, TValue> { }

    /// <summary>A flat And/Or chain: (is-or, condition) pairs.</summary>
    internal sealed class BqlTerms : List<KeyValuePair<bool, Pred>>
    {
        public void Add(bool isOr, Pred p) => Add(new KeyValuePair<bool, Pred>(isOr, p));
    }

    internal sealed class BqlRow
    {
        public readonly object[] Items;
        public BqlRow(object[] items) { Items = items; }
    }

    internal sealed class BqlSortSpec
    {
        public readonly Func<BqlRow, object> Key;
        public readonly bool Descending;
        public BqlSortSpec(Func<BqlRow, object> key, bool descending) { Key = key; Descending = descending; }
    }

    internal static class BqlLogic
    {
        public static bool? Is(int? cmp, Func<int, bool> test) => cmp == null ? (bool?)null : test(cmp.Value);

        public static Pred Not(Pred p) => r => !p(r);

        public static Pred And(Pred a, Pred b) => r => And(a(r), b(r));

        public static Pred Or(Pred a, Pred b) => r => Or(a(r), b(r));

        public static bool? And(bool? a, bool? b) => a == false || b == false ? false : a == null || b == null ? (bool?)null : true;

        public static bool? Or(bool? a, bool? b) => a == true || b == true ? true : a == null || b == null ? (bool?)null : false;

        /// <summary>SQL-like comparison: null when either side is null; strings case-insensitive, trailing blanks ignored.</summary>
        public static int? Compare(object a, object b)
        {
            if (a == null || b == null) return null;
            if (a is string || b is string || a is Guid || b is Guid)
                return string.Compare(Convert.ToString(a).TrimEnd(), Convert.ToString(b).TrimEnd(), StringComparison.OrdinalIgnoreCase);
            if (IsNumber(a) && IsNumber(b)) return Convert.ToDecimal(a).CompareTo(Convert.ToDecimal(b));
            if (a is bool ba && b is bool bb) return ba.CompareTo(bb);
            if (a is DateTime da && b is DateTime db) return da.CompareTo(db);
            if (a is IComparable ca && a.GetType() == b.GetType()) return ca.CompareTo(b);
            return Equals(a, b) ? 0 : 1;
        }

        public static bool IsNumber(object o) => o is int || o is short || o is long || o is decimal || o is double || o is byte || o is float;
    }

    internal sealed class BqlBuilder
    {
        readonly object[] pars;
        int next;
        public readonly PXGraph Graph;
        public readonly List<Type> Tables = new List<Type>();
        public readonly BqlTerms Joins = new BqlTerms();

        public BqlBuilder(PXGraph graph, Type table, object[] pars)
        {
            Graph = graph;
            this.pars = pars ?? new object[0];
            Tables.Add(table);
        }

        public bool HasParam => next < pars.Length;

        public object NextParam() => next < pars.Length ? pars[next++] : null;

        static object New(Type t) => Activator.CreateInstance(t);

        public Pred Pred(Type t) => New(t) is IBqlPred p ? p.Build(this) : throw new PXException("Unsupported BQL condition " + t.Name);

        public Func<BqlRow, object> Operand(Type t)
        {
            if (typeof(IBqlOperandNode).IsAssignableFrom(t)) return ((IBqlOperandNode)New(t)).Build(this);
            if (!typeof(IBqlField).IsAssignableFrom(t)) throw new PXException("Unsupported BQL operand " + t.Name);
            int i = TableIndex(t);
            return r => r.Items[i] == null ? null : Rows.Find(r.Items[i].GetType(), t)?.GetStored(r.Items[i]);
        }

        public Pred Compare(Type operand, Type comparison)
        {
            var left = Operand(operand);
            var cmp = New(comparison) is IBqlComparison c ? c.Build(this) : throw new PXException("Unsupported BQL comparison " + comparison.Name);
            return r => cmp(r, left(r));
        }

        public Func<BqlRow, object> Current(Type field) { object v = Graph?.CurrentValue(field); return r => v; }

        public void ChainInto(Type next, BqlTerms terms)
        {
            if (New(next) is IBqlChain c) c.Build(this, terms);
            else throw new PXException("Unsupported BQL operator " + next.Name);
        }

        /// <summary>A flat chain of And/Or terms evaluated with AND binding tighter than OR, as in SQL.</summary>
        public Pred Chain(Pred first, Type next)
        {
            var terms = new BqlTerms { { false, first } };
            ChainInto(next, terms);
            Pred result = null, group = null;
            foreach (var t in terms)
            {
                if (t.Key) { result = result == null ? group : BqlLogic.Or(result, group); group = t.Value; }
                else group = group == null ? t.Value : BqlLogic.And(group, t.Value);
            }
            return result == null ? group : BqlLogic.Or(result, group);
        }

        public void Join(Type join)
        {
            if (New(join) is IBqlJoin j) j.Build(this);
            else throw new PXException("Unsupported BQL join " + join.Name);
        }

        public void AddJoin(Type table, bool left, Type on)
        {
            Tables.Add(table);
            Joins.Add(new KeyValuePair<bool, Pred>(left, Pred(on)));
        }

        public void Sort(Type sort, List<BqlSortSpec> list)
        {
            if (typeof(IBqlField).IsAssignableFrom(sort)) list.Add(new BqlSortSpec(Operand(sort), false));
            else if (New(sort) is IBqlSort s) s.Build(this, list);
            else throw new PXException("Unsupported BQL sort " + sort.Name);
        }

        /// <summary>Which joined table a field refers to: same DAC, then a derived DAC, then any table that has the field.</summary>
        int TableIndex(Type field)
        {
            Type dac = Rows.DacOf(field);
            int i = Tables.IndexOf(dac);
            if (i < 0 && dac != null) i = Tables.FindIndex(t => dac.IsAssignableFrom(t));
            if (i < 0 && dac != null) i = Tables.FindIndex(t => t.IsAssignableFrom(dac));
            if (i < 0) i = Tables.FindIndex(t => Rows.HasField(t, field.Name));
            return i < 0 ? 0 : i;
        }
    }
}
