/*
 * Connects a card processor to the platform's credit card processing. It publishes the settings
 * shown on the processing center form, tests stored credentials on demand, and creates one
 * processor object for each requested interface. Every processor except the webhook resolver
 * receives the setting values passed to CreateProcessor, so they all read the merchant, credential
 * and endpoint values declared in ExportSettings. TestCredentials builds its own helper from the
 * values it is given, so it does not depend on an earlier CreateProcessor call.
 */
using System.Collections.Generic;
using PX.CCProcessingBase.Interfaces.V2;
using PX.Data;
using PX.Objects.CA;
using PX.CCProcessingBase;
using PX.CCProcessingBase.Attributes;

namespace IxdeVo.CCProcessing.V2
{
    [PXDisplayTypeName("Fenrerix CardConnect Plug-in (IxdeVo)")]
    public class CardConnectProcessingPlugin : ICCProcessingPlugin
    {
        /// <summary>
        /// Set only by TestCredentials; holds the initialized helper whose cardCon runs the
        /// credential check.
        /// </summary>
        private StaticObjects IxdeVoObj;
        /// <summary>
        /// Holds the setting values from the most recent TestCredentials or CreateProcessor call;
        /// this class reads them only when TestCredentials builds the helper.
        /// </summary>
        private IEnumerable<SettingsValue> _Settings;
        public void TestCredentials(IEnumerable<SettingsValue> settingValues)
        {
            //Acumatica calls this method if a user clicked the Test Connections button on the Processing Centers (CA305000) form. This method tests the available services and throws an exception if a service returns an error.
            _Settings = settingValues;
            // The helper is rebuilt on each test from the values passed to this call, so the check
            // always uses the values supplied with this request.
            IxdeVoObj = StaticObjects.CardConnect_V2_Initialize(PXGraph.CreateInstance<CCProcessingCenterMaint>(), _Settings);

            if (!IxdeVoObj.cardCon.TestCreds())
            {
                // The detailed error text is traced only when the helper reports one; the
                // exception that follows carries a fixed message that points the user to the
                // trace.
                if (!string.IsNullOrWhiteSpace(IxdeVoObj.cardCon.Error))
                {
                    PXTrace.WriteError(IxdeVoObj.cardCon.Error);
                }
                throw new PXException(Messages.TestCredsFailed);
            }
            

        }

        /// <summary>
        /// Extracts a processing plugin settings 
        /// </summary>
        /// <returns></returns>
        public IEnumerable<SettingsDetail> ExportSettings()
        {
            // Each DetailID is the key that processors use to look up a value;
            // HostedPaymentFormProcessor reads "CardConURL" by this exact ID, so renaming an ID
            // breaks those lookups. Entries flagged IsEncryptionRequired are marked for encrypted
            // storage. The Verify default comes from false.ToString(), which is "False", so any
            // code that parses it must accept that casing.
            return new List<SettingsDetail>()
            {
                new SettingsDetail()
                {
                    DetailID = "MerchantId",
                    Descr = "Merchant Id",
                    DefaultValue = "",
                    IsEncryptionRequired = true,
                },
                new SettingsDetail()
                {
                    DetailID = "UserName",
                    Descr = "User Name",
                    DefaultValue = "",
                },
                new SettingsDetail()
                {
                    DetailID = "Password",
                    Descr = "Password",
                    DefaultValue = "",
                    IsEncryptionRequired = true,
                },
                new SettingsDetail()
                {
                    DetailID = "AuthKey",
                    Descr = "Authorization Key",
                    DefaultValue = "",
                    IsEncryptionRequired = true,
                },
                new SettingsDetail()
                {
                    DetailID = "BoltURL",
                    Descr = "URL for BOLT API",
                    DefaultValue = "https://bolt.cardpointe.com/api",
                },
                new SettingsDetail()
                {
                    DetailID = "CardConURL",
                    Descr = "URL for CardConnect API",
                    DefaultValue = "https://fts.cardconnect.com/cardconnect/rest",
                },
                new SettingsDetail()
                {
                    DetailID = "Verify",
                    Descr = "Verify Cards",
                    DefaultValue = false.ToString(),
                },
            };
        }
        /// <summary>
        /// Validates the parameter values during the configuration process performed on the Customer Payment Methods (AR303010) form.
        /// </summary>
        /// <param name="setting"></param>
        public string ValidateSettings(SettingsValue setting)
        {
            return "";
        }

        /// <summary>
        /// Instantiates processor of appropriate type
        /// </summary>
        /// <typeparam name="T">Generic parameter type of processor to instantiate</typeparam>
        /// <param name="settingValues">Settings describing gateway</param>
        /// <returns>Instantiated processor for activity, or <c>Null</c> of nothing found</returns>
        public T CreateProcessor<T>(IEnumerable<SettingsValue> settingValues) where T : class
        {
            _Settings = settingValues;
            // T is compared for exact type equality with each listed interface, so any interface
            // not listed here falls through to the null at the end.
            if (typeof(T) == typeof(ICCProfileProcessor))
            {
                return new ProfileProcessor(settingValues) as T;
            }
            else if (typeof(T) == typeof(ICCHostedFormProcessor))
            {
                return new HostedFormProcessor(settingValues) as T;
            }
            else if (typeof(T) == typeof(ICCTransactionProcessor))
            {
                return new DalreLia.CCProcessing.V2.TransactionProcessor(settingValues) as T;
            }
            else if (typeof(T) == typeof(ICCHostedPaymentFormProcessor))
            {
                return new HostedPaymentFormProcessor(settingValues) as T;
            }
            else if (typeof(T) == typeof(ICCHostedPaymentFormResponseParser))
            {
                return new HostedPaymentFormResponseParser(settingValues) as T;
            }
            else if (typeof(T) == typeof(ICCTransactionGetter))
            {
                return new TransactionGetter(settingValues) as T;
            }
            else if (typeof(T) == typeof(ICCProfileCreator))
            {
                return new ProfileCreator(settingValues) as T;
            }
            else if (typeof(T) == typeof(ICCWebhookResolver))
            {
                // The webhook resolver is the only processor built without the setting values.
                return new WebhookResolver() as T;
            }
            else if (typeof(T) == typeof(ICCTranStatusGetter))
            {
                return new TranStatusGetter(settingValues) as T;
            }
            // Returned for any requested type that matches none of the branches above.
            return null;
        }
    }
}
