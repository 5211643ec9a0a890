// Stand-in for the Acumatica host: event arguments, handler delegates, typed Events.* and the per-graph handler chains.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

namespace PX.Data
{
    public class PXFieldDefaultingEventArgs(object row) : EventArgs
    {
        public object Row { get; } = row;
        public object NewValue { get; set; }
        public bool Cancel { get; set; }
    }

    public class PXFieldUpdatingEventArgs(object row, object newValue) : EventArgs
    {
        public object Row { get; } = row;
        public object NewValue { get; set; } = newValue;
        public bool Cancel { get; set; }
    }

    public class PXFieldVerifyingEventArgs(object row, object newValue, bool externalCall) : EventArgs
    {
        public object Row { get; } = row;
        public object NewValue { get; set; } = newValue;
        public bool Cancel { get; set; }
        public bool ExternalCall { get; } = externalCall;
    }

    public class PXFieldUpdatedEventArgs(object row, object oldValue, bool externalCall) : EventArgs
    {
        public object Row { get; } = row;
        public object OldValue { get; } = oldValue;
        public bool ExternalCall { get; } = externalCall;
    }

    /// <summary>
    /// Acumatica's arguments also carry ReturnState and other UI state, but here only the row and
    /// the return value exist.
    /// </summary>
    public class PXFieldSelectingEventArgs(object row, object returnValue) : EventArgs
    {
        public object Row { get; } = row;
        public object ReturnValue { get; set; } = returnValue;
    }

    /// <summary>
    /// Acumatica's RowSelecting arguments also give the PXDataRecord being read, but here only the
    /// row is carried.
    /// </summary>
    public class PXRowSelectingEventArgs(object row) : EventArgs { public object Row { get; } = row; }
    public class PXRowSelectedEventArgs(object row) : EventArgs { public object Row { get; } = row; }
    public class PXRowInsertedEventArgs(object row) : EventArgs { public object Row { get; } = row; }
    /// <summary>
    /// Acumatica's RowPersisted arguments also carry Operation and TranStatus, but here only the
    /// row is given.
    /// </summary>
    public class PXRowPersistedEventArgs(object row) : EventArgs { public object Row { get; } = row; }

    public class PXRowUpdatingEventArgs(object row, object newRow) : EventArgs
    {
        public object Row { get; } = row;
        public object NewRow { get; } = newRow;
        public bool Cancel { get; set; }
    }

    public class PXRowUpdatedEventArgs(object row, object oldRow) : EventArgs
    {
        public object Row { get; } = row;
        public object OldRow { get; } = oldRow;
    }

    /// <summary>
    /// Acumatica's RowPersisting arguments also carry Operation (insert, update or delete), but
    /// this stub gives only the row and Cancel.
    /// </summary>
    public class PXRowPersistingEventArgs(object row) : EventArgs
    {
        public object Row { get; } = row;
        public bool Cancel { get; set; }
    }

    public delegate void PXFieldDefaulting(PXCache sender, PXFieldDefaultingEventArgs e);
    public delegate void PXFieldUpdating(PXCache sender, PXFieldUpdatingEventArgs e);
    public delegate void PXFieldVerifying(PXCache sender, PXFieldVerifyingEventArgs e);
    public delegate void PXFieldUpdated(PXCache sender, PXFieldUpdatedEventArgs e);
    public delegate void PXFieldSelecting(PXCache sender, PXFieldSelectingEventArgs e);
    public delegate void PXRowSelecting(PXCache sender, PXRowSelectingEventArgs e);
    public delegate void PXRowSelected(PXCache sender, PXRowSelectedEventArgs e);
    public delegate void PXRowInserted(PXCache sender, PXRowInsertedEventArgs e);
    public delegate void PXRowUpdating(PXCache sender, PXRowUpdatingEventArgs e);
    public delegate void PXRowUpdated(PXCache sender, PXRowUpdatedEventArgs e);
    public delegate void PXRowPersisting(PXCache sender, PXRowPersistingEventArgs e);
    public delegate void PXRowPersisted(PXCache sender, PXRowPersistedEventArgs e);

