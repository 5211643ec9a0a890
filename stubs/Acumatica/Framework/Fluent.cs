// Stand-in for the Acumatica host: fluent BQL (SelectFrom<T>...View) built on the classic evaluator.
using System;
using System.Collections.Generic;

namespace PX.Data.BQL.Fluent
{
    public sealed class SelectFrom<TTable> : FbqlJoinable<TTable, SelectFrom<TTable>>, IFbqlNode where TTable : class, IBqlTable, new()
    {
        void IFbqlNode.Describe(List<Type> parts) { }
    }

    public abstract class FbqlJoinable<TTable, TNode> : FbqlWhereable<TTable, TNode> where TTable : class, IBqlTable, new()
    {
        public sealed class InnerJoin<TJoin>
        {
            public sealed class On<TCondition> : FbqlJoinable<TTable, On<TCondition>>, IFbqlNode
            {
                void IFbqlNode.Describe(List<Type> parts) => FbqlNodes.Add(parts, typeof(TNode), typeof(FbqlJoin<TJoin, TCondition>));
            }
        }

        public sealed class LeftJoin<TJoin>
        {
            public sealed class On<TCondition> : FbqlJoinable<TTable, On<TCondition>>, IFbqlNode
            {
                void IFbqlNode.Describe(List<Type> parts) => FbqlNodes.Add(parts, typeof(TNode), typeof(FbqlLeftJoin<TJoin, TCondition>));
            }
        }
    }

    public abstract class FbqlWhereable<TTable, TNode> : FbqlOrderable<TTable, TNode> where TTable : class, IBqlTable, new()
    {
        public sealed class Where<TCondition> : FbqlOrderable<TTable, Where<TCondition>>, IFbqlNode
        {
            void IFbqlNode.Describe(List<Type> parts) => FbqlNodes.Add(parts, typeof(TNode), typeof(PX.Data.Where<TCondition>));
        }
    }

    public abstract class FbqlOrderable<TTable, TNode> : FbqlViewable<TTable, TNode> where TTable : class, IBqlTable, new()
    {
        public sealed class OrderBy<TSort> : FbqlViewable<TTable, OrderBy<TSort>>, IFbqlNode
        {
            void IFbqlNode.Describe(List<Type> parts) => FbqlNodes.Add(parts, typeof(TNode), typeof(PX.Data.OrderBy<TSort>));
        }
    }

    public abstract class FbqlViewable<TTable, TNode> where TTable : class, IBqlTable, new()
    {
        public class View : PXSelectBase<TTable, View>
        {
            public View() { }
            public View(PXGraph graph) : base(graph) { }
        }
    }

    public sealed class FbqlJoin<TJoin, TCondition> : IBqlJoin
    {
        void IBqlJoin.Build(BqlBuilder b) => b.AddJoin(typeof(TJoin), false, typeof(TCondition));
    }

    public sealed class FbqlLeftJoin<TJoin, TCondition> : IBqlJoin
    {
        void IBqlJoin.Build(BqlBuilder b) => b.AddJoin(typeof(TJoin), true, typeof(TCondition));
    }

    internal static class FbqlNodes
    {
        public static void Add(List<Type> parts, Type previous, Type part)
        {
            ((IFbqlNode)Activator.CreateInstance(previous)).Describe(parts);
            parts.Add(part);
        }
    }
}

namespace PX.Data
{
    /// <summary>A fluent query node: lists its classic parts (joins, where, order) in textual order.</summary>
    internal interface IFbqlNode { void Describe(List<Type> parts); }
}
