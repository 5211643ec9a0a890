/*
 * Replaces the post-processing manager used after card transactions on AR payments when the
 * usrIxdeVoSavedCardDesc license check passes.
 */
using PX.Objects.AR.GraphExtensions;
using PX.Data;
using PX.Objects.Extensions.PaymentTransaction;
using PX.Objects.AR;
using static PX.Objects.AR.ARPaymentEntry;
using DalreLia.OtherClasses;

namespace DalreLia.GraphExt.VelocITSavedCardDesc
{
    public class VCPARPaymentTransactionExt : PXGraphExtension<ARPaymentEntryPaymentTransaction, ARPaymentEntry>
    {
        public delegate AfterProcessingManager GetAfterProcessingManagerDelegate();

        #region License
        public static bool IsActive()
        {
            try
            {
                return Licensing.LicenseActive<DACExt.VCPFeatureSetExtensions.usrIxdeVoSavedCardDesc>();
            }
            catch
            {
                return false;
            }
        }
        #endregion

        #region Event Handlers
        [PXOverride]
        public AfterProcessingManager GetAfterProcessingManager(GetAfterProcessingManagerDelegate baseMethod)
        {
            // The base override still runs, but its manager is discarded. Every call returns a new
            // VCPARPaymentAfterProcessingManager that releases the document, syncs context and
            // carries over the void-for-reauthorization flag from the payment transaction
            // extension.
            baseMethod?.Invoke();
            return new VCPARPaymentAfterProcessingManager
            {
                ReleaseDoc = true,
                RaisedVoidForReAuthorization = Base1.RaisedVoidForReAuthorization,
                NeedSyncContext = true
            };
        }
        #endregion
    }
}
