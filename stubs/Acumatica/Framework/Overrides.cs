// Stand-in for the Acumatica host: graph extension discovery and [PXOverride] dispatch through generated subclasses.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Reflection.Emit;

namespace PX.Data
{
    /// <summary>
    /// A graph (or base extension) whose virtual methods are overridden by [PXOverride] methods is created as a generated
    /// subclass; each overridden method calls the extensions' overrides, last extension first, each receiving the previous
    /// implementation as its delegate, down to the original method.
    /// </summary>
    internal static class PXOverrides
    {
        const BindingFlags Members = BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic;
        static readonly ModuleBuilder module = AssemblyBuilder.DefineDynamicAssembly(new AssemblyName("PX.Proxies"), AssemblyBuilderAccess.Run).DefineDynamicModule("PX.Proxies");
        static readonly Dictionary<string, Type> proxies = new Dictionary<string, Type>();
        static readonly Dictionary<Type, Type> originals = new Dictionary<Type, Type>();
        static readonly List<MethodInfo> tokens = new List<MethodInfo>();

        public static Type Unproxy(Type t)
        {
            lock (proxies) return originals.TryGetValue(t, out Type o) ? o : t;
        }

        static Type[] ExtensionArgs(Type t)
        {
            for (Type b = t.BaseType; b != null; b = b.BaseType)
                if (b.IsGenericType && (b.GetGenericTypeDefinition() == typeof(PXGraphExtension<>) || b.GetGenericTypeDefinition() == typeof(PXGraphExtension<,>)))
                    return b.GetGenericArguments();
            return null;
        }

        /// <summary>Active extensions of a graph type, base extensions before the extensions built on them.</summary>
        public static List<Type> ExtensionsFor(Type graphType)
        {
            var candidates = Rows.AllTypes.Where(t => t.IsClass && !t.IsAbstract && !t.ContainsGenericParameters && typeof(PXGraphExtension).IsAssignableFrom(t)
                && ExtensionArgs(t)?.Last().IsAssignableFrom(graphType) == true).OrderBy(t => t.FullName).ToList();
            var result = new List<Type>();
            for (bool added = true; added;)
            {
                added = false;
                foreach (Type t in candidates.Except(result).ToList())
                {
                    var deps = ExtensionArgs(t).Reverse().Skip(1);
                    if (deps.All(d => result.Any(d.IsAssignableFrom)) && Rows.IsActive(t))
                    {
                        result.Add(t);
                        added = true;
                    }
                }
            }
            return result;
        }

        /// <summary>The virtual method an override replaces: same name, its parameters without the trailing base delegate.</summary>
        public static MethodInfo TargetOf(MethodInfo m, Type graphType, Type extType)
        {
            var ps = m.GetParameters().Select(p => p.ParameterType).ToList();
            if (ps.Count > 0 && typeof(Delegate).IsAssignableFrom(ps.Last())) ps.RemoveAt(ps.Count - 1);
            var owners = new List<Type>();
            for (var pending = new Queue<Type>(new[] { extType }); pending.Count > 0;)
                foreach (Type d in ExtensionArgs(pending.Dequeue()).Reverse().Skip(1)) { owners.Add(d); pending.Enqueue(d); }
            owners.Add(graphType);
            foreach (Type owner in owners)
            {
                MethodInfo t = owner.GetMethod(m.Name, Members, null, ps.ToArray(), null);
                if (t != null && t.IsVirtual && !t.IsFinal && (t.IsPublic || t.IsFamily || t.IsFamilyOrAssembly) && !t.IsGenericMethod
                    && !t.GetParameters().Any(p => p.ParameterType.IsByRef)) return t.GetBaseDefinition();
            }
            return null;
        }

        public static List<MethodInfo> Targets(Type graphType, List<Type> extensions)
            => extensions.SelectMany(e => e.GetMethods(Members | BindingFlags.DeclaredOnly).Where(m => m.IsDefined(typeof(PXOverrideAttribute), true))
                .Select(m => TargetOf(m, graphType, e))).Where(t => t != null).Distinct().ToList();

