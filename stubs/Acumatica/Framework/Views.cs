// Stand-in for the Acumatica host: data views (PXSelect family), actions and adapters.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace PX.Data
{
    /// <summary>
    /// Imitates Acumatica's data views, selects, actions and adapters over the graph's in-memory
    /// caches. A select type builds a PXView from its own generic type, and that view returns rows
    /// from its delegate or from the graph's query. Actions run their delegate, or persist or clear
    /// the graph. MessageButtons holds only OK, where Acumatica also offers choices such as Yes/No
    /// and OK/Cancel. Unlike the platform, nothing here reaches a user interface.
    /// </summary>
    public enum MessageButtons { OK }

    /// <summary>
    /// Only None and OK exist here, while Acumatica's WebDialogResult also has Yes, No, Cancel and
    /// other answers, so callers cannot get a negative reply from this stub.
    /// </summary>
    public enum WebDialogResult { None, OK }

    public class PXView
    {
        bool inHandler;
        internal readonly BqlQuery Query;
        internal readonly bool IsSetup;
        internal Func<IEnumerable> Handler;

        internal PXView(PXGraph graph, BqlQuery query, bool isSetup)
        {
            Graph = graph;
            Query = query;
            IsSetup = isSetup;
        }

        public PXGraph Graph { get; }
        public PXCache Cache => Graph.Caches[Query.Table];

        /// <summary>No user to ask here: the message is traced and OK is the answer.</summary>
        public WebDialogResult Ask(string header, string message, MessageButtons buttons)
        {
            // Acumatica instead interrupts the request with a dialog exception and only returns
            // the user's answer when the request is replayed.
            PXTrace.WriteInformation(header + ": " + message);
            return WebDialogResult.OK;
        }

        /// <summary>Rows of the view: its delegate when it has one (the query itself when called from the delegate), else the query.</summary>
        internal PXResultset<T> Select<T>(object[] pars, Type searchField = null, object searchValue = null) where T : class, IBqlTable, new()
        {
            if (Handler == null || inHandler) return Graph.Select<T>(Query, pars, searchField, searchValue);
            inHandler = true;
            try
            {
                var set = PXResultset<T>.FromObjects(Handler());
                if (searchField != null) set.RemoveAll(r => BqlLogic.Compare(Rows.Get(r.Items[0], searchField), searchValue) != 0);
                return set;
            }
            finally { inHandler = false; }
        }

        /// <summary>
        /// The cache's current row. A setup view, or a view that depends on another current row, selects its
        /// first row when the cache has none or the current one no longer belongs to the view.
        /// </summary>
        internal object CurrentRow<T>() where T : class, IBqlTable, new()
        {
            object current = Cache.Current;
            if (!IsSetup && !Query.UsesCurrent) return current;
            var rows = Select<T>(null);
            if (current != null && rows.Any(r => ReferenceEquals(r.Items[0], current))) return current;
            T first = rows;
            if (first != null) Cache.Current = first;
            return first ?? (IsSetup ? null : current);
        }
    }

    public sealed class PXViewCollection : Dictionary<string, PXView>
    {
        internal PXViewCollection() : base(StringComparer.OrdinalIgnoreCase) { }
    }

    public abstract class PXSelectBase
    {
        public PXView View { get; set; }
        public PXCache Cache => View.Cache;
    }

    public abstract class PXSelectBase<Table> : PXSelectBase where Table : class, IBqlTable, new()
    {
        public Table Current
        {
            get => (Table)View.CurrentRow<Table>();
            set => View.Cache.Current = value;
        }

        public PXResultset<Table> Select(params object[] arguments) => View.Select<Table>(arguments);

        public PXResultset<Table> Search<TField>(object value, params object[] arguments) where TField : IBqlField
            => View.Select<Table>(arguments, typeof(TField), value);

        public Table Insert(Table item) => (Table)Cache.Insert(item);
        public Table Update(Table item) => (Table)Cache.Update(item);
        public Table Delete(Table item) => (Table)Cache.Delete(item);

        public void UpdateCurrent()
        {
            if (Cache.Current != null) Cache.Update(Cache.Current);
        }
    }

    /// <summary>Base of the select types; TConfig names the select whose generic arguments hold the query.</summary>
    public abstract class PXSelectBase<Table, TConfig> : PXSelectBase<Table> where Table : class, IBqlTable, new()
    {
        protected PXSelectBase() { }

        protected PXSelectBase(PXGraph graph) { View = new PXView(graph, BqlQuery.Of(GetType()), this is PXSetup<Table>); }

        public static PXResultset<Table> Select(PXGraph graph, params object[] pars) => graph.Select<Table>(BqlQuery.Of(typeof(TConfig)), pars);
    }

    public class PXSelect<Table> : PXSelectBase<Table, PXSelect<Table>> where Table : class, IBqlTable, new()
    {
        public PXSelect() { }
        public PXSelect(PXGraph graph) : base(graph) { }
        public sealed class Config : PXSelect<Table> { }
    }

    public class PXSelect<Table, Where> : PXSelectBase<Table, PXSelect<Table, Where>> where Table : class, IBqlTable, new()
    {
        public PXSelect() { }
        public PXSelect(PXGraph graph) : base(graph) { }
        public sealed class Config : PXSelect<Table, Where> { }
    }

    public class PXSelect<Table, Where, OrderBy> : PXSelectBase<Table, PXSelect<Table, Where, OrderBy>> where Table : class, IBqlTable, new()
    {
        public PXSelect() { }
        public PXSelect(PXGraph graph) : base(graph) { }
        public sealed class Config : PXSelect<Table, Where, OrderBy> { }
    }

    public class PXSelectJoin<Table, Join, Where> : PXSelectBase<Table, PXSelectJoin<Table, Join, Where>> where Table : class, IBqlTable, new()
    {
        public PXSelectJoin() { }
        public PXSelectJoin(PXGraph graph) : base(graph) { }
        public sealed class Config : PXSelectJoin<Table, Join, Where> { }
    }

    public class PXSelectJoin<Table, Join, Where, OrderBy> : PXSelectBase<Table, PXSelectJoin<Table, Join, Where, OrderBy>> where Table : class, IBqlTable, new()
    {
        public PXSelectJoin() { }
        public PXSelectJoin(PXGraph graph) : base(graph) { }
        public sealed class Config : PXSelectJoin<Table, Join, Where, OrderBy> { }
    }

    public class PXSelectReadonly<Table, Where, OrderBy> : PXSelectBase<Table, PXSelectReadonly<Table, Where, OrderBy>> where Table : class, IBqlTable, new()
    {
        public PXSelectReadonly() { }
        public PXSelectReadonly(PXGraph graph) : base(graph) { }
        public sealed class Config : PXSelectReadonly<Table, Where, OrderBy> { }
    }

    /// <summary>A setup view: Current is its first row.</summary>
    public class PXSetup<Table> : PXSelectBase<Table, PXSetup<Table>> where Table : class, IBqlTable, new()
    {
        public PXSetup() { }
        public PXSetup(PXGraph graph) : base(graph) { }
    }

    public class PXAdapter
    {
        public PXAdapter(PXView view) { View = view; }

        public PXView View { get; }

        /// <summary>The rows the action works on: the current row of its view.</summary>
        public IEnumerable Get()
        {
            // Acumatica's adapter selects the view's rows, applying the adapter's searches and
            // sort columns. This stub returns just the cache's current row, or an empty array when
            // there is none.
            object current = View?.Cache.Current;
            return current == null ? new object[0] : new[] { current };
        }
    }

    public abstract class PXAction
    {
        protected string _Name;
        bool enabled = true, visible = true;
        string caption;
        internal Func<PXAdapter, IEnumerable> Handler;

        protected PXAction(PXGraph graph, string name)
        {
            Graph = graph;
            _Name = name;
            caption = name;
        }

        internal PXGraph Graph { get; }
        internal abstract Type NodeType { get; }

        internal PXView PrimaryView => Graph.Views.Values.FirstOrDefault(v => v.Query.Table == NodeType)
            ?? Graph.Views.Values.FirstOrDefault(v => v.Query.Table.IsAssignableFrom(NodeType) || NodeType.IsAssignableFrom(v.Query.Table));

        /// <summary>Runs the action's delegate and enumerates what it returns (delegates may be iterators).</summary>
        public virtual IEnumerable Press(PXAdapter adapter)
        {
            if (Handler == null) return adapter.Get();
            var result = new List<object>();
            IEnumerable r = Handler(adapter);
            if (r != null) foreach (object o in r) result.Add(o);
            return result;
        }

        public void Press() => Press(new PXAdapter(PrimaryView));

        public void SetVisible(bool isVisible) => visible = isVisible;
        public void SetEnabled(bool isEnabled) => enabled = isEnabled;
        public void SetCaption(string text) => caption = text;
        public bool GetEnabled() => enabled;
        public bool GetVisible() => visible;
        public string GetCaption() => caption;
    }

    public class PXAction<TNode> : PXAction where TNode : class, IBqlTable, new()
    {
        public PXAction(PXGraph graph, string name) : base(graph, name) { }

        public PXAction(PXGraph graph, Delegate handler) : base(graph, handler.Method.Name) { Handler = PXGraph.ActionHandler(handler.Method, handler.Target); }

        internal override Type NodeType => typeof(TNode);
    }

    public class PXSave<TNode> : PXAction<TNode> where TNode : class, IBqlTable, new()
    {
        public PXSave(PXGraph graph, string name) : base(graph, name) { }

        public override IEnumerable Press(PXAdapter adapter)
        {
            Graph.Persist();
            return adapter.Get();
        }
    }

    public class PXCancel<TNode> : PXAction<TNode> where TNode : class, IBqlTable, new()
    {
        public PXCancel(PXGraph graph, string name) : base(graph, name) { }

        public override IEnumerable Press(PXAdapter adapter)
        {
            Graph.Clear();
            return adapter.Get();
        }
    }

    public sealed class PXActionCollection : Dictionary<string, PXAction>
    {
        readonly PXGraph graph;
        internal PXActionCollection(PXGraph graph) : base(StringComparer.OrdinalIgnoreCase) { this.graph = graph; }

        /// <summary>Presses the graph's Save action (or persists when it has none).</summary>
        public void PressSave()
        {
            var save = Values.FirstOrDefault(a => a.GetType().IsGenericType && a.GetType().GetGenericTypeDefinition() == typeof(PXSave<>));
            if (save != null) save.Press();
            else graph.Persist();
        }
    }
}
