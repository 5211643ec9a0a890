// Stand-in for the Acumatica host: PXCache, a graph's working set of rows of one DAC over the in-memory store.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;

namespace PX.Data
{
    public abstract class PXCache
    {
        enum Status { Notchanged, Updated, Inserted, Deleted }

        sealed class Item
        {
            public object Row, Old;
            public PXRecord Rec;
            public int Version;
            public Status Status;
        }

        sealed class ByReference : IEqualityComparer<object>
        {
            public new bool Equals(object x, object y) => ReferenceEquals(x, y);
            public int GetHashCode(object o) => RuntimeHelpers.GetHashCode(o);
        }

        readonly List<Item> items = new List<Item>();
        readonly Dictionary<object, Item> byRow = new Dictionary<object, Item>(new ByReference());
        readonly Dictionary<PXRecord, Item> byRec = new Dictionary<PXRecord, Item>();
        readonly Dictionary<string, object[]> attributes = new Dictionary<string, object[]>(StringComparer.OrdinalIgnoreCase);
        readonly Dictionary<string, Exception> errors = new Dictionary<string, Exception>(StringComparer.OrdinalIgnoreCase);
        List<PXColumn> active;

        protected PXCache(PXGraph graph) { Graph = graph; }

        public PXGraph Graph { get; }
        public abstract Type GetItemType();
        public object Current { get; set; }
        public bool AllowSelect { get; set; } = true;
        public IEnumerable Cached => items.Select(i => i.Row).ToList();

        /// <summary>Fields of the DAC and of its extensions that were active when the cache was made.</summary>
        List<PXColumn> Active => active ?? (active = Rows.Columns(GetItemType()).Where(c => c.Ext == null || Rows.IsActive(c.Ext)).ToList());

        void Track(Item it)
        {
            items.Add(it);
            byRow[it.Row] = it;
            if (it.Rec != null) byRec[it.Rec] = it;
        }

        void Untrack(Item it)
        {
            items.Remove(it);
            byRow.Remove(it.Row);
            if (it.Rec != null) byRec.Remove(it.Rec);
        }

        Item Load(PXRecord rec)
        {
            var it = new Item { Row = PXStore.Materialize(rec, GetItemType()), Rec = rec, Version = rec.Version };
            it.Old = Rows.Clone(it.Row);
            Track(it);
            Raise(PXEventKind.RowSelecting, null, new PXRowSelectingEventArgs(it.Row));
            return it;
        }

        /// <summary>Rows a select sees: stored rows (as this cache's objects, unsaved changes kept) and inserted rows.</summary>
        internal List<object> Candidates()
        {
            var result = new List<object>();
            foreach (var rec in PXStore.Records(GetItemType()))
            {
                if (!byRec.TryGetValue(rec, out var it)) it = Load(rec);
                else if (it.Status == Status.Deleted) continue;
                else if (it.Status == Status.Notchanged && it.Version != rec.Version)
                {
                    Rows.CopyValues(PXStore.Materialize(rec, it.Row.GetType()), it.Row);
                    it.Version = rec.Version;
                    it.Old = Rows.Clone(it.Row);
                }
                result.Add(it.Row);
            }
            result.AddRange(items.Where(i => i.Status == Status.Inserted || i.Status == Status.Updated && i.Rec == null).Select(i => i.Row));
            return result;
        }

        List<PXColumn> Keys => Active.Where(c => c.IsKey && c.Ext == null).ToList();

        /// <summary>The cached item of a row: the same object, or one with the same key (loaded from the store if needed).</summary>
        Item Find(object row, bool load)
        {
            if (row == null) return null;
            if (byRow.TryGetValue(row, out var it)) return it;
            var keys = Keys;
            if (keys.Count == 0 || keys.Any(k => k.Get(row) == null)) return null;
            it = items.FirstOrDefault(i => i.Status != Status.Deleted && keys.All(k => BqlLogic.Compare(k.Get(i.Row), k.Get(row)) == 0));
            if (it != null || !load) return it;
            var rec = PXStore.Records(GetItemType()).FirstOrDefault(r => !byRec.ContainsKey(r)
                && keys.All(k => BqlLogic.Compare(r.Values.TryGetValue(k.Name, out object v) ? v : null, k.Get(row)) == 0));
            return rec == null ? null : Load(rec);
        }

        public object Locate(object item) => Find(item, false)?.Row;