        /// <summary>The type to instantiate: the type itself, or a subclass that routes the targeted methods through the overrides.</summary>
        public static Type Proxy(Type baseType, IEnumerable<MethodInfo> targets)
        {
            var list = targets.ToList();
            if (list.Count == 0 || baseType.IsSealed) return baseType;
            lock (proxies)
            {
                var ids = list.Select(t => { int i = tokens.IndexOf(t); if (i < 0) { tokens.Add(t); i = tokens.Count - 1; } return i; }).OrderBy(i => i).ToList();
                string key = baseType.AssemblyQualifiedName + ":" + string.Join(",", ids);
                if (!proxies.TryGetValue(key, out Type proxy)) proxies[key] = proxy = Emit(baseType, ids);
                return proxy;
            }
        }

        static Type Emit(Type baseType, List<int> ids)
        {
            var tb = module.DefineType("PXProxy" + proxies.Count + "." + baseType.Name, TypeAttributes.Public | TypeAttributes.Class, baseType);
            var hub = tb.DefineField("Hub", typeof(Func<object, int, object[], object>), FieldAttributes.Public | FieldAttributes.Static);
            var ctor = tb.DefineConstructor(MethodAttributes.Public, CallingConventions.Standard, Type.EmptyTypes).GetILGenerator();
            ctor.Emit(OpCodes.Ldarg_0);
            ctor.Emit(OpCodes.Call, baseType.GetConstructor(Members, null, Type.EmptyTypes, null));
            ctor.Emit(OpCodes.Ret);
            foreach (int id in ids)
            {
                MethodInfo target = tokens[id];
                Type[] pt = target.GetParameters().Select(p => p.ParameterType).ToArray();
                MethodInfo impl = baseType.GetMethod(target.Name, Members, null, pt, null);

                var baseCall = tb.DefineMethod("Base" + id, MethodAttributes.Public | MethodAttributes.HideBySig, impl.ReturnType, pt).GetILGenerator();
                for (int i = 0; i <= pt.Length; i++) baseCall.Emit(OpCodes.Ldarg, i);
                baseCall.Emit(OpCodes.Call, impl);
                baseCall.Emit(OpCodes.Ret);

                var access = impl.IsPublic ? MethodAttributes.Public : MethodAttributes.Family;
                var om = tb.DefineMethod(impl.Name, access | MethodAttributes.Virtual | MethodAttributes.HideBySig, impl.ReturnType, pt);
                var il = om.GetILGenerator();
                il.Emit(OpCodes.Ldsfld, hub);
                il.Emit(OpCodes.Ldarg_0);
                il.Emit(OpCodes.Ldc_I4, id);
                il.Emit(OpCodes.Ldc_I4, pt.Length);
                il.Emit(OpCodes.Newarr, typeof(object));
                for (int i = 0; i < pt.Length; i++)
                {
                    il.Emit(OpCodes.Dup);
                    il.Emit(OpCodes.Ldc_I4, i);
                    il.Emit(OpCodes.Ldarg, i + 1);
                    if (pt[i].IsValueType) il.Emit(OpCodes.Box, pt[i]);
                    il.Emit(OpCodes.Stelem_Ref);
                }
                il.Emit(OpCodes.Callvirt, typeof(Func<object, int, object[], object>).GetMethod("Invoke"));
                if (impl.ReturnType == typeof(void)) il.Emit(OpCodes.Pop);
                else il.Emit(OpCodes.Unbox_Any, impl.ReturnType);
                il.Emit(OpCodes.Ret);
                tb.DefineMethodOverride(om, impl);
            }
            Type proxy = tb.CreateType();
            proxy.GetField("Hub").SetValue(null, (Func<object, int, object[], object>)Dispatch);
            originals[proxy] = baseType;
            return proxy;
        }

        static object Dispatch(object self, int id, object[] args)
        {
            MethodInfo target, baseCall;
            lock (proxies) target = tokens[id];
            baseCall = self.GetType().GetMethod("Base" + id);
            Func<object[], object> call = a => Reflect.Call(baseCall, self, a);
            PXGraph graph = self as PXGraph ?? (self as PXGraphExtension)?.Graph;
            if (graph != null && graph.Overrides.TryGetValue(target, out var chain))
                foreach (var link in chain)
                {
                    var previous = call;
                    MethodInfo m = link.Value;
                    var ps = m.GetParameters();
                    if (ps.Length > args.Length) call = a => Reflect.Call(m, link.Key, a.Concat(new object[] { Reflect.Delegate(ps.Last().ParameterType, previous) }).ToArray());
                    else call = a => { previous(a); return Reflect.Call(m, link.Key, a); };
                }
            return call(args);
        }
    }
}
