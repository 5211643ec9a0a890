// Stand-in for the Acumatica host: trace, long operations, feature access, connection scope and exceptions.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;

namespace PX.Data
{
    public class PXException : Exception
    {
        public PXException(string message) : base(message) { }
    }

    /// <summary>Thrown when a field's value is rejected.</summary>
    public class PXSetPropertyException : PXException
    {
        public PXSetPropertyException(string format, params object[] args) : base(string.Format(format, args)) { }
    }

    /// <summary>Thrown to open another graph's screen; carries the graph.</summary>
    public class PXPopupRedirectException : PXException
    {
        public PXPopupRedirectException(PXGraph graph, string message, bool newWindow) : base(message) { Graph = graph; }
        public PXGraph Graph { get; }
    }

    public class PXActionDisabledException : PXException
    {
        public PXActionDisabledException(string message) : base(message) { }
    }

    /// <summary>Request trace; written to System.Diagnostics.Trace.</summary>
    public static class PXTrace
    {
        public static void WriteInformation(string message) => Trace.WriteLine(message, "Information");
        public static void WriteInformation(string format, params object[] args) => WriteInformation(string.Format(format, args));
        public static void WriteError(string message) => Trace.WriteLine(message, "Error");
        public static void WriteError(Exception e) => WriteError(e?.ToString());
    }

    public delegate void PXToggleAsyncDelegate();

    /// <summary>Long operations run at once, on the calling thread; an exception is traced and rethrown by WaitCompletion.</summary>
    public static class PXLongOperation
    {
        static readonly Dictionary<object, Exception> failed = new Dictionary<object, Exception>();

        public static void StartOperation(PXGraph graph, PXToggleAsyncDelegate method)
        {
            try { method(); }
            catch (Exception e)
            {
                PXTrace.WriteError(e);
                lock (failed) failed[graph] = e;
            }
        }

        public static void WaitCompletion(PXGraph graph)
        {
            Exception e;
            lock (failed)
                if (failed.TryGetValue(graph, out e)) failed.Remove(graph);
            if (e != null) System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(e).Throw();
        }
    }

    public static class PXAccess
    {
        /// <summary>A feature is installed when its switch is on in the stored features row.</summary>
        public static bool FeatureInstalled<Feature>() where Feature : IBqlField
        {
            var rec = PXStore.Records(Rows.DacOf(typeof(Feature))).FirstOrDefault();
            object v = null;
            if (rec != null) rec.Values.TryGetValue(Rows.Find(Rows.DacOf(typeof(Feature)), typeof(Feature))?.Name ?? typeof(Feature).Name, out v);
            return v is bool b && b;
        }
    }

    public sealed class PXConnectionScope : IDisposable
    {
        public void Dispose() { }
    }
}
