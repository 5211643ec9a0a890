/*
 * Adds card-gateway handling to customer payment method maintenance for processing centers whose
 * type name contains CardConnect or IxdeVo. While editing, a CustomerCCPID with no usable gateway
 * profile is replaced by a newly created profile, and a JSON card payload typed into the TOKEN
 * detail is registered and stored as "profile~acctid" in TOKEN and CCPID. When the row persists,
 * the TOKEN detail is refreshed from the gateway using the acctid held in CCPID. After the save,
 * the new PMInstanceID is copied onto the invoice or sales order the method was created from. A
 * nested extension sets a context flag before the hosted-form actions run.
 */
using PX.Common;
using PX.Data;
using PX.Objects.AR;
using PX.Objects.CA;
using PX.Objects.CR;
using static PX.Objects.AR.CustomerPaymentMethodMaint;
using System;
using System.Collections;
using System.Linq;
using Newtonsoft.Json;
using DalreLia.DACExt.IxdeVoFeatures;
using IxdeVo.Wrappers.CardConnectApi.CardConnect;
using System.Collections.Generic;

namespace DalreLia.GraphExt.VelocITFeatures
{
    public class VCPCustomerPaymentMethodMaintExt : PXGraphExtension<CustomerPaymentMethodMaint>
    {
        public delegate void PersistDelegate();

        /// <summary>
        /// Each handler rebuilds this from the processing center's settings before using it, so no
        /// handler depends on a value left by another.
        /// </summary>
        private StaticObjects VelocITObj;

        #region License
        public static bool IsActive()
        {
            try
            {
                return Licensing.LicenseActive<DACExt.VCPFeatureSetExtensions.usrIxdeVoFeatures>();
            }
            catch
            {
                return false;
            }
        }
        #endregion

        #region Event Handlers

        [PXOverride]
        public void Persist(PersistDelegate baseMethod)
        {
            // The base save runs first so the payment method row, with its PMInstanceID, exists
            // before it is written onto another document.
            baseMethod?.Invoke();
            CustomerPaymentMethod row = Base.CustomerPaymentMethod.Current;
            if(row != null)
            {
                CCProcessingCenter proc = VCPCCProcessingCenter.PK.Find(Base, row.CCProcessingCenterID);
                // The match is a case-sensitive substring test on the processing type name.
                if (proc?.ProcessingTypeName?.Contains("IxdeVo") == true)
                {
                    VCPCustomerPaymentMethodExt pm = PXCache<CustomerPaymentMethod>.GetExtension<VCPCustomerPaymentMethodExt>(row);
                    if(!string.IsNullOrWhiteSpace(pm?.UsrCreatedOnDocType) && !string.IsNullOrWhiteSpace(pm?.UsrCreatedOnDocNumber))
                    {
                        // Invoice doc types are three characters long (for example "INV"), so they
                        // update ARInvoice; a type of two characters or fewer (for example "SO")
                        // is treated as a sales order type.
                        if(pm.UsrCreatedOnDocType.Length > 2)
                        {
                            // This writes straight to the database, outside the graph caches. The
                            // ISNULL restriction limits it to a document that has no card yet, so
                            // an existing PMInstanceID is never overwritten; if nothing matches,
                            // no row changes.
                            PXDatabase.Update<ARInvoice>(
                                new PXDataFieldAssign<ARInvoice.pMInstanceID>(row.PMInstanceID),
                                new PXDataFieldRestrict<ARInvoice.docType>(pm.UsrCreatedOnDocType),
                                new PXDataFieldRestrict<ARInvoice.refNbr>(pm.UsrCreatedOnDocNumber),
                                new PXDataFieldRestrict<ARInvoice.pMInstanceID>(PXDbType.Int, 4, null, PXComp.ISNULL));
                        }
                        else
                        {
                            PXDatabase.Update<PX.Objects.SO.SOOrder>(
                                new PXDataFieldAssign<PX.Objects.SO.SOOrder.pMInstanceID>(row.PMInstanceID),
                                new PXDataFieldRestrict<PX.Objects.SO.SOOrder.orderType>(pm.UsrCreatedOnDocType),
                                new PXDataFieldRestrict<PX.Objects.SO.SOOrder.orderNbr>(pm.UsrCreatedOnDocNumber),
                                new PXDataFieldRestrict<PX.Objects.SO.SOOrder.pMInstanceID>(PXDbType.Int, 4, null, PXComp.ISNULL));
                        }
                    }
                }
            }
        }
        #endregion