    /// <summary>Typed event handler parameters: void _(Events.FieldUpdated&lt;Dac.field&gt; e).</summary>
    public class Events
    {
        public abstract class EventBase<TArgs> where TArgs : EventArgs
        {
            internal EventBase(PXCache cache, EventArgs args) { Cache = cache; Args = (TArgs)args; }
            public PXCache Cache { get; }
            public TArgs Args { get; }
        }

        public abstract class FieldDefaultingBase<TSelf> : EventBase<PXFieldDefaultingEventArgs>
        {
            internal FieldDefaultingBase(PXCache cache, EventArgs args) : base(cache, args) { }
            public object Row => Args.Row;
            public object NewValue { get => Args.NewValue; set => Args.NewValue = value; }
            public bool Cancel { get => Args.Cancel; set => Args.Cancel = value; }
        }

        public sealed class FieldDefaulting<TField> : FieldDefaultingBase<FieldDefaulting<TField>> where TField : IBqlField
        {
            internal FieldDefaulting(PXCache cache, EventArgs args) : base(cache, args) { }
        }

        public sealed class FieldUpdating<TField> : EventBase<PXFieldUpdatingEventArgs> where TField : IBqlField
        {
            internal FieldUpdating(PXCache cache, EventArgs args) : base(cache, args) { }
            public object Row => Args.Row;
            public object NewValue { get => Args.NewValue; set => Args.NewValue = value; }
            public bool Cancel { get => Args.Cancel; set => Args.Cancel = value; }
        }

        public sealed class FieldUpdated<TField> : EventBase<PXFieldUpdatedEventArgs> where TField : IBqlField
        {
            internal FieldUpdated(PXCache cache, EventArgs args) : base(cache, args) { }
            public object Row => Args.Row;
            public object OldValue => Args.OldValue;
            public object NewValue => Rows.Get(Args.Row, typeof(TField));
            public bool ExternalCall => Args.ExternalCall;
        }

        public sealed class CacheAttached<TField> where TField : IBqlField
        {
            internal CacheAttached(PXCache cache, EventArgs args) { Cache = cache; }
            public PXCache Cache { get; }
        }

        public sealed class RowSelecting<TTable> : EventBase<PXRowSelectingEventArgs> where TTable : class, IBqlTable
        {
            internal RowSelecting(PXCache cache, EventArgs args) : base(cache, args) { }
            public TTable Row => (TTable)Args.Row;
        }

        public sealed class RowSelected<TTable> : EventBase<PXRowSelectedEventArgs> where TTable : class, IBqlTable
        {
            internal RowSelected(PXCache cache, EventArgs args) : base(cache, args) { }
            public TTable Row => (TTable)Args.Row;
        }

        public sealed class RowInserted<TTable> : EventBase<PXRowInsertedEventArgs> where TTable : class, IBqlTable
        {
            internal RowInserted(PXCache cache, EventArgs args) : base(cache, args) { }
            public TTable Row => (TTable)Args.Row;
        }

        public sealed class RowUpdating<TTable> : EventBase<PXRowUpdatingEventArgs> where TTable : class, IBqlTable
        {
            internal RowUpdating(PXCache cache, EventArgs args) : base(cache, args) { }
            public TTable Row => (TTable)Args.Row;
            public TTable NewRow => (TTable)Args.NewRow;
            public bool Cancel { get => Args.Cancel; set => Args.Cancel = value; }
        }

        public sealed class RowUpdated<TTable> : EventBase<PXRowUpdatedEventArgs> where TTable : class, IBqlTable
        {
            internal RowUpdated(PXCache cache, EventArgs args) : base(cache, args) { }
            public TTable Row => (TTable)Args.Row;
            public TTable OldRow => (TTable)Args.OldRow;
        }
    }

    /// <summary>
    /// Acumatica also raises RowInserting, RowDeleting, RowDeleted, CommandPreparing and
    /// ExceptionHandling. This stub has no such kinds, so handlers named for them fail the parse in
    /// Scan and are never registered.
    /// </summary>
    internal enum PXEventKind
    {
        FieldDefaulting, FieldUpdating, FieldVerifying, FieldUpdated, FieldSelecting,
        RowSelecting, RowSelected, RowInserted, RowUpdating, RowUpdated, RowPersisting, RowPersisted, CacheAttached
    }

