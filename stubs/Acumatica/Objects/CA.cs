// Stand-in for the Acumatica host: cash management DACs (PX.Objects.CA): payment methods, cash accounts, processing centers.
using System;
using System.Collections.Generic;
using System.Linq;
using PX.CCProcessingBase.Interfaces.V2;
using PX.Data;
using PX.Data.BQL;
using PX.Data.ReferentialIntegrity.Attributes;
using PX.Objects.AR.CCPaymentProcessing;

namespace PX.Objects.CA
{
    public class PaymentMethod : IBqlTable
    {
        public class PK : PrimaryKeyOf<PaymentMethod>.By<paymentMethodID>
        {
            public static PaymentMethod Find(PXGraph graph, string paymentMethodID) => FindBy(graph, paymentMethodID);
        }

        [PXDBString(10, IsKey = true)]
        public virtual string PaymentMethodID { get; set; }
        public abstract class paymentMethodID : BqlString.Field<paymentMethodID> { }

        [PXDBString(255)]
        public virtual string Descr { get; set; }
        public abstract class descr : BqlString.Field<descr> { }

        // PaymentMethodType, e.g. "CCD" for cards.
        [PXDBString(3)]
        public virtual string PaymentType { get; set; }
        public abstract class paymentType : BqlString.Field<paymentType> { }

        [PXDBBool]
        [PXDefault(true)]
        public virtual bool? IsActive { get; set; }
        public abstract class isActive : BqlBool.Field<isActive> { }

        [PXDBBool]
        [PXDefault(true)]
        public virtual bool? UseForAR { get; set; }
        public abstract class useForAR : BqlBool.Field<useForAR> { }

        [PXDBBool]
        [PXDefault(false)]
        public virtual bool? ARIsOnePerCustomer { get; set; }
        public abstract class aRIsOnePerCustomer : BqlBool.Field<aRIsOnePerCustomer> { }

        [PXDBBool]
        [PXDefault(false)]
        public virtual bool? ARIsProcessingRequired { get; set; }
        public abstract class aRIsProcessingRequired : BqlBool.Field<aRIsProcessingRequired> { }

        [PXDBBool]
        [PXDefault(false)]
        public virtual bool? IsAccountNumberRequired { get; set; }
        public abstract class isAccountNumberRequired : BqlBool.Field<isAccountNumberRequired> { }
    }

    public static class PaymentMethodType
    {
        public const string CreditCard = "CCD";
    }

    public class PaymentMethodAccount : IBqlTable
    {
        [PXDBString(10, IsKey = true)]
        public virtual string PaymentMethodID { get; set; }
        public abstract class paymentMethodID : BqlString.Field<paymentMethodID> { }

        [PXDBInt(IsKey = true)]
        public virtual int? CashAccountID { get; set; }
        public abstract class cashAccountID : BqlInt.Field<cashAccountID> { }
    }

    public class CashAccount : IBqlTable
    {
        [PXDBIdentity(IsKey = true)]
        public virtual int? CashAccountID { get; set; }
        public abstract class cashAccountID : BqlInt.Field<cashAccountID> { }

        [PXDBInt]
        public virtual int? AccountID { get; set; }
        public abstract class accountID : BqlInt.Field<accountID> { }
    }

    // ProcessingTypeName holds the full type name of the plug-in class.
    public class CCProcessingCenter : IBqlTable
    {
        [PXDBString(10, IsKey = true)]
        public virtual string ProcessingCenterID { get; set; }
        public abstract class processingCenterID : BqlString.Field<processingCenterID> { }

        [PXDBString(255)]
        public virtual string Name { get; set; }
        public abstract class name : BqlString.Field<name> { }

        [PXDBString(255)]
        public virtual string ProcessingTypeName { get; set; }
        public abstract class processingTypeName : BqlString.Field<processingTypeName> { }

        [PXDBBool]
        [PXDefault(true)]
        public virtual bool? IsActive { get; set; }
        public abstract class isActive : BqlBool.Field<isActive> { }

        [PXDBBool]
        [PXDefault(false)]
        public virtual bool? AllowSaveProfile { get; set; }
        public abstract class allowSaveProfile : BqlBool.Field<allowSaveProfile> { }
    }

    // One plug-in setting of a processing center.
    public class CCProcessingCenterDetail : IBqlTable
    {
        [PXDBString(10, IsKey = true)]
        public virtual string ProcessingCenterID { get; set; }
        public abstract class processingCenterID : BqlString.Field<processingCenterID> { }

