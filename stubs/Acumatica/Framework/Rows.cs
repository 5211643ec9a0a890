// Stand-in for the Acumatica host: DAC metadata, field access by name (row and cache extensions) and reflection helpers.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.ExceptionServices;

namespace PX.Data
{
    /// <summary>A persisted field of a DAC or of one of its cache extensions. Name is the column (BqlField mapping honoured).</summary>
    internal sealed class PXColumn
    {
        public string Name;
        public PropertyInfo Prop;
        public Type Ext;
        public object[] Attributes;
        public bool IsKey, IsIdentity, Encrypted;
        /// <summary>The table the field is mapped to (BqlTable of its DB attribute), if set.</summary>
        public Type Table;

        public object Get(object row) { object o = Ext == null ? row : Rows.Ext(row, Ext); return Prop.GetValue(o); }

        /// <summary>The value as the database keeps it: an encrypted string column holds Base64 of its UTF-16 bytes.</summary>
        public object GetStored(object row) { object v = Get(row); return Encrypted && v is string s ? System.Convert.ToBase64String(System.Text.Encoding.Unicode.GetBytes(s)) : v; }

        /// <summary>
        /// Reads back what GetStored wrote. The host's PXRSACryptStringAttribute encrypts the value
        /// with RSA, but here the stored form is only Base64 text, so decoding it gives the plain
        /// string.
        /// </summary>
        public void SetStored(object row, object value) => Set(row, Encrypted && value is string s ? System.Text.Encoding.Unicode.GetString(System.Convert.FromBase64String(s)) : value);

        public void Set(object row, object value)
        {
            object o = Ext == null ? row : Rows.Ext(row, Ext);
            Prop.SetValue(o, Rows.Convert(value, Prop.PropertyType));
        }
    }

    internal static class Rows
    {
        static readonly ConcurrentDictionary<Type, List<PXColumn>> columns = new ConcurrentDictionary<Type, List<PXColumn>>();
        static readonly ConcurrentDictionary<string, PXColumn> lookups = new ConcurrentDictionary<string, PXColumn>();
        static readonly ConditionalWeakTable<object, Dictionary<Type, object>> exts = new ConditionalWeakTable<object, Dictionary<Type, object>>();
        static readonly ConcurrentDictionary<Type, bool> activity = new ConcurrentDictionary<Type, bool>();
        static int activityVersion = -1;
        static Type[] allTypes;
        static int assemblyCount;

