// Stand-in for the Acumatica host: field, class and method attributes and their static helpers.
using System;
using System.Collections;
using System.Linq;

namespace PX.Data
{
    public enum PXPersistingCheck { Null, NullOrBlank, Nothing }
    public enum PXCacheRights { Denied, Select, Update }
    public enum PXSpecialButtonType { Default, Cancel, Refresh }
    public enum PXUIVisibility { Undefined, Visible }
    public enum MergeMethod { Merge, Append }

    public interface IPXRowSelectedSubscriber
    {
        void RowSelected(PXCache sender, PXRowSelectedEventArgs e);
    }

    /// <summary>Base of field attributes; a cache owns its own instances (see PXCache.Attributes).</summary>
    [AttributeUsage(AttributeTargets.All, AllowMultiple = true)]
    public abstract class PXEventSubscriberAttribute : Attribute
    {
        protected string _FieldName;
        protected PXGraph _Graph;

        public virtual Type BqlTable { get; set; }

        /// <summary>The Search command of a selector-like attribute (the rows it offers), else null.</summary>
        internal virtual Type Search => null;

        internal void Attach(PXCache cache, string field)
        {
            _FieldName = field;
            _Graph = cache.Graph;
            if (BqlTable == null) BqlTable = cache.GetItemType();
        }
    }

    /// <summary>A stored field. IsKey marks the key; BqlField maps the property onto the column of another field.</summary>
    public abstract class PXDBFieldAttribute : PXEventSubscriberAttribute
    {
        public bool IsKey { get; set; }
        public Type BqlField { get; set; }
    }

    public class PXDBStringAttribute : PXDBFieldAttribute
    {
        public PXDBStringAttribute() { }
        public PXDBStringAttribute(int length) { Length = length; }
        public int Length { get; }
        public bool IsUnicode { get; set; }
        public string InputMask { get; set; }
    }

    /// <summary>A string column kept encrypted in the database (here Base64 of its UTF-16 bytes) and read back plain.</summary>
    public class PXRSACryptStringAttribute : PXDBStringAttribute
    {
        public PXRSACryptStringAttribute(int length) : base(length) { }
    }

    public class PXDBIntAttribute : PXDBFieldAttribute { }
    public class PXDBBoolAttribute : PXDBFieldAttribute { }
    public class PXDBDateAttribute : PXDBFieldAttribute { }

    public class PXDBDecimalAttribute : PXDBFieldAttribute
    {
        public PXDBDecimalAttribute() { }
        /// <summary>
        /// The precision argument is dropped in this stub, while Acumatica's PXDBDecimal uses it as
        /// the number of decimal places of the field.
        /// </summary>
        public PXDBDecimalAttribute(int precision) { }
    }

    public class PXDBGuidAttribute : PXDBFieldAttribute
    {
        /// <summary>
        /// withDefaulting is ignored here. In Acumatica, true makes the field receive a new Guid
        /// when a row is inserted.
        /// </summary>
        public PXDBGuidAttribute(bool withDefaulting = false) { }
    }

    /// <summary>An integer key that the store numbers on insert.</summary>
    public class PXDBIdentityAttribute : PXDBFieldAttribute { }

    public class PXDBTimestampAttribute : PXDBFieldAttribute { }
    /// <summary>
    /// These audit attributes have empty bodies here, so nothing fills the creator, modifier or
    /// their times when a row is persisted. Acumatica sets these fields on save.
    /// </summary>
    public class PXDBCreatedByIDAttribute : PXDBFieldAttribute { }
    public class PXDBCreatedByScreenIDAttribute : PXDBFieldAttribute { }
    public class PXDBCreatedDateTimeAttribute : PXDBFieldAttribute { }
    public class PXDBLastModifiedByIDAttribute : PXDBFieldAttribute { }
    public class PXDBLastModifiedByScreenIDAttribute : PXDBFieldAttribute { }
    public class PXDBLastModifiedDateTimeAttribute : PXDBFieldAttribute { }

    public class PXBoolAttribute : PXEventSubscriberAttribute { }

