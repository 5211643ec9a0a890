// Stand-in for the Acumatica host: primary, unique and foreign key declarations (PK.Find over the graph's rows).
using System;
using System.Linq;
using PX.Data;

namespace PX.Data.ReferentialIntegrity.Attributes
{
    public class PrimaryKeyOf<Table> where Table : class, IBqlTable, new()
    {
        /// <summary>The first row whose key fields equal the values (null when a value is null or nothing matches).</summary>
        static Table Find(PXGraph graph, Type[] fields, object[] values)
            => (Table)graph.Caches[typeof(Table)].Candidates().FirstOrDefault(r => fields.Select((f, i) => BqlLogic.Compare(Rows.Get(r, f), values[i]) == 0).All(b => b));

        public class By<K1> where K1 : IBqlField
        {
            protected static Table FindBy(PXGraph graph, object k1) => Find(graph, new[] { typeof(K1) }, new[] { k1 });

            public class ForeignKeyOf<Child> where Child : class, IBqlTable
            {
                /// <summary>
                /// This class is empty here, so a foreign key declared on it offers no FindParent
                /// or other lookup, unlike Acumatica, where such a declaration also finds the
                /// parent row.
                /// </summary>
                public class By<C1> where C1 : IBqlField { }
            }
        }

        public class By<K1, K2> where K1 : IBqlField where K2 : IBqlField
        {
            protected static Table FindBy(PXGraph graph, object k1, object k2) => Find(graph, new[] { typeof(K1), typeof(K2) }, new[] { k1, k2 });
        }

        public class By<K1, K2, K3> where K1 : IBqlField where K2 : IBqlField where K3 : IBqlField
        {
            protected static Table FindBy(PXGraph graph, object k1, object k2, object k3)
                => Find(graph, new[] { typeof(K1), typeof(K2), typeof(K3) }, new[] { k1, k2, k3 });
        }

        public class By<K1, K2, K3, K4> where K1 : IBqlField where K2 : IBqlField where K3 : IBqlField where K4 : IBqlField
        {
            protected static Table FindBy(PXGraph graph, object k1, object k2, object k3, object k4)
                => Find(graph, new[] { typeof(K1), typeof(K2), typeof(K3), typeof(K4) }, new[] { k1, k2, k3, k4 });
        }
    }

    /// <summary>Field&lt;f&gt;.IsRelatedTo&lt;p&gt;.AsSimpleKey.WithTablesOf&lt;P, C&gt;: a declaration only.</summary>
    public class Field<TField> where TField : IBqlField
    {
        public class IsRelatedTo<TParentField> where TParentField : IBqlField
        {
            public class AsSimpleKey
            {
                public class WithTablesOf<TParent, TChild> where TParent : class, IBqlTable where TChild : class, IBqlTable { }
            }
        }
    }
}