    /// <summary>
    /// Handlers of one graph (graph first, then extensions in order). A handler that takes a base delegate wraps the
    /// chain registered before it and runs it only through that delegate; other handlers of "-ing" events run before
    /// the earlier ones, handlers of "-ed" events after them.
    /// </summary>
    internal sealed class PXEventRegistry
    {
        sealed class Entry
        {
            public string Dac, Field;
            public PXEventKind Kind;
            public bool Inherit;
            public Func<PXCache, EventArgs, Action<PXCache, EventArgs>, object> Invoke;
            public Type BaseDelegate;
        }

        readonly List<Entry> entries = new List<Entry>();
        readonly List<Tuple<string, string, bool, MethodInfo>> attached = new List<Tuple<string, string, bool, MethodInfo>>();
        readonly Dictionary<string, Action<PXCache, EventArgs>> chains = new Dictionary<string, Action<PXCache, EventArgs>>();

        /// <summary>
        /// Typed handlers for FieldVerifying, FieldSelecting, RowPersisting or RowPersisted are not
        /// recognised, because this stub defines no such Events types, though Acumatica does.
        /// </summary>
        static readonly Dictionary<Type, PXEventKind> typedKinds = new Dictionary<Type, PXEventKind>
        {
            [typeof(Events.FieldDefaulting<>)] = PXEventKind.FieldDefaulting,
            [typeof(Events.FieldUpdating<>)] = PXEventKind.FieldUpdating,
            [typeof(Events.FieldUpdated<>)] = PXEventKind.FieldUpdated,
            [typeof(Events.CacheAttached<>)] = PXEventKind.CacheAttached,
            [typeof(Events.RowSelecting<>)] = PXEventKind.RowSelecting,
            [typeof(Events.RowSelected<>)] = PXEventKind.RowSelected,
            [typeof(Events.RowInserted<>)] = PXEventKind.RowInserted,
            [typeof(Events.RowUpdating<>)] = PXEventKind.RowUpdating,
            [typeof(Events.RowUpdated<>)] = PXEventKind.RowUpdated,
        };

        static bool IsPre(PXEventKind k) => k == PXEventKind.FieldDefaulting || k == PXEventKind.FieldUpdating || k == PXEventKind.FieldVerifying
            || k == PXEventKind.RowUpdating || k == PXEventKind.RowPersisting;

        static bool Cancelled(EventArgs a) => a is PXFieldDefaultingEventArgs d ? d.Cancel : a is PXFieldUpdatingEventArgs u ? u.Cancel
            : a is PXFieldVerifyingEventArgs v ? v.Cancel : a is PXRowUpdatingEventArgs r ? r.Cancel : a is PXRowPersistingEventArgs p && p.Cancel;

        /// <summary>Registers the handlers declared on a graph or extension type (typed ones by signature, others by name).</summary>
        public void Scan(object target, Type type, Type stop)
        {
            var levels = new List<Type>();
            for (Type t = type; t != null && t != stop && t != typeof(object); t = t.BaseType) levels.Insert(0, t);
            foreach (Type level in levels)
                foreach (MethodInfo m in level.GetMethods(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.DeclaredOnly))
                {
                    if (m.GetBaseDefinition() != m || m.IsDefined(typeof(PXOverrideAttribute), true) || m.IsGenericMethodDefinition) continue;
                    var ps = m.GetParameters();
                    if (ps.Length == 0 || ps.Length > 3) continue;
                    Type p0 = ps[0].ParameterType;
                    if (p0.IsGenericType && typedKinds.TryGetValue(p0.GetGenericTypeDefinition(), out var kind) && ps.Length <= 2)
                    {
                        Type arg = p0.GetGenericArguments()[0];
                        bool field = typeof(IBqlField).IsAssignableFrom(arg);
                        Type dac = field ? Rows.DacOf(arg) : arg;
                        if (kind == PXEventKind.CacheAttached)
                        {
                            attached.Add(Tuple.Create(dac.Name, arg.Name.ToLowerInvariant(), true, m));
                            continue;
                        }
                        Add(dac.Name, field ? arg.Name : null, kind, true, ps.Length == 2 ? ps[1].ParameterType : null,
                            (c, a, b) => Reflect.Call(m, target, ps.Length == 2 ? new[] { Reflect.New(p0, c, a), b } : new[] { Reflect.New(p0, c, a) }));
                    }
                    else if (p0 == typeof(PXCache))
                    {
                        string[] parts = m.Name.Split('_');
                        if ((parts.Length != 2 && parts.Length != 3) || parts.Any(string.IsNullOrEmpty) || !Enum.TryParse(parts[parts.Length - 1], out PXEventKind k)) continue;
                        if (k == PXEventKind.CacheAttached)
                        {
                            if (ps.Length == 1 && parts.Length == 3) attached.Add(Tuple.Create(parts[0], parts[1].ToLowerInvariant(), false, m));
                            continue;
                        }
                        if (ps.Length < 2) continue;
                        Add(parts[0], parts.Length == 3 ? parts[1] : null, k, false, ps.Length == 3 ? ps[2].ParameterType : null,
                            (c, a, b) => Reflect.Call(m, target, ps.Length == 3 ? new[] { c, a, b } : new object[] { c, a }));
                    }
                }
        }