        /// <summary>
        /// Types of the host and of the assemblies built on it (DACs, extensions). Like the host, which loads every
        /// customization in its bin folder, the assemblies beside the application are loaded first.
        /// </summary>
        public static Type[] AllTypes
        {
            get
            {
                if (allTypes == null)
                    foreach (string dll in System.IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll"))
                        try { Assembly.Load(AssemblyName.GetAssemblyName(dll)); } catch { }
                var loaded = AppDomain.CurrentDomain.GetAssemblies();
                if (allTypes == null || loaded.Length != assemblyCount)
                {
                    Assembly host = typeof(PXGraph).Assembly;
                    allTypes = loaded.Where(a => a == host || !a.IsDynamic && a.GetReferencedAssemblies().Any(n => n.Name == host.GetName().Name))
                        .SelectMany(a => { try { return a.GetTypes(); } catch (ReflectionTypeLoadException e) { return e.Types.Where(t => t != null).ToArray(); } }).ToArray();
                    assemblyCount = loaded.Length;
                    columns.Clear();
                    lookups.Clear();
                }
                return allTypes;
            }
        }

        /// <summary>The table a DAC is stored in: its top-most DAC base class.</summary>
        public static Type Root(Type dac)
        {
            while (dac.BaseType != null && typeof(IBqlTable).IsAssignableFrom(dac.BaseType)) dac = dac.BaseType;
            return dac;
        }

        public static Type ExtTarget(Type ext)
        {
            for (Type t = ext; t != null; t = t.BaseType)
                if (t.IsGenericType && t.GetGenericTypeDefinition() == typeof(PXCacheExtension<>)) return t.GetGenericArguments()[0];
            return null;
        }

        /// <summary>The DAC a BQL field belongs to (for an extension field, the extended DAC).</summary>
        public static Type DacOf(Type field)
        {
            Type d = field.DeclaringType;
            return d == null ? null : typeof(PXCacheExtension).IsAssignableFrom(d) ? ExtTarget(d) : d;
        }

        public static IEnumerable<Type> ExtensionsOf(Type dac)
            => AllTypes.Where(t => !t.IsAbstract && typeof(PXCacheExtension).IsAssignableFrom(t) && ExtTarget(t)?.IsAssignableFrom(dac) == true);

        /// <summary>Static IsActive() of an extension (true when absent); re-read whenever stored data changed.</summary>
        public static bool IsActive(Type ext)
        {
            if (activityVersion != PXStore.Version) { activity.Clear(); activityVersion = PXStore.Version; }
            if (activity.TryGetValue(ext, out bool on)) return on;
            MethodInfo m = ext.GetMethod("IsActive", BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Static, null, Type.EmptyTypes, null);
            try { on = m == null || (bool)Reflect.Call(m, null, new object[0]); }
            catch { on = false; }
            activity[ext] = on;
            return on;
        }

        public static List<PXColumn> Columns(Type dac) => columns.GetOrAdd(dac, t =>
        {
            var list = new List<PXColumn>();
            foreach (Type owner in new[] { t }.Concat(ExtensionsOf(t)))
                foreach (PropertyInfo p in owner.GetProperties(BindingFlags.Public | BindingFlags.Instance))
                {
                    if (!p.CanRead || !p.CanWrite || p.GetIndexParameters().Length > 0 || p.DeclaringType == typeof(PXCacheExtension)) continue;
                    object[] attrs = p.GetCustomAttributes(true);
                    var db = attrs.OfType<PXDBFieldAttribute>().FirstOrDefault();
                    list.Add(new PXColumn
                    {
                        Name = db?.BqlField?.Name ?? p.Name, Prop = p, Ext = owner == t ? null : owner, Attributes = attrs,
                        IsKey = db?.IsKey == true, IsIdentity = db is PXDBIdentityAttribute, Encrypted = db is PXRSACryptStringAttribute, Table = db?.BqlTable,
                    });
                }
            if (!list.Any(c => c.IsKey)) foreach (string k in PrimaryKeyFields(t)) list.Where(c => c.Ext == null && Same(c.Prop.Name, k)).ToList().ForEach(c => c.IsKey = true);
            return list;
        });

        static IEnumerable<string> PrimaryKeyFields(Type dac)
        {
            for (Type k = dac.GetNestedType("PK")?.BaseType; k != null; k = k.BaseType)
                if (k.IsGenericType && k.DeclaringType != null && k.DeclaringType.IsGenericType && k.DeclaringType.GetGenericTypeDefinition() == typeof(PX.Data.ReferentialIntegrity.Attributes.PrimaryKeyOf<>))
                    return k.GetGenericArguments().Skip(1).Select(f => f.Name);
            return Enumerable.Empty<string>();
        }

        public static bool Same(string a, string b) => string.Equals(a, b, StringComparison.OrdinalIgnoreCase);

        /// <summary>Finds a field of a row type by BQL field type (preferring the field's own extension) or by name.</summary>
        public static PXColumn Find(Type rowType, Type field, string name = null)
        {
            name = name ?? field.Name;
            return lookups.GetOrAdd(rowType.FullName + "|" + (field?.FullName ?? name), _ =>
            {
                var cols = Columns(rowType);
                Type owner = field?.DeclaringType;
                return cols.FirstOrDefault(c => owner != null && (c.Ext ?? c.Prop.DeclaringType) == owner && Same(c.Prop.Name, name))
                    ?? cols.FirstOrDefault(c => c.Ext == null && Same(c.Prop.Name, name))
                    ?? cols.FirstOrDefault(c => Same(c.Prop.Name, name))
                    ?? cols.FirstOrDefault(c => Same(c.Name, name));
            });
        }

        public static bool HasField(Type dac, string name) => Find(dac, null, name) != null;

        public static object Get(object row, Type field) => row == null ? null : Find(row.GetType(), field)?.Get(row);

        public static object Get(object row, string name) => row == null ? null : Find(row.GetType(), null, name)?.Get(row);

        public static void Set(object row, Type field, string name, object value)
        {
            var c = Find(row.GetType(), field, name ?? field.Name);
            if (c == null) throw new PXException("Field " + (name ?? field.Name) + " is not found in " + row.GetType().Name);
            c.Set(row, value);
        }

        /// <summary>The extension object of a row, created on first use (whatever the extension's IsActive).</summary>
        public static object Ext(object row, Type ext)
        {
            var map = exts.GetOrCreateValue(row);
            lock (map)
            {
                if (!map.TryGetValue(ext, out object e)) map[ext] = e = Activator.CreateInstance(ext);
                return e;
            }
        }

        public static object GetExtension(object row, Type ext)
        {
            if (row == null) return null;
            Type target = ExtTarget(ext);
            if (target == null || !target.IsInstanceOfType(row) || !IsActive(ext)) return null;
            return Ext(row, ext);
        }

        public static object New(Type t) => Activator.CreateInstance(t);

        public static object Clone(object row)
        {
            object copy = New(row.GetType());
            foreach (var c in Columns(row.GetType())) c.Set(copy, c.Get(row));
            return copy;
        }

        /// <summary>Copies field values by name; extension values only from extensions the source row has.</summary>
        public static void CopyValues(object from, object to)
        {
            var source = Columns(from.GetType());
            exts.TryGetValue(from, out var fromExts);
            foreach (var c in Columns(to.GetType()))
            {
                var src = source.FirstOrDefault(s => s.Ext == c.Ext && s.Prop.Name == c.Prop.Name)
                    ?? (c.Ext == null ? source.FirstOrDefault(s => s.Ext == null && Same(s.Prop.Name, c.Prop.Name)) : null);
                if (src != null && (src.Ext == null || fromExts != null && fromExts.ContainsKey(src.Ext))) c.Set(to, src.Get(from));
            }
        }

        public static object Convert(object value, Type type)
        {
            if (value == null) return null;
            Type t = Nullable.GetUnderlyingType(type) ?? type;
            if (t.IsInstanceOfType(value)) return value;
            if (t == typeof(Guid)) return Guid.Parse(value.ToString());
            if (t.IsEnum) return Enum.ToObject(t, value);
            return System.Convert.ChangeType(value, t);
        }
    }

