/*
 * Factory methods build a StaticObjects holder of gateway clients from processing-center settings.
 * CardConnect_V2_Initialize fills cardCon, and also bolt when an AuthKey is present.
 * FenrerixConnect_V2_Initialize fills fenrerixCon. Each method also finds the processing center
 * whose stored detail matches the same MerchantId or LocationID value. Both return null when the
 * settings are null or that key value is blank, and IsInitialized reports whether either client
 * was created.
 */
using System.Collections.Generic;
using System.Linq;
using PX.CCProcessingBase.Interfaces.V2;
using PX.Data;
using System;
using System.Text;
using IxdeVo.Wrappers.CardConnectApi.Bolt;
using IxdeVo.Wrappers.CardConnectApi.CardConnect;
using Fenrerix.Wrappers.MiteNo;
using PX.Objects.CA;

public class StaticObjects
{
	public Bolt bolt;
	public CardConnect cardCon;
	public Client fenrerixCon;
    public string ProcessingCenterID { get; set; }

	public static StaticObjects CardConnect_V2_Initialize(PXGraph graph, IEnumerable<SettingsValue> _settings)
	{
        if (_settings != null)
        {
		    var result = new StaticObjects();

        // First throws InvalidOperationException when no MerchantId entry exists; only a present
        // but blank value leads to the null return.
        SettingsValue merchantSetting = _settings.First(x => x.DetailID == "MerchantId");
        if (!string.IsNullOrWhiteSpace(merchantSetting?.Value))
        {
            // The query compares the value column with the Base64 of the setting's UTF-16 bytes.
            // For example, "AB" is bytes 41 00 42 00, which becomes "QQBCAA==". When no row
            // matches, ProcessingCenterID becomes "".
            result.ProcessingCenterID = PXSelectBase<CCProcessingCenterDetail, PXSelect<CCProcessingCenterDetail, Where<CCProcessingCenterDetail.detailID, Equal<Required<CCProcessingCenterDetail.detailID>>, And<CCProcessingCenterDetail.value, Equal<Required<CCProcessingCenterDetail.value>>>>>.Config>
                    .Select(graph, "MerchantId", Convert.ToBase64String(Encoding.Unicode.GetBytes(merchantSetting.Value)))
                        .RowCast<CCProcessingCenterDetail>()
                        .FirstOrDefault()?.ProcessingCenterID ?? "";

            // The CardConURL, UserName and Password entries must exist, because First throws if
            // any is missing.
            result.cardCon = new CardConnect(_settings.First(x => x.DetailID == "CardConURL").Value)
            {
                MerchantId = merchantSetting.Value,
                UserName = _settings.First(x => x.DetailID == "UserName").Value,
                Password = _settings.First(x => x.DetailID == "Password").Value
            };
			// Verify stays false when the option is absent or its text is not "true" or "false",
			// since TryParse sets the out value to false on failure.
			bool _verify = false;
			SettingsValue verifyOption = _settings.FirstOrDefault(x => x.DetailID == "Verify");
			if (verifyOption != null)
				bool.TryParse(verifyOption.Value, out _verify);
			result.cardCon.Verify = _verify;

            bool _bypass = false;
            SettingsValue bypassOption = _settings.FirstOrDefault(x => x.DetailID == "BYPASS");
            if (bypassOption != null)
                bool.TryParse(bypassOption.Value, out _bypass);
            result.cardCon.Bypass = _bypass;
            
			// BPSTATUS is copied as raw text, with no parsing; a missing option gives "".
			string _bypassAutoApproveStatusCode = "";
			SettingsValue bypassStatusOption = _settings.FirstOrDefault(x => x.DetailID == "BPSTATUS");
			if (bypassStatusOption != null)
				_bypassAutoApproveStatusCode = bypassStatusOption.Value;
			result.cardCon.BypassStatus = _bypassAutoApproveStatusCode;

			// The bolt client is created only for a non-blank AuthKey, and BoltURL must then
			// exist. UpdateDevices runs before the result is returned.
			if (!string.IsNullOrWhiteSpace(_settings.First(x => x.DetailID == "AuthKey").Value))
			{
            	result.bolt = new Bolt(_settings.First(x => x.DetailID == "BoltURL").Value)
            	{
            	    AuthKey = _settings.First(x => x.DetailID == "AuthKey").Value,
            	    MerchantId = merchantSetting.Value
            	};
            	result.bolt.UpdateDevices();
            }
            return result;
        }
        }
		// Reached when the settings are null or the MerchantId value is blank.
		return null;
	}

    public static StaticObjects FenrerixConnect_V2_Initialize(PXGraph graph, IEnumerable<SettingsValue> _settings)
    {
        if (_settings != null)
        {
		    var result = new StaticObjects();

		    // Unlike MerchantId above, a missing LocationID entry does not throw, because
		    // FirstOrDefault is used; it is handled the same as a blank value.
		    SettingsValue locationOption = _settings.FirstOrDefault(x => x.DetailID == "LocationID");
            if (!string.IsNullOrWhiteSpace(locationOption?.Value))
            {
		    result.ProcessingCenterID = PXSelectBase<CCProcessingCenterDetail, PXSelect<CCProcessingCenterDetail, Where<CCProcessingCenterDetail.detailID, Equal<Required<CCProcessingCenterDetail.detailID>>, And<CCProcessingCenterDetail.value, Equal<Required<CCProcessingCenterDetail.value>>>>>.Config>
                    .Select(graph, "LocationID", Convert.ToBase64String(Encoding.Unicode.GetBytes(locationOption.Value)))
                        .RowCast<CCProcessingCenterDetail>()
                        .FirstOrDefault()?.ProcessingCenterID ?? "";

                // Every other client field is optional, and a missing entry simply leaves that
                // property null.
                result.fenrerixCon = new Client()
                {
                    DeveloperID = _settings.FirstOrDefault(x => x.DetailID == "DevID")?.Value,
                    URL = _settings.FirstOrDefault(x => x.DetailID == "ApiUrl")?.Value,
                    LocationID = locationOption.Value,
                    UserID = _settings.FirstOrDefault(x => x.DetailID == "UserID")?.Value,
                    UserApiKey = _settings.FirstOrDefault(x => x.DetailID == "UserApiKey")?.Value,
                };
            return result;
        }
        }
		return null;
	}

	public bool IsInitialized()
	{
        // bolt is not checked, because it is only ever created alongside cardCon.
        return (cardCon != null
            || fenrerixCon != null);
    }
}