        [PXDBString(20, IsKey = true)]
        public virtual string DetailID { get; set; }
        public abstract class detailID : BqlString.Field<detailID> { }

        [PXRSACryptString(1024)]
        public virtual string Value { get; set; }
        public abstract class value : BqlString.Field<value> { }
    }

    public class CCProcessingCenterPmntMethod : IBqlTable
    {
        public class PK : PrimaryKeyOf<CCProcessingCenterPmntMethod>.By<processingCenterID, paymentMethodID>
        {
            public static CCProcessingCenterPmntMethod Find(PXGraph graph, string processingCenterID, string paymentMethodID)
                => FindBy(graph, processingCenterID, paymentMethodID);
        }

        [PXDBString(10, IsKey = true)]
        public virtual string ProcessingCenterID { get; set; }
        public abstract class processingCenterID : BqlString.Field<processingCenterID> { }

        [PXDBString(10, IsKey = true)]
        public virtual string PaymentMethodID { get; set; }
        public abstract class paymentMethodID : BqlString.Field<paymentMethodID> { }

        [PXDBBool]
        [PXDefault(true)]
        public virtual bool? IsActive { get; set; }
        public abstract class isActive : BqlBool.Field<isActive> { }

        [PXDBBool]
        [PXDefault(false)]
        public virtual bool? IsDefault { get; set; }
        public abstract class isDefault : BqlBool.Field<isDefault> { }
    }

    // Processing Centers: the plug-in named by ProcessingTypeName gives the center its settings.
    public class CCProcessingCenterMaint : PXGraph<CCProcessingCenterMaint, CCProcessingCenter>
    {
        public PXSelect<CCProcessingCenter> ProcessingCenter;

        public PXSelect<CCProcessingCenterDetail,
            Where<CCProcessingCenterDetail.processingCenterID, Equal<Current<CCProcessingCenter.processingCenterID>>>> Details;

        protected virtual void CCProcessingCenter_RowInserted(PXCache sender, PXRowInsertedEventArgs e)
            => AddSettings((CCProcessingCenter)e.Row);

        protected virtual void CCProcessingCenter_ProcessingTypeName_FieldUpdated(PXCache sender, PXFieldUpdatedEventArgs e)
            => AddSettings((CCProcessingCenter)e.Row);

        // A setting the plug-in rejects is not saved.
        protected virtual void CCProcessingCenterDetail_RowPersisting(PXCache sender, PXRowPersistingEventArgs e)
        {
            var detail = (CCProcessingCenterDetail)e.Row;
            CCProcessingCenter center = PXSelect<CCProcessingCenter, Where<CCProcessingCenter.processingCenterID, Equal<Required<CCProcessingCenter.processingCenterID>>>>
                .Select(this, detail.ProcessingCenterID);
            string error = CCProcessors.TryPlugin(center?.ProcessingTypeName)?.ValidateSettings(new SettingsValue { DetailID = detail.DetailID, Value = detail.Value });
            if (!string.IsNullOrEmpty(error))
                throw new PXException(error);
        }

        void AddSettings(CCProcessingCenter center)
        {
            ICCProcessingPlugin plugin = CCProcessors.TryPlugin(center?.ProcessingTypeName);
            if (plugin == null || string.IsNullOrEmpty(center.ProcessingCenterID))
                return;
            var known = new HashSet<string>(CCProcessors.Settings(this, center.ProcessingCenterID).Select(v => v.DetailID), StringComparer.OrdinalIgnoreCase);
            foreach (SettingsDetail setting in plugin.ExportSettings())
                if (!known.Contains(setting.DetailID))
                    Details.Insert(new CCProcessingCenterDetail { ProcessingCenterID = center.ProcessingCenterID, DetailID = setting.DetailID, Value = setting.DefaultValue });
        }
    }

    /// <summary>
    /// Only the header view is declared in this stub, whereas Acumatica's Payment Methods screen
    /// also carries views for the method's details, cash accounts and processing centers.
    /// </summary>
    public class PaymentMethodMaint : PXGraph<PaymentMethodMaint, PaymentMethod>
    {
        public PXSelect<PaymentMethod> PaymentMethod;
    }
}

namespace PX.Objects.CA.Mixins
{
    // The after-processing manager names the transaction type without importing the SDK namespace.
    public enum CCTranType
    {
        AuthorizeOnly,
        AuthorizeAndCapture,
        PriorAuthorizedCapture,
        CaptureOnly,
        Credit,
        Void,
        VoidOrCredit,
    }
}