    internal static class Reflect
    {
        /// <summary>Invokes a method and rethrows the exception the method threw (not the reflection wrapper).</summary>
        public static object Call(MethodBase m, object target, object[] args)
        {
            try { return m is ConstructorInfo c ? c.Invoke(args) : m.Invoke(target, args); }
            catch (TargetInvocationException e) when (e.InnerException != null)
            {
                ExceptionDispatchInfo.Capture(e.InnerException).Throw();
                throw;
            }
        }

        public static object New(Type t, params object[] args)
        {
            try { return Activator.CreateInstance(t, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null, args, null); }
            catch (TargetInvocationException e) when (e.InnerException != null)
            {
                ExceptionDispatchInfo.Capture(e.InnerException).Throw();
                throw;
            }
        }

        static readonly ConcurrentDictionary<Type, Func<Func<object[], object>, Delegate>> adapters = new ConcurrentDictionary<Type, Func<Func<object[], object>, Delegate>>();

        /// <summary>A delegate of the given type whose call is forwarded, with its arguments boxed, to a function.</summary>
        public static Delegate Delegate(Type delegateType, Func<object[], object> target)
        {
            var make = adapters.GetOrAdd(delegateType, dt =>
            {
                MethodInfo invoke = dt.GetMethod("Invoke");
                var f = Expression.Parameter(typeof(Func<object[], object>), "f");
                var ps = invoke.GetParameters().Select(p => Expression.Parameter(p.ParameterType, p.Name)).ToArray();
                Expression call = Expression.Invoke(f, Expression.NewArrayInit(typeof(object), ps.Select(p => Expression.Convert(p, typeof(object)))));
                Expression body = invoke.ReturnType == typeof(void) ? (Expression)Expression.Block(typeof(void), call) : Expression.Convert(call, invoke.ReturnType);
                var inner = Expression.Lambda(dt, body, ps);
                return Expression.Lambda<Func<Func<object[], object>, Delegate>>(Expression.Convert(inner, typeof(Delegate)), f).Compile();
            });
            return make(target);
        }

        /// <summary>A base-handler delegate (PXFieldDefaulting, ...) that runs the chain registered before a handler.</summary>
        public static Delegate Delegate(Type delegateType, Action<PXCache, EventArgs> chain)
            => Delegate(delegateType, a => { chain?.Invoke((PXCache)a[0], (EventArgs)a[1]); return null; });
    }
}