    public class PXStringAttribute : PXEventSubscriberAttribute
    {
        /// <summary>
        /// The length is ignored here, unlike Acumatica's PXString, which keeps it as the field's
        /// length.
        /// </summary>
        public PXStringAttribute(int length) { }
    }

    public class PXUIFieldAttribute : PXEventSubscriberAttribute
    {
        public string DisplayName { get; set; }
        public bool Visible { get; set; } = true;
        public bool Enabled { get; set; } = true;
        public bool Required { get; set; }
        public bool IsReadOnly { get; set; }
        public PXCacheRights MapViewRights { get; set; }
        public PXCacheRights MapEnableRights { get; set; }

        /// <summary>
        /// The data argument is ignored by this helper and by SetEnabled. The change always goes to
        /// the cache-level attribute, so it holds for every row. In Acumatica, a non-null data
        /// limits the change to that row.
        /// </summary>
        public static void SetVisible<Field>(PXCache cache, object data, bool isVisible) where Field : IBqlField
            => cache.Attribute<PXUIFieldAttribute>(typeof(Field)).Visible = isVisible;

        public static void SetEnabled<Field>(PXCache cache, object data, bool isEnabled) where Field : IBqlField
            => cache.Attribute<PXUIFieldAttribute>(typeof(Field)).Enabled = isEnabled;

        public static void SetRequired<Field>(PXCache cache, bool required) where Field : IBqlField
            => cache.Attribute<PXUIFieldAttribute>(typeof(Field)).Required = required;

        /// <summary>The error last raised on the field (RaiseExceptionHandling), or null.</summary>
        public static string GetError<Field>(PXCache cache, object data) where Field : IBqlField => cache.Error(typeof(Field).Name)?.Message;
    }

    /// <summary>Default of a field on insert: a constant, or the value of a field of the current (or first) row of another DAC.</summary>
    public class PXDefaultAttribute : PXEventSubscriberAttribute
    {
        readonly object constant;
        readonly Type source;

        public PXDefaultAttribute() { }
        public PXDefaultAttribute(object constant) { this.constant = constant; }
        public PXDefaultAttribute(Type sourceType) { source = sourceType; }

        public PXPersistingCheck PersistingCheck { get; set; }

        internal object GetDefault(PXCache cache, Type type)
        {
            if (constant != null) return Rows.Convert(constant, type);
            if (source == null || !typeof(IBqlField).IsAssignableFrom(source)) return null;
            Type dac = Rows.DacOf(source);
            object row = cache.Graph.FindCurrent(dac) ?? cache.Graph.Caches[dac].Candidates().FirstOrDefault();
            return Rows.Get(row, source);
        }

        /// <summary>
        /// data is ignored here as well, so the check changes for every row of the cache rather
        /// than only for the row given.
        /// </summary>
        public static void SetPersistingCheck<Field>(PXCache cache, object data, PXPersistingCheck check) where Field : IBqlField
            => cache.Attribute<PXDefaultAttribute>(typeof(Field)).PersistingCheck = check;
    }

    public class PXSelectorAttribute : PXEventSubscriberAttribute
    {
        readonly Type search;

        public PXSelectorAttribute(Type type) { search = type; }
        /// <summary>
        /// fieldList is ignored in this stub. Acumatica uses it as the columns the lookup shows.
        /// </summary>
        public PXSelectorAttribute(Type type, params Type[] fieldList) { search = type; }
        public bool ValidateValue { get; set; } = true;
        public Type DescriptionField { get; set; }
        internal override Type Search => search;

        /// <summary>
        /// The rows the field's selector offers for a row: its search (the last one attached) run with the row as
        /// the current row of its cache.
        /// </summary>
        public static System.Collections.Generic.List<object> SelectAll<Field>(PXCache cache, object data) where Field : IBqlField
        {
            var c = Rows.Find(cache.GetItemType(), typeof(Field));
            var custom = c == null ? null : cache.Attributes(c).OfType<PXCustomSelectorAttribute>().LastOrDefault();
            Type type = c == null ? null : cache.Attributes(c).OfType<PXEventSubscriberAttribute>().Select(a => a.Search).LastOrDefault(t => t != null);
            if (type == null) return new System.Collections.Generic.List<object>();
            object current = cache.Current;
            cache.Current = data;
            try { return custom != null ? custom.Records().ToList() : BqlQuery.OfSearch(type).Select(cache.Graph, null, out _).Select(r => r[0]).ToList(); }
            finally { cache.Current = current; }
        }

