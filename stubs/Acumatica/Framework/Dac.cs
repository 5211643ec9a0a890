// Stand-in for the Acumatica host: DAC markers, typed BQL fields and constants, cache extensions.
using System;
using System.Collections.Generic;
using PX.Data.BQL;

namespace PX.Data
{
    public interface IBqlTable { }

    public interface IBqlField { }

    public abstract class PXCacheExtension { }

    public abstract class PXCacheExtension<Table> : PXCacheExtension where Table : class, IBqlTable { }

    public static class PXCacheEx
    {
        public static TExtension GetExtension<TExtension>(this IBqlTable item) where TExtension : PXCacheExtension
            => (TExtension)Rows.GetExtension(item, typeof(TExtension));
    }

    /// <summary>User of the current session (PXGraph.Accessinfo, Current&lt;AccessInfo.userName&gt;): "admin" unless set.</summary>
    public class AccessInfo : IBqlTable
    {
        public virtual Guid? UserID { get; set; } = new Guid("b5344897-037e-4d58-b5c3-1bdfd0f47bf9");
        public abstract class userID : BqlGuid.Field<userID> { }
        public virtual string UserName { get; set; } = "admin";
        public abstract class userName : BqlString.Field<userName> { }
        public virtual string ScreenID { get; set; }
        public abstract class screenID : BqlString.Field<screenID> { }
    }

    public class True : BqlBool.Constant<True> { public True() : base(true) { } }
    public class False : BqlBool.Constant<False> { public False() : base(false) { } }
    public class boolTrue : BqlBool.Constant<boolTrue> { public boolTrue() : base(true) { } }
    public class boolFalse : BqlBool.Constant<boolFalse> { public boolFalse() : base(false) { } }
}

namespace PX.Data.BQL
{
    public interface IBqlDataType { }
    public interface IBqlString : IBqlDataType { }
    public interface IBqlInt : IBqlDataType { }
    public interface IBqlBool : IBqlDataType { }
    public interface IBqlGuid : IBqlDataType { }
    public interface IBqlDateTime : IBqlDataType { }
    public interface IBqlDecimal : IBqlDataType { }
    public interface IBqlByteArray : IBqlDataType { }

    public abstract class BqlType<TBqlType, TValue> where TBqlType : IBqlDataType
    {
        /// <summary>
        /// Only IsEqual, FromCurrent, Asc and Desc exist on a typed field in this stub, while
        /// Acumatica's typed fields also offer IsNotEqual, IsNull, IsNotNull, IsGreater and the
        /// other comparisons.
        /// </summary>
        public abstract class Field<TSelf> : IBqlField where TSelf : Field<TSelf>
        {
            public sealed class IsEqual<TOperand> : BqlChainableConditionBase<IsEqual<TOperand>>, IBqlPred
            {
                Func<BqlRow, bool?> IBqlPred.Build(BqlBuilder b) => b.Compare(typeof(TSelf), typeof(Equal<TOperand>));
            }

            public sealed class FromCurrent : IBqlOperandNode
            {
                Func<BqlRow, object> IBqlOperandNode.Build(BqlBuilder b) => b.Current(typeof(TSelf));
            }

            public sealed class Asc : IBqlSort
            {
                void IBqlSort.Build(BqlBuilder b, List<BqlSortSpec> list) => list.Add(new BqlSortSpec(b.Operand(typeof(TSelf)), false));
            }

            public sealed class Desc : IBqlSort
            {
                void IBqlSort.Build(BqlBuilder b, List<BqlSortSpec> list) => list.Add(new BqlSortSpec(b.Operand(typeof(TSelf)), true));
            }
        }

        public abstract class Constant<TSelf> : IBqlOperandNode where TSelf : Constant<TSelf>, new()
        {
            protected Constant(TValue value) { Value = value; }
            public TValue Value { get; }
            Func<BqlRow, object> IBqlOperandNode.Build(BqlBuilder b) { object v = Value; return r => v; }

            public sealed class IsEqual<TOperand> : BqlChainableConditionBase<IsEqual<TOperand>>, IBqlPred
            {
                Func<BqlRow, bool?> IBqlPred.Build(BqlBuilder b) => b.Compare(typeof(TSelf), typeof(Equal<TOperand>));
            }
        }
    }

    public class BqlString : BqlType<IBqlString, string> { }
    public class BqlInt : BqlType<IBqlInt, int> { }
    public class BqlBool : BqlType<IBqlBool, bool> { }
    public class BqlGuid : BqlType<IBqlGuid, Guid> { }
    public class BqlDateTime : BqlType<IBqlDateTime, DateTime> { }
    public class BqlDecimal : BqlType<IBqlDecimal, decimal> { }
    public class BqlByteArray : BqlType<IBqlByteArray, byte[]> { }

    /// <summary>Fluent conditions chain with .And&lt;&gt; / .Or&lt;&gt;; each node keeps its own grouping.</summary>
    public abstract class BqlChainableConditionBase<TSelf>
    {
        public sealed class And<TNext> : BqlChainableConditionBase<And<TNext>>, IBqlPred
        {
            Func<BqlRow, bool?> IBqlPred.Build(BqlBuilder b) => BqlLogic.And(b.Pred(typeof(TSelf)), b.Pred(typeof(TNext)));
        }

        public sealed class Or<TNext> : BqlChainableConditionBase<Or<TNext>>, IBqlPred
        {
            Func<BqlRow, bool?> IBqlPred.Build(BqlBuilder b) => BqlLogic.Or(b.Pred(typeof(TSelf)), b.Pred(typeof(TNext)));
        }
    }

    /// <summary>Positional parameters of fluent BQL (@P.AsString ...).</summary>
    public static class P
    {
        /// <summary>
        /// Only AsString, AsInt and AsGuid are defined here, while Acumatica's P also has AsBool,
        /// AsDecimal, AsDateTime and others.
        /// </summary>
        public sealed class AsString : BqlParam { }
        public sealed class AsInt : BqlParam { }
        public sealed class AsGuid : BqlParam { }
    }

    public abstract class BqlParam : IBqlOperandNode
    {
        Func<BqlRow, object> IBqlOperandNode.Build(BqlBuilder b) { object v = b.NextParam(); return r => v; }
    }

    public static class BqlPlaceholder { }
}
