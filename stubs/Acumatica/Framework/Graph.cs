// Stand-in for the Acumatica host: graphs and graph extensions, their wiring (views, actions, handlers) and [PXOverride].
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace PX.Data
{
    public class PXGraph
    {
        [ThreadStatic] static List<Type> planned;
        internal readonly PXEventRegistry EventRegistry = new PXEventRegistry();
        internal readonly List<PXGraphExtension> Extensions = new List<PXGraphExtension>();
        internal readonly Dictionary<MethodInfo, List<KeyValuePair<object, MethodInfo>>> Overrides = new Dictionary<MethodInfo, List<KeyValuePair<object, MethodInfo>>>();

        /// <summary>Builds the graph: its active extensions, views, actions, their delegates and event handlers.</summary>
        public PXGraph()
        {
            Caches = new PXCacheCollection(this);
            Views = new PXViewCollection();
            Actions = new PXActionCollection(this);
            // When a graph is built with new instead of CreateInstance, planned is null, so this
            // stub still looks up and wires the active extensions, but the graph is not the proxy
            // type that CreateInstance builds from the [PXOverride] targets; in Acumatica, a graph
            // made with new gets no graph extensions at all.
            var extensionTypes = planned ?? PXOverrides.ExtensionsFor(PXOverrides.Unproxy(GetType()));
            planned = null;
            Wire(extensionTypes);
        }

        public AccessInfo Accessinfo { get; } = new AccessInfo();
        public PXCacheCollection Caches { get; }
        public PXViewCollection Views { get; }
        public PXActionCollection Actions { get; }

        public static TGraph CreateInstance<TGraph>() where TGraph : PXGraph, new() => (TGraph)CreateInstance(typeof(TGraph));

        /// <summary>Creates the graph with every graph extension whose IsActive() is true; [PXOverride] methods take effect.</summary>
        public static PXGraph CreateInstance(Type graphType)
        {
            var extensions = PXOverrides.ExtensionsFor(graphType);
            Type type = PXOverrides.Proxy(graphType, PXOverrides.Targets(graphType, extensions).Where(t => t.DeclaringType.IsAssignableFrom(graphType)));
            planned = extensions;
            try { return (PXGraph)Reflect.New(type); }
            finally { planned = null; }
        }

        public TExtension GetExtension<TExtension>() where TExtension : PXGraphExtension => Extensions.OfType<TExtension>().FirstOrDefault();

        /// <summary>Saves every cache; rows changed by persisting handlers are saved in a further pass.</summary>
        public virtual void Persist()
        {
            for (int pass = 0, written = 1; pass < 3 && written > 0 && Caches.Values.Any(c => c.Dirty); pass++)
                written = Caches.Values.ToList().Sum(c => c.Persist());
        }

        public virtual void Clear()
        {
            foreach (PXCache cache in Caches.Values) cache.Clear();
        }

        internal PXResultset<T> Select<T>(BqlQuery query, object[] pars, Type searchField = null, object searchValue = null) where T : class, IBqlTable, new()
        {
            var rows = query.Select(this, pars, out var tables, searchField, searchValue);
            return PXResultset<T>.Of(tables, rows);
        }

        /// <summary>The current row of a DAC in this graph (its own cache, else a cache of a derived DAC).</summary>
        internal object FindCurrent(Type dac)
        {
            if (dac == typeof(AccessInfo)) return Accessinfo;
            if (Caches.TryGetValue(dac, out PXCache cache) && cache.Current != null) return cache.Current;
            return Caches.Values.FirstOrDefault(c => dac.IsAssignableFrom(c.GetItemType()) && c.Current != null)?.Current;
        }

        internal object CurrentValue(Type field) => Rows.Get(FindCurrent(Rows.DacOf(field)), field);

        internal static Func<PXAdapter, IEnumerable> ActionHandler(MethodInfo m, object target)
            => m.GetParameters().Length == 0
                ? (Func<PXAdapter, IEnumerable>)(a => Reflect.Call(m, target, new object[0]) as IEnumerable ?? a.Get())
                : a => (IEnumerable)Reflect.Call(m, target, new object[] { a });

        void Wire(List<Type> extensionTypes)
        {
            var targets = PXOverrides.Targets(PXOverrides.Unproxy(GetType()), extensionTypes);
            foreach (Type t in extensionTypes)
            {
                var ext = (PXGraphExtension)Reflect.New(PXOverrides.Proxy(t, targets.Where(m => m.DeclaringType.IsAssignableFrom(t))));
                ext.Attach(this);
                Extensions.Add(ext);
            }
            var owners = new List<object> { this };
            owners.AddRange(Extensions);
            foreach (object owner in owners) CreateMembers(owner);
            var reversed = Enumerable.Reverse(owners).ToList();
            foreach (var view in Views)
            {
                var m = FindMethod(reversed, view.Key, out object target, p => p.Length == 0, typeof(IEnumerable));
                if (m != null) view.Value.Handler = () => (IEnumerable)Reflect.Call(m, target, new object[0]);
            }
            foreach (var action in Actions)
            {
                var m = FindMethod(reversed, action.Key, out object target, p => p.Length == 0 || p.Length == 1 && p[0].ParameterType == typeof(PXAdapter), null);
                if (m != null) action.Value.Handler = ActionHandler(m, target);
            }
            foreach (object owner in owners)
                EventRegistry.Scan(owner, PXOverrides.Unproxy(owner.GetType()), owner is PXGraph ? typeof(PXGraph) : typeof(PXGraphExtension));
            foreach (Type ext in extensionTypes)
                foreach (MethodInfo m in ext.GetMethods(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly).Where(m => m.IsDefined(typeof(PXOverrideAttribute), true)))
                {
                    MethodInfo target = PXOverrides.TargetOf(m, PXOverrides.Unproxy(GetType()), ext);
                    if (target == null) continue;
                    if (!Overrides.TryGetValue(target, out var chain)) Overrides[target] = chain = new List<KeyValuePair<object, MethodInfo>>();
                    chain.Add(new KeyValuePair<object, MethodInfo>(Extensions.First(e => ext.IsInstanceOfType(e)), m));
                }
        }

        /// <summary>Instantiates the view and action fields of the graph or an extension and registers them by name.</summary>
        void CreateMembers(object owner)
        {
            for (Type t = PXOverrides.Unproxy(owner.GetType()); t != null && t != typeof(PXGraph) && t != typeof(PXGraphExtension); t = t.BaseType)
                foreach (FieldInfo f in t.GetFields(BindingFlags.Instance | BindingFlags.Public | BindingFlags.DeclaredOnly))
                {
                    if (typeof(PXSelectBase).IsAssignableFrom(f.FieldType))
                    {
                        var view = (PXSelectBase)f.GetValue(owner);
                        if (view == null) f.SetValue(owner, view = (PXSelectBase)Reflect.New(f.FieldType, this));
                        if (!Views.ContainsKey(f.Name) || owner is PXGraphExtension) Views[f.Name] = view.View;
                    }
                    else if (typeof(PXAction).IsAssignableFrom(f.FieldType))
                    {
                        var action = (PXAction)f.GetValue(owner);
                        if (action == null) f.SetValue(owner, action = (PXAction)Reflect.New(f.FieldType, this, f.Name));
                        if (!Actions.ContainsKey(f.Name) || owner is PXGraphExtension) Actions[f.Name] = action;
                    }
                }
        }

        /// <summary>A delegate method by name (case-insensitive), searched in the last extension first.</summary>
        static MethodInfo FindMethod(List<object> owners, string name, out object target, Func<ParameterInfo[], bool> parameters, Type returns)
        {
            foreach (object owner in owners)
                for (Type t = PXOverrides.Unproxy(owner.GetType()); t != null && t != typeof(PXGraph) && t != typeof(PXGraphExtension); t = t.BaseType)
                {
                    var m = t.GetMethods(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly)
                        .FirstOrDefault(x => Rows.Same(x.Name, name) && !x.IsDefined(typeof(PXOverrideAttribute), true) && !x.IsGenericMethodDefinition
                            && parameters(x.GetParameters()) && (returns == null || returns.IsAssignableFrom(x.ReturnType)));
                    if (m != null) { target = owner; return m; }
                }
            target = null;
            return null;
        }
    }

    public class PXGraph<TGraph> : PXGraph where TGraph : PXGraph { }

    public class PXGraph<TGraph, TPrimary> : PXGraph<TGraph> where TGraph : PXGraph where TPrimary : class, IBqlTable, new()
    {
        public PXSave<TPrimary> Save;
        public PXCancel<TPrimary> Cancel;
    }

    public sealed class PXCacheCollection : Dictionary<Type, PXCache>
    {
        readonly PXGraph graph;
        internal PXCacheCollection(PXGraph graph) { this.graph = graph; }

        public new PXCache this[Type itemType]
        {
            get
            {
                if (!TryGetValue(itemType, out PXCache cache))
                {
                    Add(itemType, cache = (PXCache)Activator.CreateInstance(typeof(PXCache<>).MakeGenericType(itemType), graph));
                    if (itemType == typeof(AccessInfo)) cache.Current = graph.Accessinfo;
                }
                return cache;
            }
        }
    }

    public abstract class PXGraphExtension
    {
        internal PXGraph Graph;

        internal virtual void Attach(PXGraph graph) => Graph = graph;
    }

    public abstract class PXGraphExtension<TGraph> : PXGraphExtension where TGraph : PXGraph
    {
        public TGraph Base => (TGraph)Graph;
    }

    public abstract class PXGraphExtension<TExtension1, TGraph> : PXGraphExtension<TGraph> where TExtension1 : PXGraphExtension where TGraph : PXGraph
    {
        public TExtension1 Base1 { get; private set; }

        internal override void Attach(PXGraph graph)
        {
            base.Attach(graph);
            Base1 = graph.GetExtension<TExtension1>();
        }
    }

    [AttributeUsage(AttributeTargets.Method)]
    public sealed class PXOverrideAttribute : Attribute { }
}
