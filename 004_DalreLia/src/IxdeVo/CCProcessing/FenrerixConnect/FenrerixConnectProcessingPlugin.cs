/*
 * Registers a card-processing plug-in with the platform. It publishes the settings a user fills
 * in, checks those settings by asking the remote service for location info, and hands out a
 * processor object for each interface the platform requests. Settings reach TestCredentials and
 * CreateProcessor from the platform; both store them in _Settings, and CreateProcessor passes them
 * to every processor it builds except the webhook resolver. A failed credential test writes the
 * connection's last error code and message to the trace when either is present, then throws a
 * localized PXException.
 */
using System.Collections.Generic;
using PX.CCProcessingBase;
using PX.CCProcessingBase.Interfaces.V2;
using PX.CCProcessingBase.Common;
using PX.CCProcessingBase.Protobuf;
using PX.CCProcessingBase.Protobuf.Settings;
using PX.Objects.CA;
using PX.Data;
using PX.CCProcessingBase.Interfaces;
using PX.CCProcessingBase.Protobuf.LegacyData;
using PX.Data.Search;
using PX.Objects.AR;
using PX.Objects.CR;
using PX.CCProcessingBase.Attributes;

namespace IxdeVo.CCProcessing.FenrerixConnect
{
    [PXDisplayTypeName("FenrerixConnect Plug-in (IxdeVo)")]
    public class FenrerixConnectProcessingPlugin : ICCProcessingPlugin
    {
		/// <summary>
		/// Overwritten by each call to TestCredentials or CreateProcessor.
		/// </summary>
		private IEnumerable<SettingsValue> _Settings;

		public void TestCredentials(IEnumerable<SettingsValue> settingValues)
		{
			_Settings = settingValues;
			var ixdevo = StaticObjects.FenrerixConnect_V2_Initialize(PXGraph.CreateInstance<CCProcessingCenterMaint>(), _Settings);
			// A null at any step of the chain and an empty location list both give a count of 0,
			// so both count as a failed test.
			if ((ixdevo?.fenrerixCon?.GetLocationInfo()?.locationinfos?.Count ?? 0) == 0)
			{
				// Chooses the trace text: a null connection object gets a generic message, while a
				// connection with an error code or message has those traced as "code:message".
				if (ixdevo == null)
					PXTrace.WriteError("Unable to create connection. Please check parameters.");
				else if (!string.IsNullOrWhiteSpace(ixdevo?.fenrerixCon?.LastErrorCode) || !string.IsNullOrWhiteSpace(ixdevo?.fenrerixCon?.LastErrorMessage))
					PXTrace.WriteError($"{ixdevo.fenrerixCon.LastErrorCode}:{ixdevo.fenrerixCon.LastErrorMessage}");
				throw new PXException(Messages.TestCredsFailed);
			}
		}

		/// <summary>
		/// The DetailID strings are the keys other classes look up with FirstOrDefault;
		/// HostedPaymentFormProcessor reads ApiUrl, LocationID, DevID, UserID and UserApiKey, so
		/// renaming one here breaks those lookups. Only UserApiKey is flagged for encrypted
		/// storage.
		/// </summary>
		public IEnumerable<SettingsDetail> ExportSettings()
        {
			return new List<SettingsDetail>()
			{
				new SettingsDetail()
				{
					DetailID = "ApiUrl",
					Descr = "Fenrerix API Url",
					DefaultValue = "https://api.payaconnect.com"
				},
				new SettingsDetail()
				{
					DetailID = "LocationID",
					Descr = "Location ID",
					DefaultValue = ""
				},
				new SettingsDetail()
				{
					DetailID = "DevID",
					Descr = "Developer ID",
					DefaultValue = "YOUR_DEVELOPER_ID",
				},
				new SettingsDetail()
				{
					DetailID = "UserID",
					Descr = "User ID",
					DefaultValue = "",
				},
				new SettingsDetail()
				{
					DetailID = "UserApiKey",
					Descr = "User Api Key",
					DefaultValue = "",
					IsEncryptionRequired = true
				}
			};
        }

        public string ValidateSettings(SettingsValue setting)
        {
			return "";
        }

		/// <summary>
		/// Returns an implementation of the requested type
		/// </summary>
		public T CreateProcessor<T>(IEnumerable<SettingsValue> settingValues)
							where T : class
		{
			_Settings = settingValues;
			// Each check compares the exact requested type, so a type not listed below falls
			// through to the null return at the end.
			if (typeof(T) == typeof(ICCProfileProcessor))
			{
				return new ProfileProcessor(settingValues) as T;
			}
			if (typeof(T) == typeof(PX.CCProcessingBase.Interfaces.V2.ICCHostedFormProcessor))
			{
				return new HostedFormProcessor(settingValues) as T;
			}
			if (typeof(T) == typeof(ICCTransactionProcessor))
			{
				return new TransactionProcessor(settingValues) as T;
			}
			if (typeof(T) == typeof(ICCHostedPaymentFormProcessor))
			{
				return new HostedPaymentFormProcessor(settingValues) as T;
			}
			if (typeof(T) == typeof(ICCHostedPaymentFormResponseParser))
			{
				return new HostedPaymentFormResponseParser(settingValues) as T;
			}
			if (typeof(T) == typeof(PX.CCProcessingBase.Interfaces.V2.ICCTransactionGetter))
			{
				return new TransactionGetter(settingValues) as T;
			}
			if (typeof(T) == typeof(ICCProfileCreator))
			{
				return new ProfileCreator(settingValues) as T;
			}
			if (typeof(T) == typeof(ICCWebhookResolver))
			{
				return new WebhookResolver() as T;
			}
			if (typeof(T) == typeof(ICCTranStatusGetter))
			{
				return new TranStatusGetter(settingValues) as T;
			}
			return null;
		}
    }
}
