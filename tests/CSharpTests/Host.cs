using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using DalreLia.DACExt;
using PX.CCProcessingBase.Interfaces.V2;
using PX.Data;
using PX.Objects.CA;
using PX.Objects.CS;
using Xunit;

// The host's rows live in one in-memory store per process, as in one company's database.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace CSharpTests
{
    /// <summary>
    /// Does what a user does on the host's screens before a job runs: switches features on the
    /// features screen and sets up processing centers that point at the gateway replacement.
    /// </summary>
    static class Host
    {
        public const string CardConnectPlugin = "IxdeVo.CCProcessing.V2.CardConnectProcessingPlugin";
        public const string FenrerixPlugin = "IxdeVo.CCProcessing.FenrerixConnect.FenrerixConnectProcessingPlugin";

        static Host() { ServicePointManager.DefaultConnectionLimit = 1000; }

        public static string Gateway => Gateways.Server.Shared;

        public static void Features(bool features = true, bool cardPresent = false, bool doNotStoreCard = false, bool savedCardDesc = false)
        {
            var graph = PXGraph.CreateInstance<VCPFeaturesMaint>();
            FeaturesSet row = graph.Features.Select();
            row = row == null ? graph.Features.Insert(new FeaturesSet()) : graph.Features.Current = row;
            var ext = row.GetExtension<VCPFeatureSetExtensions>();
            ext.UsrIxdeVoFeatures = features;
            ext.UsrIxdeVoCP = cardPresent;
            ext.UsrIxdeVoDoNotStoreCard = doNotStoreCard;
            ext.UsrIxdeVoSavedCardDesc = savedCardDesc;
            graph.Features.Update(row);
            graph.Actions.PressSave();
        }

        /// <summary>A CardConnect center of the replacement's merchant; extra settings (e.g. BYPASS) are added as detail rows.</summary>
        public static string CardConnectCenter(string id, string password = "testpass", params (string DetailID, string Value)[] extra)
            => Center(id, CardConnectPlugin, new[] { ("MerchantId", "800000000001"), ("UserName", "testuser"), ("Password", password),
                ("AuthKey", "bolt-key-1"), ("BoltURL", Gateway + "/bolt/api"), ("CardConURL", Gateway + "/cardconnect/rest") }.Concat(extra));

        public static string FenrerixCenter(string id, string apiKey = "api-key-1", string location = "loc-1")
            => Center(id, FenrerixPlugin, new[] { ("ApiUrl", Gateway + "/fenrerix/api"), ("LocationID", location), ("DevID", "dev-1"),
                ("UserID", "user-1"), ("UserApiKey", apiKey) });

        static string Center(string id, string typeName, IEnumerable<(string DetailID, string Value)> settings)
        {
            var graph = PXGraph.CreateInstance<CCProcessingCenterMaint>();
            graph.ProcessingCenter.Current = graph.ProcessingCenter.Insert(new CCProcessingCenter { ProcessingCenterID = id, ProcessingTypeName = typeName, IsActive = true });
            foreach (var (detailID, value) in settings)
            {
                CCProcessingCenterDetail detail = graph.Details.Select().RowCast<CCProcessingCenterDetail>().FirstOrDefault(d => d.DetailID == detailID)
                    ?? graph.Details.Insert(new CCProcessingCenterDetail { ProcessingCenterID = id, DetailID = detailID });
                detail.Value = value;
                graph.Details.Update(detail);
            }
            graph.Actions.PressSave();
            return id;
        }

        /// <summary>The center's settings as the host hands them to the plug-in.</summary>
        public static List<SettingsValue> Settings(string centerId)
            => PXSelect<CCProcessingCenterDetail, Where<CCProcessingCenterDetail.processingCenterID, Equal<Required<CCProcessingCenterDetail.processingCenterID>>>>
                .Select(PXGraph.CreateInstance<CCProcessingCenterMaint>(), centerId).RowCast<CCProcessingCenterDetail>()
                .Select(d => new SettingsValue { DetailID = d.DetailID, Value = d.Value }).ToList();

        /// <summary>The plug-in named by the center's type, as the host creates it.</summary>
        public static ICCProcessingPlugin Plugin(string centerId)
        {
            CCProcessingCenter center = PXSelect<CCProcessingCenter, Where<CCProcessingCenter.processingCenterID, Equal<Required<CCProcessingCenter.processingCenterID>>>>
                .Select(PXGraph.CreateInstance<CCProcessingCenterMaint>(), centerId);
            return (ICCProcessingPlugin)Activator.CreateInstance(typeof(DalreLia.Licensing).Assembly.GetType(center.ProcessingTypeName));
        }

        public static T Processor<T>(string centerId) where T : class => Plugin(centerId).CreateProcessor<T>(Settings(centerId));
    }
}
