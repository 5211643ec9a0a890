/*
 * Looks up a customer's saved, active payment method that already holds a given card token, so
 * that an existing profile can be reused. Only processing centers whose ProcessingTypeName
 * contains "CardConnect" are searched, and only for accounts whose UsrDoNotStoreCreditCard flag is
 * not set. A TOKEN detail lookup finds the newest matching payment-method instance. A CCPID detail
 * check then rejects instances whose stored value ends with "~". Every path that is filtered out
 * returns null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using PX.Data;
using PX.Objects.AR;
using DalreLia.DACExt.IxdeVoFeatures;
using PX.Objects.CR;
using DalreLia.DACExt.IxdeVoDoNotStoreCard;
using System.Text;

namespace DalreLia.OtherClasses
{
    public static class VCPCustomerFunctions
    {
        /// <summary>
        /// The token is the raw token text, while the other arguments narrow the match to one
        /// account, processing center and payment method.
        /// </summary>
        public static CustomerPaymentMethod FindToken(String token, string processingCenterID, string PaymentMethodID, int? bAccountId)
        {
            // The new graph serves only as the context for the record lookups below. Nothing in
            // this method inserts or saves through it.
            PXGraph newGraph = PXGraph.CreateInstance<CustomerPaymentMethodMaint>();
            var processingCenter = VCPCCProcessingCenter.PK.Find(newGraph, processingCenterID);

            // The Contains test is case-sensitive, so a type name that spells the word differently
            // falls through to the null return.
            var isCCPConnectAccount = processingCenter.ProcessingTypeName.Contains("CardConnect");

            if(isCCPConnectAccount)
            {
                var baccountRes = BAccount.PK.Find(newGraph, bAccountId.GetValueOrDefault());
                VCPBAccountDNSCExt baccountext = baccountRes?.GetExtension<VCPBAccountDNSCExt>();

                // A missing account or extension counts as not flagged, so the search goes ahead.
                var customerDNS = baccountext?.UsrDoNotStoreCreditCard ?? false;
                if (!customerDNS)
                {
                    string tokenDetailID = "TOKEN";
                    // The join ties each detail row to its payment-method instance. Only active
                    // instances with an expiration date are searched. They must belong to the same
                    // account, processing center and payment method, and ordering newest first
                    // makes the newest match the one taken.
                    PXSelectJoin<CustomerPaymentMethodDetail,
                    InnerJoin<CustomerPaymentMethod,
                    On<CustomerPaymentMethod.paymentMethodID, Equal<CustomerPaymentMethodDetail.paymentMethodID>,
                        And<CustomerPaymentMethod.pMInstanceID, Equal<CustomerPaymentMethodDetail.pMInstanceID>>>>,
                    Where<CustomerPaymentMethodDetail.detailID, Equal<Required<CustomerPaymentMethodDetail.detailID>>,
                    And<CustomerPaymentMethod.bAccountID, Equal<Required<CustomerPaymentMethod.bAccountID>>,
                        And<CustomerPaymentMethodDetail.value, Equal<Required<CustomerPaymentMethodDetail.value>>,
                        And<CustomerPaymentMethod.cCProcessingCenterID, Equal<Required<CustomerPaymentMethod.cCProcessingCenterID>>,
                        And<CustomerPaymentMethod.expirationDate, IsNotNull,
                            And<CustomerPaymentMethod.isActive, Equal<True>,
                            And<CustomerPaymentMethodDetail.paymentMethodID, Equal<Required<CustomerPaymentMethodDetail.paymentMethodID>>>>>>>>>, OrderBy<Desc<CustomerPaymentMethod.createdDateTime>>> tokenDetailSelect =
                            new PXSelectJoin<CustomerPaymentMethodDetail,
                                InnerJoin<CustomerPaymentMethod,
                                    On<CustomerPaymentMethod.paymentMethodID, Equal<CustomerPaymentMethodDetail.paymentMethodID>,
                                        And<CustomerPaymentMethod.pMInstanceID, Equal<CustomerPaymentMethodDetail.pMInstanceID>>>>,
                                Where<CustomerPaymentMethodDetail.detailID, Equal<Required<CustomerPaymentMethodDetail.detailID>>,
                                    And<CustomerPaymentMethod.bAccountID, Equal<Required<CustomerPaymentMethod.bAccountID>>,
                                        And<CustomerPaymentMethodDetail.value, Equal<Required<CustomerPaymentMethodDetail.value>>,
                                        And<CustomerPaymentMethod.cCProcessingCenterID, Equal<Required<CustomerPaymentMethod.cCProcessingCenterID>>,
                                        And<CustomerPaymentMethod.expirationDate, IsNotNull,
                                            And<CustomerPaymentMethod.isActive, Equal<True>,
                                            And<CustomerPaymentMethodDetail.paymentMethodID, Equal<Required<CustomerPaymentMethodDetail.paymentMethodID>>>>>>>>>, OrderBy<Desc<CustomerPaymentMethod.createdDateTime>>>(newGraph);
                    // Detail values are compared in their stored form, which is the Base64 text of
                    // the token's UTF-16 bytes. For example, the token "AB" gives the bytes 41 00
                    // 42 00 and the text "QQBCAA==". The cast keeps only the first row of the
                    // result, which is the newest match.
                    CustomerPaymentMethodDetail tokenFound = (CustomerPaymentMethodDetail)tokenDetailSelect.Select(tokenDetailID, bAccountId, 
                                                                                                                Convert.ToBase64String(Encoding.Unicode.GetBytes(token)), 
                                                                                                                processingCenterID, 
                                                                                                                PaymentMethodID);
                    if (tokenFound != null)
                    {
                        PXSelectJoin<CustomerPaymentMethodDetail,
                        InnerJoin<CustomerPaymentMethod,
                        On<CustomerPaymentMethod.paymentMethodID, Equal<CustomerPaymentMethodDetail.paymentMethodID>,
                            And<CustomerPaymentMethod.pMInstanceID, Equal<CustomerPaymentMethodDetail.pMInstanceID>>>>,
                        Where<CustomerPaymentMethodDetail.detailID, Equal<Required<CustomerPaymentMethodDetail.detailID>>,
                        And<CustomerPaymentMethod.bAccountID, Equal<Required<CustomerPaymentMethod.bAccountID>>,
                            And<CustomerPaymentMethodDetail.pMInstanceID, Equal<Required<CustomerPaymentMethodDetail.pMInstanceID>>,
                            And<CustomerPaymentMethodDetail.paymentMethodID, Equal<Required<CustomerPaymentMethodDetail.paymentMethodID>>>>>>, OrderBy<Desc<CustomerPaymentMethod.createdDateTime>>> profileDetailSelect =
                                new PXSelectJoin<CustomerPaymentMethodDetail,
                                    InnerJoin<CustomerPaymentMethod,
                                        On<CustomerPaymentMethod.paymentMethodID, Equal<CustomerPaymentMethodDetail.paymentMethodID>,
                                            And<CustomerPaymentMethod.pMInstanceID, Equal<CustomerPaymentMethodDetail.pMInstanceID>>>>,
                                    Where<CustomerPaymentMethodDetail.detailID, Equal<Required<CustomerPaymentMethodDetail.detailID>>,
                                        And<CustomerPaymentMethod.bAccountID, Equal<Required<CustomerPaymentMethod.bAccountID>>,
                                            And<CustomerPaymentMethodDetail.pMInstanceID, Equal<Required<CustomerPaymentMethodDetail.pMInstanceID>>,
                                            And<CustomerPaymentMethodDetail.paymentMethodID, Equal<Required<CustomerPaymentMethodDetail.paymentMethodID>>>>>>, OrderBy<Desc<CustomerPaymentMethod.createdDateTime>>>(newGraph);
                        // This reads the CCPID detail of the same instance found by the token
                        // lookup, so both details describe one saved method.
                        CustomerPaymentMethodDetail cardNumberTokenFound = (CustomerPaymentMethodDetail)profileDetailSelect.Select("CCPID", bAccountId, tokenFound.PMInstanceID, PaymentMethodID);
                        // If no CCPID detail exists or its value is null, the expression falls
                        // back to false, so the instance is still accepted. Only a value ending in
                        // "~" is rejected.
                        var isAnActiveCollectedCorrectly = !(cardNumberTokenFound?.Value?.EndsWith("~") ?? false);
                        if (isAnActiveCollectedCorrectly)
                        {
                            PXSelect<CustomerPaymentMethod, Where<CustomerPaymentMethod.paymentMethodID, Equal<Required<CustomerPaymentMethod.paymentMethodID>>,
                                    And<CustomerPaymentMethod.pMInstanceID, Equal<Required<CustomerPaymentMethod.pMInstanceID>>>>, OrderBy<Desc<CustomerPaymentMethod.createdDateTime>>>
                                    cardSelect = new PXSelect<CustomerPaymentMethod, Where<CustomerPaymentMethod.paymentMethodID, Equal<Required<CustomerPaymentMethod.paymentMethodID>>,
                                    And<CustomerPaymentMethod.pMInstanceID, Equal<Required<CustomerPaymentMethod.pMInstanceID>>>>, OrderBy<Desc<CustomerPaymentMethod.createdDateTime>>>(newGraph);
                            // The instance is re-read by its payment method ID and PMInstanceID,
                            // so the caller gets the CustomerPaymentMethod record rather than the
                            // detail row.
                            return (CustomerPaymentMethod)cardSelect.Select(tokenFound.PaymentMethodID, tokenFound.PMInstanceID);
                        }
                    }
                }
            }
            // This is reached when the processing center is not a CardConnect type, when the
            // customer is flagged, when no token detail matches, or when the CCPID value ends in
            // "~".
            return null;
        }
    }
}