        /// <summary>Adds a new row: fields left null get their defaults (handlers, then PXDefault); null when the key exists.</summary>
        public object Insert(object item)
        {
            if (item == null) item = Rows.New(GetItemType());
            if (byRow.ContainsKey(item)) return null;
            foreach (var c in Active)
                if (!c.IsIdentity && c.Get(item) == null)
                {
                    object v = Default(item, c);
                    if (v != null) c.Set(item, v);
                }
            var existing = Find(item, true);
            if (existing != null && existing.Status != Status.Deleted) return null;
            // No RowInserting is raised before the row is added, unlike Acumatica, where a
            // RowInserting handler can cancel the insert.
            Track(new Item { Row = item, Status = Status.Inserted });
            Current = item;
            Raise(PXEventKind.RowInserted, null, new PXRowInsertedEventArgs(item));
            return item;
        }

        /// <summary>Applies a changed row to the cached one (inserting it when unknown); raises RowUpdating and RowUpdated.</summary>
        public object Update(object item)
        {
            var it = Find(item, true);
            if (it == null) return Insert(item);
            if (it.Status == Status.Deleted) return null;
            bool same = ReferenceEquals(item, it.Row);
            object old = same ? it.Old ?? Rows.Clone(item) : Rows.Clone(it.Row);
            var updating = new PXRowUpdatingEventArgs(same ? old : it.Row, item);
            Raise(PXEventKind.RowUpdating, null, updating);
            if (updating.Cancel) return null;
            if (!same) Rows.CopyValues(item, it.Row);
            foreach (var c in Active.Where(c => !Equals(c.Get(it.Row), c.Get(old))).ToList()) Share(it.Row, c);
            if (it.Status == Status.Notchanged) it.Status = Status.Updated;
            it.Old = Rows.Clone(it.Row);
            Current = it.Row;
            Raise(PXEventKind.RowUpdated, null, new PXRowUpdatedEventArgs(it.Row, old));
            return it.Row;
        }

        /// <summary>
        /// Neither RowDeleting nor RowDeleted is raised here, unlike Acumatica, which raises both
        /// and lets RowDeleting cancel the delete.
        /// </summary>
        public object Delete(object item)
        {
            var it = Find(item, true);
            if (it == null) return null;
            if (it.Status == Status.Inserted || it.Rec == null) Untrack(it);
            else it.Status = Status.Deleted;
            if (ReferenceEquals(Current, it.Row)) Current = null;
            return it.Row;
        }

        /// <summary>Writes inserted, updated and deleted rows to the store, with RowPersisting / RowPersisted.</summary>
        internal int Persist()
        {
            int written = 0;
            foreach (var it in items.Where(i => i.Status != Status.Notchanged).ToList())
            {
                var persisting = new PXRowPersistingEventArgs(it.Row);
                Raise(PXEventKind.RowPersisting, null, persisting);
                if (persisting.Cancel) continue;
                if (it.Status == Status.Deleted)
                {
                    PXStore.Delete(it.Rec);
                    Untrack(it);
                }
                else
                {
                    if (it.Rec == null) byRec[it.Rec = PXStore.Insert(it.Row)] = it;
                    else PXStore.Write(it.Rec, it.Row);
                    it.Status = Status.Notchanged;
                    it.Version = it.Rec.Version;
                    it.Old = Rows.Clone(it.Row);
                }
                written++;
                Raise(PXEventKind.RowPersisted, null, new PXRowPersistedEventArgs(it.Row));
            }
            return written;
        }

        internal bool Dirty => items.Any(i => i.Status != Status.Notchanged);

        public void Clear()
        {
            items.Clear();
            byRow.Clear();
            byRec.Clear();
            Current = null;
        }

        void MarkUpdated(object row)
        {
            if (byRow.TryGetValue(row, out var it) && it.Status == Status.Notchanged) it.Status = Status.Updated;
        }

        /// <summary>
        /// One column, one value: the row's other fields on the same column, and the rows of this graph that a BqlTable
        /// mapping puts on the same row of another table (same key values), take the value set on the row.
        /// </summary>
        void Share(object row, PXColumn c)
        {
            object v = c.Get(row);
            Type type = row.GetType();
            foreach (var s in Rows.Columns(type).Where(s => s != c && Rows.Same(s.Name, c.Name) && (s.Ext == null || Rows.IsActive(s.Ext)))) s.Set(row, v);
            foreach (PXCache other in Graph.Caches.Values.Where(o => o != this).ToList())
                foreach (object r in other.items.Select(i => i.Row).ToList())
                {
                    Type t = r.GetType();
                    if (Rows.Root(t) == Rows.Root(type)) continue;
                    var same = Rows.Columns(t).Where(x => Rows.Same(x.Name, c.Name) && (x.Ext == null || Rows.IsActive(x.Ext))).ToList();
                    var keys = Rows.Columns(t).Where(k => k.IsKey && k.Ext == null).ToList();
                    if (!same.Any(x => c.Table?.IsAssignableFrom(t) == true || x.Table?.IsAssignableFrom(type) == true) || keys.Count == 0
                        || !keys.All(k => BqlLogic.Compare(k.Get(r), Rows.Get(row, k.Prop.Name)) == 0)) continue;
                    same.ForEach(x => x.Set(r, v));
                    other.MarkUpdated(r);
                }
        }