        public virtual void FieldSelecting(PXCache sender, PXFieldSelectingEventArgs e) { }
        /// <summary>
        /// This body is empty, so a plain PXSelector here never rejects a value. Acumatica's
        /// PXSelector checks the new value against its search in FieldVerifying when ValidateValue
        /// is on.
        /// </summary>
        public virtual void FieldVerifying(PXCache sender, PXFieldVerifyingEventArgs e) { }
    }

    /// <summary>A selector whose rows come from the subclass's GetRecords() method.</summary>
    public class PXCustomSelectorAttribute : PXSelectorAttribute
    {
        public PXCustomSelectorAttribute(Type type) : base(type) { }
        public PXCustomSelectorAttribute(Type type, params Type[] fieldList) : base(type, fieldList) { }

        /// <summary>The rows of the lookup: what the subclass's GetRecords() returns (rows or results).</summary>
        internal System.Collections.Generic.IEnumerable<object> Records()
            => ((IEnumerable)Reflect.Call(GetType().GetMethod("GetRecords", Type.EmptyTypes), this, new object[0])).Cast<object>().Select(r => r is PXResult x ? x.Items[0] : r);

        /// <summary>Rejects a value that is not the key (the first constructor type) of one of its rows, unless ValidateValue is off.</summary>
        public override void FieldVerifying(PXCache sender, PXFieldVerifyingEventArgs e)
        {
            if (ValidateValue && e.NewValue != null && !Records().Any(r => Equals(Rows.Get(r, Search), e.NewValue)))
                throw new PXSetPropertyException("'{0}' cannot be found in the system.", e.NewValue);
        }
    }

    public class PXStringListAttribute : PXEventSubscriberAttribute
    {
        string[] values, labels;

        public PXStringListAttribute() { }
        public PXStringListAttribute(string[] allowedValues, string[] allowedLabels) { values = allowedValues; labels = allowedLabels; }

        public bool MultiSelect { get; set; }
        internal string[] Values => values;
        internal string[] Labels => labels;

        /// <summary>
        /// data is ignored here, so the new list replaces the values and labels for every row of
        /// the cache.
        /// </summary>
        public static void SetList(PXCache cache, object data, string field, string[] allowedValues, string[] allowedLabels)
        {
            var c = Rows.Find(cache.GetItemType(), null, field);
            if (c == null) return;
            foreach (var a in cache.Attributes(c).OfType<PXStringListAttribute>())
            {
                a.values = allowedValues;
                a.labels = allowedLabels;
            }
        }
    }

    public class PXUIEnabledAttribute : PXEventSubscriberAttribute
    {
        /// <summary>
        /// The condition is ignored, so the field's enabled state never follows it. Acumatica
        /// evaluates the condition to enable or disable the field.
        /// </summary>
        public PXUIEnabledAttribute(Type condition) { }
    }

    [AttributeUsage(AttributeTargets.Class)]
    public sealed class PXCacheNameAttribute : Attribute
    {
        /// <summary>
        /// The name is dropped here. Acumatica uses it as the display name of the DAC.
        /// </summary>
        public PXCacheNameAttribute(string name) { }
    }

    [AttributeUsage(AttributeTargets.Class | AttributeTargets.Field | AttributeTargets.Property)]
    public sealed class PXHiddenAttribute : Attribute { }

    [AttributeUsage(AttributeTargets.Property | AttributeTargets.Method)]
    public sealed class PXMergeAttributesAttribute : Attribute
    {
        public MergeMethod Method { get; set; }
    }

    [AttributeUsage(AttributeTargets.Method | AttributeTargets.Field)]
    public class PXButtonAttribute : Attribute
    {
        public bool CommitChanges { get; set; }
        public string ImageKey { get; set; }
        public PXSpecialButtonType OnClosingPopup { get; set; }
    }
}