        #region Events
        protected void CustomerPaymentMethod_RowPersisting(PXCache sender, PXRowPersistingEventArgs e)
        {
            CustomerPaymentMethod row = (CustomerPaymentMethod)e.Row;
            // It runs only while the graph has a current payment method, since the details read
            // below belong to it.
            if (row != null && Base.CurrentCPM.Current != null)
            {
                PaymentMethod pMethod = VCPPaymentMethod.PK.Find(Base, row.PaymentMethodID);
                CCProcessingCenter proc = VCPCCProcessingCenter.PK.Find(Base, row.CCProcessingCenterID);
                // Only payment type "CCD" on a CardConnect center is refreshed.
                if(pMethod?.PaymentType == "CCD" && proc?.ProcessingTypeName?.Contains("CardConnect") == true)
                {
                    VelocITObj = StaticObjects.CardConnect_V2_Initialize(Base, VCPCCProcessingCenter.SettingsValues(Base, row.CCProcessingCenterID));
                    // CCPID holds "profile~acctid", so the part after the last '~' is the account
                    // id; for example, "P1~2" gives "2". A value without '~' is passed whole, and
                    // a missing detail passes null.
                    string ExistingValue = Base.Details.Select().RowCast<CustomerPaymentMethodDetail>().Where(d => d.DetailID == "CCPID")?.FirstOrDefault()?.Value;
                    // The TOKEN row is taken from the cache's held rows rather than by a fresh
                    // select, so an edit made earlier in the same save is the one that gets
                    // updated.
                    CustomerPaymentMethodDetail cpmDetail = Base.Details.Cache.Cached.RowCast<CustomerPaymentMethodDetail>().Where(d => d.DetailID == "TOKEN")?.FirstOrDefault();
                    // If the client is not created, res stays null and the token is left
                    // unchanged.
                    ProfileGetResponse res = VelocITObj.cardCon?.ProfileGet(row.CustomerCCPID, ExistingValue?.Split('~').Last());
                    if (!string.IsNullOrEmpty(res?.token))
                    {
                        try
                        {
                            if (cpmDetail != null)
                            {
                                cpmDetail.Value = res.token;
                                Base.Details.Update(cpmDetail);
                            }
                        }
                        catch { }
                    }
                }
            }
        }