        internal void Raise(PXEventKind kind, string field, EventArgs args) => Graph.EventRegistry.Raise(kind, this, field, args);

        PXColumn Column(object row, Type field) => Rows.Find(row?.GetType() ?? GetItemType(), field)
            ?? throw new PXException("Field " + field.Name + " is not found in " + (row?.GetType() ?? GetItemType()).Name);

        /// <summary>Attribute instances of a field, owned by this cache.</summary>
        internal object[] Attributes(PXColumn c)
        {
            if (!attributes.TryGetValue(c.Prop.Name, out var list))
            {
                attributes[c.Prop.Name] = list = Graph.EventRegistry.Attributes(GetItemType(), c.Prop.Name, c.Prop.GetCustomAttributes(true));
                foreach (var a in list.OfType<PXEventSubscriberAttribute>()) a.Attach(this, c.Prop.Name);
            }
            return list;
        }

        internal T Attribute<T>(Type field) where T : PXEventSubscriberAttribute, new()
        {
            var c = Rows.Find(GetItemType(), field);
            if (c == null) return new T();
            var a = Attributes(c).OfType<T>().FirstOrDefault();
            // When the field carries no attribute of this type, a fresh one is made and added to
            // the field's list. As a result, SetVisible and similar helpers still take effect and
            // show in GetStateExt. In Acumatica, these helpers find no attribute on such a field
            // and change nothing.
            if (a == null)
            {
                a = new T();
                a.Attach(this, c.Prop.Name);
                attributes[c.Prop.Name] = Attributes(c).Concat(new[] { a }).ToArray();
            }
            return a;
        }

        object Default(object row, PXColumn c)
        {
            var args = new PXFieldDefaultingEventArgs(row);
            Raise(PXEventKind.FieldDefaulting, c.Prop.Name, args);
            if (!args.Cancel && args.NewValue == null)
                args.NewValue = Attributes(c).OfType<PXDefaultAttribute>().FirstOrDefault()?.GetDefault(this, c.Prop.PropertyType);
            return args.NewValue;
        }

        public object GetValue(object data, string fieldName) => Rows.Get(data, fieldName);

        /// <summary>The value as a screen reads it: selector attributes, then FieldSelecting handlers, may replace it.</summary>
        public object GetValueExt<Field>(object data) where Field : IBqlField
        {
            var c = Column(data, typeof(Field));
            var args = new PXFieldSelectingEventArgs(data, c.Get(data));
            foreach (var s in Attributes(c).OfType<PXSelectorAttribute>()) s.FieldSelecting(this, args);
            Raise(PXEventKind.FieldSelecting, c.Prop.Name, args);
            return args.ReturnValue;
        }

        /// <summary>Stores a value without raising events.</summary>
        public void SetValue<Field>(object data, object value) where Field : IBqlField
        {
            var c = Column(data, typeof(Field));
            c.Set(data, value);
            Share(data, c);
            MarkUpdated(data);
        }

        /// <summary>Sets a value with FieldUpdating, FieldVerifying (handlers, then selector attributes) and FieldUpdated.</summary>
        public void SetValueExt<Field>(object data, object value) where Field : IBqlField => SetValueExt(data, Column(data, typeof(Field)), value);

        void SetValueExt(object data, PXColumn c, object value, bool externalCall = false)
        {
            var updating = new PXFieldUpdatingEventArgs(data, value);
            Raise(PXEventKind.FieldUpdating, c.Prop.Name, updating);
            if (updating.Cancel) return;
            var verifying = new PXFieldVerifyingEventArgs(data, updating.NewValue, externalCall);
            Raise(PXEventKind.FieldVerifying, c.Prop.Name, verifying);
            if (verifying.Cancel) return;
            foreach (var s in Attributes(c).OfType<PXSelectorAttribute>()) s.FieldVerifying(this, verifying);
            object old = c.Get(data);
            c.Set(data, verifying.NewValue);
            Share(data, c);
            MarkUpdated(data);
            Raise(PXEventKind.FieldUpdated, c.Prop.Name, new PXFieldUpdatedEventArgs(data, old, externalCall));
        }

