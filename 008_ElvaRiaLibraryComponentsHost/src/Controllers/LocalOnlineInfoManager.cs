/*
 * Looks up two kinds of online information: a single sign-on URL for the current customer, and a
 * play URL for a tracking code. The SSO URL is fetched once from an IOnlineService and then
 * cached, with an access token so concurrent callers wait up to a minute instead of fetching
 * again. A play URL comes from the local IOnlineLinkManager store first, then from the online API
 * client, with any hit saved locally, and otherwise from OnlineLinkUtil. Both online paths need a
 * customer GUID, which is fetched through CvHomeUser and cached. Services resolve through a
 * ServiceContainer chained to the parent provider.
 */
using System;
using System.Linq;
using System.ServiceModel;
using System.ComponentModel.Design;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.Components.Host.Controllers {
  internal class LocalOnlineInfoManager : IDisposable, IServiceProvider, IOnlineInfoManager {
    /// <summary>
    /// Milliseconds GetSsoUrl waits for the access token before giving up and returning null.
    /// </summary>
    private const int RETRIEVE_TIME_OUT = 60000; // 1 minute

    private bool disposed;
    private ServiceContainer services;

    private int dataAccessToken;
    /// <summary>
    /// Set only once a non-null SsoUrl has been fetched, so a failed or skipped fetch is tried
    /// again on the next call.
    /// </summary>
    private bool ssoUrlRetrieved;
    private SsoUrl ssoUrl;

    /// <summary>
    /// Guid.Empty means not fetched yet or no customer info was returned; in both cases the next
    /// call looks it up again.
    /// </summary>
    private Guid _customerGuid = Guid.Empty;

    #region IDisposable Members
    public void Dispose() {
      this.Dispose(true);
      GC.SuppressFinalize(this);
    }

    protected virtual void Dispose(bool disposing) {
      if (!this.disposed) {

        try {
          this.services.Dispose();
        }
        catch {
        }

        this.disposed = true;
      }
    }
    #endregion

    #region IServiceProvider Members
    object IServiceProvider.GetService(Type serviceType) {
      if (this.services != null) {
        return this.services.GetService(serviceType);
      }

      return null;
    }
    #endregion

    #region IOnlineInfoManager
    SsoUrl IOnlineInfoManager.GetSsoUrl() {
      // Once a result is cached, it is returned without taking the token.
      if (ssoUrlRetrieved) {
        return this.ssoUrl;
      }

      // If the token is not obtained within the timeout, the caller gets null rather than an
      // exception.
      bool successful = ThreadSafeAccessor.AcquireAccess(ref this.dataAccessToken, LocalOnlineInfoManager.RETRIEVE_TIME_OUT);
      if (!successful) {
        return null;
      }

      try {
        // Checked again under the token because another caller may have fetched the URL while this
        // one waited.
        if (!ssoUrlRetrieved) {
          ssoUrl = this.GetSsoUrlFromOnlineService();
          ssoUrlRetrieved = ssoUrl != null;
        }

        return ssoUrl;
      }
      finally {
        ThreadSafeAccessor.ReturnAccess(ref this.dataAccessToken);
      }
    }

    OnlineUrl IOnlineInfoManager.GetOnlineUrl(string trackingCode) {
      string onlineUrl = null;
      string source = null;

      // from locally stored data
      ElvaRia.Library.Api.Client.OnlineLink onlineLink = null;
      onlineLink = this.GetOnlineLinkFromLocal(trackingCode);
      // A local entry counts only if its PlayLink is non-empty, and it is reported with Source
      // "Online", the same as a fresh fetch.
      if (onlineLink != null && !string.IsNullOrEmpty(onlineLink.PlayLink)) {
        onlineUrl = onlineLink.PlayLink;
        source = "Online";
        return new OnlineUrl {
          Source = source,
          Url = onlineUrl
        };
      }

      // from online service
      try {
        // Exceptions from the service are swallowed, so the method falls through to the default
        // link.
        onlineLink = this.GetOnlineLinkFromOnlineService(trackingCode);
      }
      catch {
      }
      if (onlineLink != null && !string.IsNullOrEmpty(onlineLink.PlayLink)) {
        // Stores the fetched link so later calls with the same tracking code are answered from the
        // local store.
        this.SaveOnlineLinkToLocal(trackingCode, onlineLink);
        onlineUrl = onlineLink.PlayLink;
        source = "Online";
        return new OnlineUrl {
          Source = source,
          Url = onlineUrl
        };
      }

      // Get from local
      onlineUrl = this.GetDefaultOnlineLink(trackingCode);
      // Source "Local" tells callers the URL was built without an online lookup.
      source = "Local";

      return new OnlineUrl {
        Source = source,
        Url = onlineUrl
      };
    }
    #endregion

    public LocalOnlineInfoManager(IServiceProvider parentProvider) {
      this.services = new ServiceContainer(parentProvider);

      this.ssoUrlRetrieved = false;
      this.ssoUrl = null;
      this.dataAccessToken = 0;
    }

    ~LocalOnlineInfoManager() {
      this.Dispose(false);
    }

    private Guid GetCustomerGuid() {
      if (_customerGuid != Guid.Empty) return _customerGuid;

      // Only a non-null CustomerInfo updates the cache; otherwise Guid.Empty is returned and
      // callers skip their online request.
      using (CvHomeUser cvUserClient = new CvHomeUser()) {
        ElvaRia.Upload.Components.au.com.elvaria.home.CustomerInfo info = cvUserClient.GetCustomerInfo();
        if (info != null) _customerGuid = info.CustomerGuid;
      }

      return _customerGuid;
    }

    private SsoUrl GetSsoUrlFromOnlineService() {
      ElvaRia.Library.Api.Client.IOnlineService cvHomeService = this.GetService<ElvaRia.Library.Api.Client.IOnlineService>();

      Guid customerGuid = GetCustomerGuid();
      // With no customer GUID nothing is requested, and the null result leaves GetSsoUrl free to
      // try again later.
      if (customerGuid == Guid.Empty) {
        return null;
      }
      string customerGuidString = customerGuid.ToString();

      ElvaRia.Library.Api.Client.SsoUrlDetails ssoUrlDetails = cvHomeService.GetSchoolSso(customerGuidString);

      // The reply always becomes a non-null SsoUrl, even when HasSsoUrl is false, so GetSsoUrl
      // caches an unavailable result as well.
      SsoUrl ssoUrl = new SsoUrl {
        Available = ssoUrlDetails.HasSsoUrl,
        Url = ssoUrlDetails.SsoUrl
      };

      return ssoUrl;
    }

    private ElvaRia.Library.Api.Client.OnlineLink GetOnlineLinkFromLocal(string trackingCode) {
      IOnlineLinkManager onlineLinkManager = this.GetService<IOnlineLinkManager>();
      ElvaRia.Library.Api.Client.OnlineLink onlineLink = onlineLinkManager.GetLink(trackingCode);

      return onlineLink;
    }

    private void SaveOnlineLinkToLocal(string trackingCode, ElvaRia.Library.Api.Client.OnlineLink onlineLink) {
      IOnlineLinkManager onlineLinkManager = this.GetService<IOnlineLinkManager>();
      onlineLinkManager.SetLink(trackingCode, onlineLink);
    }

    private ElvaRia.Library.Api.Client.OnlineLink GetOnlineLinkFromOnlineService(string trackingCode) {
      Guid customerGuid = GetCustomerGuid();
      // A null result here makes GetOnlineUrl fall back to the default link.
      if (customerGuid == Guid.Empty) {
        return null;
      }

      ElvaRia.Library.Api.Client.IOnlineApiClient onlineApiClient = this.GetService<ElvaRia.Library.Api.Client.IOnlineApiClient>();
      ElvaRia.Library.Api.Client.OnlineLink onlineLink = onlineApiClient.GetOnlineLinkByTrackingCode(customerGuid.ToString(), trackingCode);

      return onlineLink;
    }

    private string GetDefaultOnlineLink(string trackingCode) {
      string onlineLink = ElvaRia.OnlineLinkUtil.GetOnlineLink(trackingCode);

      return onlineLink;
    }
  }
}
