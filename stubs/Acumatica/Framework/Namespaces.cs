// Stand-in for the Acumatica host: PX.Common, PX.SM, PX.Web.UI and the namespaces 004 imports without using a type.
using System;
using System.Collections.Generic;
using PX.Data;

namespace PX.Common
{
    [AttributeUsage(AttributeTargets.Class)]
    public sealed class PXLocalizableAttribute : Attribute
    {
        public PXLocalizableAttribute() { }
        /// <summary>
        /// Both constructors drop their argument, while the host's attribute keeps the prefix and
        /// uses it in localizing the messages of the class it marks.
        /// </summary>
        public PXLocalizableAttribute(string prefix) { }
    }

    public interface IPrefetchable
    {
        void Prefetch();
    }

    public interface IPXCompanyDependent { }

    /// <summary>Per-request slots (here: per thread) and the session.</summary>
    public static class PXContext
    {
        [ThreadStatic] static Dictionary<string, object> slots;

        static Dictionary<string, object> Slots => slots ?? (slots = new Dictionary<string, object>());

        public static T GetSlot<T>() => GetSlot<T>(typeof(T).FullName);
        public static T GetSlot<T>(string key) => Slots.TryGetValue(key, out object v) && v is T t ? t : default(T);
        public static T SetSlot<T>(T value) => SetSlot(typeof(T).FullName, value);

        public static T SetSlot<T>(string key, T value)
        {
            Slots[key] = value;
            return value;
        }

        /// <summary>
        /// A single session object is shared by every thread and caller for the life of the
        /// process, unlike the host, where each user's web session has its own.
        /// </summary>
        public static PXSession Session { get; } = new PXSession();
    }

    public sealed class PXSession
    {
        readonly Dictionary<string, object> values = new Dictionary<string, object>();

        public object this[string key]
        {
            get { lock (values) return values.TryGetValue(key, out object v) ? v : null; }
            set { lock (values) values[key] = value; }
        }
    }
}

namespace PX.SM
{
    public class MyProfileMaint : PXGraph<MyProfileMaint> { }

    public class UsersInRoles : IBqlTable
    {
        [PXDBString(64, IsKey = true)]
        public virtual string Username { get; set; }
        public abstract class username : PX.Data.BQL.BqlString.Field<username> { }

        [PXDBString(64, IsKey = true)]
        public virtual string Rolename { get; set; }
        public abstract class rolename : PX.Data.BQL.BqlString.Field<rolename> { }
    }
}

namespace PX.Web.UI
{
    public static class Sprite
    {
        public static class Main
        {
            public const string AddNew = "main@AddNew";
        }
    }
}

namespace PX.TM { internal static class Placeholder { } }
namespace PX.CS { internal static class Placeholder { } }
namespace PX.CS.Contracts.Interfaces { internal static class Placeholder { } }
namespace PX.Security { internal static class Placeholder { } }
namespace PX.Data.SQLTree { internal static class Placeholder { } }
namespace PX.Data.EP { internal static class Placeholder { } }
namespace PX.Data.Update { internal static class Placeholder { } }
namespace PX.Data.WorkflowAPI { internal static class Placeholder { } }
namespace PX.Data.Search { internal static class Placeholder { } }
namespace PX.Data.Searches { internal static class Placeholder { } }
namespace PX.Api { internal static class Placeholder { } }
namespace PX.Api.Models { internal static class Placeholder { } }
namespace PX.Api.Soap.Screen { internal static class Placeholder { } }
namespace PX.API.ContractBased { internal static class Placeholder { } }
namespace PX.Drawing { internal static class Placeholder { } }
namespace PX.Processing { internal static class Placeholder { } }
namespace PX.SM.FileAndBlob.TempExport.Descriptor { internal static class Placeholder { } }
namespace PX.BarcodeProcessing { internal static class Placeholder { } }