        public void SetDefaultExt<Field>(object data) where Field : IBqlField
        {
            var c = Column(data, typeof(Field));
            SetValueExt(data, c, Default(data, c));
        }

        /// <summary>The default of a field (FieldDefaulting handlers, then PXDefault) without storing it.</summary>
        public bool RaiseFieldDefaulting<Field>(object item, out object newValue) where Field : IBqlField
        {
            newValue = Default(item, Column(item, typeof(Field)));
            return newValue != null;
        }

        /// <summary>What a screen shows of a field: its value (as GetValueExt reads it), visibility, enabled state and list.</summary>
        public PXFieldState GetStateExt<Field>(object data) where Field : IBqlField
        {
            var list = Attributes(Column(data, typeof(Field))).OfType<PXStringListAttribute>().FirstOrDefault();
            var ui = Attribute<PXUIFieldAttribute>(typeof(Field));
            return new PXFieldState { Value = GetValueExt<Field>(data), Visible = ui.Visible, Enabled = ui.Enabled, AllowedValues = list?.Values, AllowedLabels = list?.Labels };
        }

        internal Exception Error(string field) => errors.TryGetValue(field, out var e) ? e : null;

        /// <summary>
        /// What a screen does when the user edits a row: the row with the keys given (the current row when there are
        /// none) takes each value through SetValueExt as an external call, then is updated.
        /// </summary>
        public int Update(System.Collections.IDictionary keys, System.Collections.IDictionary values)
        {
            object row = Current;
            if (keys != null && keys.Count > 0)
            {
                object probe = Rows.New(GetItemType());
                foreach (System.Collections.DictionaryEntry k in keys) Rows.Set(probe, null, (string)k.Key, k.Value);
                row = Find(probe, true)?.Row;
            }
            if (row == null) return 0;
            foreach (System.Collections.DictionaryEntry v in values)
                SetValueExt(row, Rows.Find(row.GetType(), null, (string)v.Key) ?? throw new PXException("Field " + v.Key + " is not found"), v.Value, true);
            return Update(row) == null ? 0 : 1;
        }

        /// <summary>Records the error against the field; does not throw.</summary>
        public bool RaiseExceptionHandling<Field>(object item, object newValue, Exception exception) where Field : IBqlField
        {
            // Errors are kept per field name for the whole cache, and the item and newValue are
            // ignored, so a later call for another row overwrites the error. Acumatica keeps the
            // error on the row's field and raises the ExceptionHandling event, which this stub
            // never raises.
            if (exception == null) errors.Remove(typeof(Field).Name);
            else errors[typeof(Field).Name] = exception;
            return false;
        }

        /// <summary>RowSelected: attribute subscribers first, then the graph's handlers.</summary>
        public void RaiseRowSelected(object item)
        {
            var args = new PXRowSelectedEventArgs(item);
            foreach (var c in Active)
                foreach (var s in Attributes(c).OfType<IPXRowSelectedSubscriber>()) s.RowSelected(this, args);
            Raise(PXEventKind.RowSelected, null, args);
        }

        /// <summary>
        /// data is ignored, so each adjustment changes the cache-level PXUIField attribute for
        /// every row. In Acumatica, a row passed here limits the change to that row.
        /// </summary>
        public UIAdjuster AdjustUI(object data = null) => new UIAdjuster(this);

        public sealed class UIAdjuster
        {
            readonly PXCache cache;
            internal UIAdjuster(PXCache cache) { this.cache = cache; }

            public UIAdjuster For<Field>(Action<PXUIFieldAttribute> adjust) where Field : IBqlField
            {
                adjust(cache.Attribute<PXUIFieldAttribute>(typeof(Field)));
                return this;
            }
        }
    }

    public sealed class PXFieldState
    {
        public object Value { get; internal set; }
        public bool Visible { get; internal set; }
        public bool Enabled { get; internal set; }
        public string[] AllowedValues { get; internal set; }
        public string[] AllowedLabels { get; internal set; }
    }

    public class PXCache<TNode> : PXCache where TNode : class, IBqlTable, new()
    {
        public PXCache(PXGraph graph) : base(graph) { }

        public override Type GetItemType() => typeof(TNode);

        public static TExtension GetExtension<TExtension>(object item) where TExtension : PXCacheExtension
            => (TExtension)Rows.GetExtension(item, typeof(TExtension));
    }
}
