using System.Collections.Generic;
using System.Net;
using ElvaRia.Library.Api.Client.Models;

namespace ElvaRia.Library.Api.Client
{
    public interface IOnlineCommonService
    {
        IEnumerable<OnlineCommonTransaction> GetPurchaseTransactions(string customerId, string productName, long startTimeTick);

        bool DeleteTransactions(List<string> transactionIdList);

        bool NotifyPusher(List<string> transactionIdList, PushToAction actionType, bool sendEmail);

        bool LogInstall(SoftwareInstall installationInfo);

        bool IsConnectionError();

        List<OnlinePushToTransaction> GetPushToTransactions(string customerId, string productName, long startTimeTick);

        MasterObject<MasterVideo> GetMasterVideo(ulong masterId, string userName);

        MasterObject<MasterVideo> GetMasterLegacyExchangeVideo(int legacyExchangeId, string userName, string countryCode);

        List<Subtitle> GetSubtitles(ulong masterId, string userName);

        List<Resource> GetResources(ulong masterId, string userName);

        MasterObject<MasterVideo> GetMasterVideoByTrackingCode(string authToken, string trackingCode);

        HttpStatusCode AddNewExchangeVideo(string authToken, LSMasterVideo exchangeVideo);
    }
}