        void Add(string dac, string field, PXEventKind kind, bool inherit, Type baseDelegate, Func<PXCache, EventArgs, object, object> call)
        {
            entries.Add(new Entry
            {
                Dac = dac, Field = field?.ToLowerInvariant(), Kind = kind, Inherit = inherit, BaseDelegate = baseDelegate,
                Invoke = (c, a, prev) => call(c, a, baseDelegate == null ? null : Reflect.Delegate(baseDelegate, prev)),
            });
            chains.Clear();
        }

        /// <summary>
        /// A field's attributes as changed by the CacheAttached handlers of the graph and its extensions: without
        /// PXMergeAttributes they replace the field's attributes; Merge replaces those of the same type; Append adds.
        /// </summary>
        public object[] Attributes(Type itemType, string field, object[] attributes)
        {
            var names = new List<string>();
            for (Type t = itemType; t != null && typeof(IBqlTable).IsAssignableFrom(t); t = t.BaseType) names.Add(t.Name);
            foreach (var a in attached.Where(a => a.Item2 == field.ToLowerInvariant() && (a.Item1 == itemType.Name || a.Item3 && names.Contains(a.Item1))))
            {
                object[] added = a.Item4.GetCustomAttributes(true).OfType<PXEventSubscriberAttribute>().ToArray();
                var merge = (PXMergeAttributesAttribute)a.Item4.GetCustomAttributes(typeof(PXMergeAttributesAttribute), true).FirstOrDefault();
                attributes = merge == null ? added
                    : (merge.Method == MergeMethod.Append ? attributes : attributes.Where(x => !added.Any(n => n.GetType() == x.GetType()))).Concat(added).ToArray();
            }
            return attributes;
        }

        public void Raise(PXEventKind kind, PXCache cache, string field, EventArgs args)
        {
            Type itemType = cache.GetItemType();
            string key = itemType.FullName + "|" + field?.ToLowerInvariant() + "|" + kind;
            if (!chains.TryGetValue(key, out var chain))
            {
                var names = new List<string>();
                for (Type t = itemType.BaseType; t != null && typeof(IBqlTable).IsAssignableFrom(t); t = t.BaseType) names.Add(t.Name);
                string f = field?.ToLowerInvariant();
                foreach (Entry e in entries.Where(e => e.Kind == kind && e.Field == f && (e.Dac == itemType.Name || e.Inherit && names.Contains(e.Dac))))
                {
                    var prev = chain;
                    if (e.BaseDelegate != null) chain = (c, a) => e.Invoke(c, a, prev);
                    else if (IsPre(kind)) chain = (c, a) => { e.Invoke(c, a, null); if (!Cancelled(a)) prev?.Invoke(c, a); };
                    else chain = (c, a) => { prev?.Invoke(c, a); e.Invoke(c, a, null); };
                }
                chains[key] = chain;
            }
            chain?.Invoke(cache, args);
        }
    }
}
