/*
 * Reports whether the FeaturesSet column named by T is on. A missing row, a null value or any
 * database error all count as off, and errors are written to the trace.
 */
using PX.CS;
using PX.Data;
using PX.Objects.CS;
using PX.Security;

namespace DalreLia
{
    public class Licensing
    {
        public static bool LicenseActive<T>() where T : IBqlField
        {
            bool toReturn = false;
            try
            {
                using (PXDataRecord row = PXDatabase.SelectSingle<FeaturesSet>(
                     new PXDataField<T>()))
                {
                    toReturn = row?.GetBoolean(0) ?? false;
                }
            }
            catch (System.Exception ex)
            {
                PXTrace.WriteError(ex);
                toReturn = false;
            }

            return toReturn;
        }
    }
}