        protected void CustomerPaymentMethod_CustomerCCPID_FieldVerifying(PXCache sender, PXFieldVerifyingEventArgs e)
        {
            CustomerPaymentMethod row = (CustomerPaymentMethod)e.Row;
            // It needs both a processing center and a non-blank entered id; otherwise the entered
            // value is kept unchanged.
            if (row != null && !string.IsNullOrWhiteSpace(row.CCProcessingCenterID) && !string.IsNullOrWhiteSpace((string)e.NewValue))
            {
                CCProcessingCenter proc = VCPCCProcessingCenter.PK.Find(Base, row.CCProcessingCenterID);
                if (proc?.ProcessingTypeName?.Contains("CardConnect") == true)
                {
                    VelocITObj = StaticObjects.CardConnect_V2_Initialize(Base, VCPCCProcessingCenter.SettingsValues(Base, row.CCProcessingCenterID));
                    ProfileGetAllResponse res = VelocITObj.cardCon.ProfileGetAll((string)e.NewValue);
                    // An entered profile id that the gateway does not know, or whose first profile
                    // has no acctid, is treated as needing a new profile.
                    if (res == null || res.Count == 0 || string.IsNullOrWhiteSpace(res.First().acctid))
                    {
                        // If the business account is not found, the entered id is kept as typed.
                        BAccount account = BAccount.PK.Find(Base, row.BAccountID);
                        if(account != null)
                        {
                            Contact contact = Contact.PK.Find(Base, account.DefContactID);
                            // A missing default contact sends null name and email.
                            Dictionary<string, string> fields = new Dictionary<string, string>(){ {"name", contact?.DisplayName}, { "Email", contact?.EMail } };
                            int? prefix = VCPCustomerPaymentMethodExt.ProfileCount(Base, account.BAccountID, row.CCProcessingCenterID);
                            // The entered id is replaced by the new profile id, or by null if the
                            // gateway returns no profile.
                            e.NewValue = VelocITObj.cardCon.Profile("", "", fields, prefix)?.profileid;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// When a CardConnect TOKEN detail is entered as a JSON card payload, it is registered with
        /// the gateway and the stored value is rewritten as "CustomerCCPID~acctid"; a payload
        /// that the gateway does not store is refused with the gateway's message.
        /// </summary>
        protected void CustomerPaymentMethodDetail_Value_FieldUpdating(PXCache sender, PXFieldUpdatingEventArgs e, PXFieldUpdating baseMethod)
        {
            CustomerPaymentMethodDetail row = (CustomerPaymentMethodDetail)e.Row;
            CustomerPaymentMethod cpmRow = Base.CurrentCPM.Current;
            CCProcessingCenter proc = VCPCCProcessingCenter.PK.Find(Base, cpmRow?.CCProcessingCenterID);
            // The detail ID is compared case-insensitively, so "token" also matches.
            if ((proc?.ProcessingTypeName?.Contains("CardConnect") == true) && (e.NewValue != null) && row.DetailID.ToUpper().Equals("TOKEN"))
            {
                try
                {
                    CardData cd = Newtonsoft.Json.JsonConvert.DeserializeObject<CardData>(e.NewValue.ToString());
                    // This default client is used only if no CardConURL detail is found. A
                    // CardConURL detail replaces the client, so credentials set from details read
                    // before it are not kept.
                    CardConnect client = new CardConnect();

                    // The credentials come from the detail rows of the current method's processing
                    // center.
                    foreach (CCProcessingCenterDetail detail in PXSelect<PX.Objects.CA.CCProcessingCenterDetail, PX.Data.Where<PX.Objects.CA.CCProcessingCenterDetail.processingCenterID,
                        Equal<Required<CCProcessingCenter.processingCenterID>>>>.Select(Base, Base.CurrentCPM.Current.CCProcessingCenterID))
                    {
                        switch (detail.DetailID)
                        {
                            case "CardConURL": //CardConUrl
                                client = new CardConnect(detail.Value);
                                break;
                            case "MerchantId": //MertchantId
                                client.MerchantId = detail.Value;
                                break;
                            case "UserName": //UserName
                                client.UserName = detail.Value;
                                break;
                            case "Password": //Password
                                client.Password = detail.Value;
                                break;
                            default:
                                break;

                        }
                    }

                    // Only the token and expiry from the payload are sent to the gateway.
                    Dictionary<string, string> fields = new Dictionary<string, string>();
                    fields.Add("account", cd.token);
                    fields.Add("expiry", cd.expDate);

                    // Passing the existing CustomerCCPID adds the card to that profile.
                    ProfileResponse profileInfo = client.Profile(cpmRow.CustomerCCPID, "", fields);
                    if (string.IsNullOrEmpty(profileInfo?.acctid))
                        throw new PXException(profileInfo?.resptext ?? Descriptor.VCMessages.NoResponse);
                    // For example, profile "P1" with acctid "2" stores "P1~2". The persisting
                    // handler splits on '~' to get "2".
                    e.NewValue = cpmRow.CustomerCCPID + "~" + profileInfo.acctid;
                    // The persisting handler reads it from the CCPID detail.
                    CustomerPaymentMethodDetail ccpid = Base.Details.Select().RowCast<CustomerPaymentMethodDetail>().FirstOrDefault(d => d.DetailID == "CCPID");
                    if (ccpid != null) { ccpid.Value = (string)e.NewValue; Base.Details.Update(ccpid); }
                }
                catch (JsonException) { } // not a card payload: a token is kept as it is
            }
        }
        #endregion
        #region Auxiliary Classes
        /// <summary>
        /// Newtonsoft fills these properties from the matching JSON keys of the payload typed into
        /// TOKEN.
        /// </summary>
        private class CardData
        {
            public string token { get; set; }
            public string expDate { get; set; }
            public string CVV { get; set; }
        }

        /// <summary>
        /// Works on the hosted payment-profile form actions and uses the same license check as the
        /// outer extension.
        /// </summary>
        public class VCPPaymentProfileHostedFormExt : PXGraphExtension<PaymentProfileHostedForm, CustomerPaymentMethodMaint>
        {
            public delegate IEnumerable ActionDelegate(PXAdapter adapter);

            #region License
            public static bool IsActive()
            {
                try
                {
                    return Licensing.LicenseActive<DACExt.VCPFeatureSetExtensions.usrIxdeVoFeatures>();
                }
                catch
                {
                    return false;
                }
            }

            #endregion

            #region Event Handlers

            [PXOverride]
            public virtual IEnumerable CreateCCPaymentMethodHF(PXAdapter adapter, ActionDelegate baseMethod)
            {
                // Current is assumed to be non-null here.
                PaymentMethod paymentMethod = VCPPaymentMethod.PK.Find(Base, Base.CustomerPaymentMethod.Current.PaymentMethodID);
                bool isACH = false;
                if (paymentMethod != null)
                {
                    VCPPaymentMethod payMethExt = PXCache<PaymentMethod>.GetExtension<VCPPaymentMethod>(paymentMethod);
                    // isACH becomes true only for a "CCD" payment type whose UsrVCPIsACH is true;
                    // every other case leaves it false.
                    if (paymentMethod.PaymentType == "CCD")
                        isACH = payMethExt.UsrVCPIsACH == true;
                }

                // The flag is placed in the request context before the base action runs, so code
                // reached from that action can read it. Because this method is an iterator,
                // nothing here runs until the caller enumerates the result.
                PXContext.SetSlot<bool>("VCPPaymentMethodID", isACH);
                baseMethod(adapter);
                yield return adapter;
            }

            [PXOverride]
            public virtual IEnumerable ManageCCPaymentMethodHF(PXAdapter adapter, ActionDelegate baseMethod)
            {
                // This is the same ACH decision as in CreateCCPaymentMethodHF, applied to managing
                // an existing profile.
                PaymentMethod paymentMethod = VCPPaymentMethod.PK.Find(Base, Base.CustomerPaymentMethod.Current.PaymentMethodID);
                bool isACH = false;
                if (paymentMethod != null)
                {
                    VCPPaymentMethod payMethExt = PXCache<PaymentMethod>.GetExtension<VCPPaymentMethod>(paymentMethod);
                    if (paymentMethod.PaymentType == "CCD")
                        isACH = payMethExt.UsrVCPIsACH == true;
                }

                PXContext.SetSlot<bool>("VCPPaymentMethodID", isACH);
                baseMethod(adapter);
                yield return adapter;
            }
            #endregion
        }
        #endregion
    }
}
