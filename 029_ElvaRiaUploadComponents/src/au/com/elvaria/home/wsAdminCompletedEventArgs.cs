using System;
using System.ComponentModel;
using System.Diagnostics;

namespace ElvaRia.Upload.Components.au.com.elvaria.home
{
    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class CommitAllPartialDataToCloudCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal CommitAllPartialDataToCloudCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class CommitPartialDataPutToAzureCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal CommitPartialDataPutToAzureCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class CompleteUploadCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal CompleteUploadCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class CopyContentContentCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal CopyContentContentCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public VideoLinkSummaryList Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (VideoLinkSummaryList)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class DecodeTicketCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal DecodeTicketCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public string Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (string)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class FullReSync_DeleteVideosPriorToDateCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal FullReSync_DeleteVideosPriorToDateCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class FullReSync_ForceOnlineFullReImportCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal FullReSync_ForceOnlineFullReImportCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class FullReSync_ForceOnlineFullReImportv2CompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal FullReSync_ForceOnlineFullReImportv2CompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class FullReSync_GetSendCategoryStructureUpdateCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal FullReSync_GetSendCategoryStructureUpdateCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class FullReSync_GetSendCategoryStructureUpdate_TestCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal FullReSync_GetSendCategoryStructureUpdate_TestCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class FullReSync_GetServerCurrentTimeCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal FullReSync_GetServerCurrentTimeCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public DateTime Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (DateTime)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class GenerateTicketCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal GenerateTicketCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public string Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (string)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class GetCustomerInfoCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal GetCustomerInfoCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public CustomerInfo Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (CustomerInfo)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class GetCustomerLicenceForCentralCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal GetCustomerLicenceForCentralCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public Licence Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (Licence)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class GetEmbeddedVideoLinkCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal GetEmbeddedVideoLinkCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public string Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (string)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class GetEmbeddedVideoLinkForLibraryCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal GetEmbeddedVideoLinkForLibraryCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public string Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (string)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class GetEmbeddedVideoLinkFromAzureCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal GetEmbeddedVideoLinkFromAzureCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public string Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (string)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class GetLinksForMasterContentCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal GetLinksForMasterContentCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public VideoLinkSummaryList Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (VideoLinkSummaryList)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class GetPagedVideoListCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal GetPagedVideoListCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public Videos Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (Videos)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class GetPartUploadInfoCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal GetPartUploadInfoCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public PutPartUploadResponse Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (PutPartUploadResponse)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class GetPartialDataPutInfoToAzureCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal GetPartialDataPutInfoToAzureCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public PutInfo Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (PutInfo)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class GetPartialDataUploadInfoCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal GetPartialDataUploadInfoCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public PutInfo Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (PutInfo)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class GetUsersForLibraryCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal GetUsersForLibraryCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public User[] Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (User[])results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class GetVideoLinkCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal GetVideoLinkCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public string Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (string)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class GetVideoLinkForLibraryCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal GetVideoLinkForLibraryCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public string Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (string)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class GetVideoLinkFromAzureCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal GetVideoLinkFromAzureCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public string Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (string)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class GetVideoLinkIdExistingForLibraryAzureCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal GetVideoLinkIdExistingForLibraryAzureCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public string Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (string)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class GetVideoLinkIdForLibraryCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal GetVideoLinkIdForLibraryCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public string Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (string)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class GetVideoLinkIdForLibraryAzureCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal GetVideoLinkIdForLibraryAzureCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public string Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (string)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class GetVideoLinkIdForPrimaryCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal GetVideoLinkIdForPrimaryCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public string Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (string)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class GetVideoListCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal GetVideoListCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public Videos Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (Videos)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class InitiateUploadCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal InitiateUploadCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public RequestPartUploadResponse Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (RequestPartUploadResponse)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class IsDataAvailableInAzureCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal IsDataAvailableInAzureCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class ManualOnlineUpdateCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal ManualOnlineUpdateCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public string Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (string)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SanityCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SanityCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public string Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (string)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SecuritySettingsForLibraryCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SecuritySettingsForLibraryCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SecuritySettingsForLibraryCacheCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SecuritySettingsForLibraryCacheCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SecuritySettingsForLibraryV2CompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SecuritySettingsForLibraryV2CompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SyncLybraryServerDbCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SyncLybraryServerDbCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SyncLybraryServerDbAddVideosCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SyncLybraryServerDbAddVideosCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SyncLybraryServerDbDeleteVideosCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SyncLybraryServerDbDeleteVideosCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SyncLybraryServerDbDeleteVideosByIdCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SyncLybraryServerDbDeleteVideosByIdCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SyncLybraryServerDbDeleteVideosById_TestCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SyncLybraryServerDbDeleteVideosById_TestCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SyncLybraryServerDbMovedVideosCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SyncLybraryServerDbMovedVideosCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SyncLybraryServerDbMovedVideos_testCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SyncLybraryServerDbMovedVideos_testCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SyncLybraryServerDbUpdateCategoriesCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SyncLybraryServerDbUpdateCategoriesCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SyncLybraryServerDbUpdateCategories_testCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SyncLybraryServerDbUpdateCategories_testCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SyncLybraryServerDb_TestUploadCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SyncLybraryServerDb_TestUploadCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SyncLybraryServerGetUploadedVideosCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SyncLybraryServerGetUploadedVideosCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public Videos Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (Videos)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SyncLybraryServerUploadChapterThumbnailCheckCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SyncLybraryServerUploadChapterThumbnailCheckCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SyncLybraryServerUploadCoverImageCheckCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SyncLybraryServerUploadCoverImageCheckCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SyncLybraryServerUploadCoverImageCheckV2CompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SyncLybraryServerUploadCoverImageCheckV2CompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SyncLybraryServerUploadRequestCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SyncLybraryServerUploadRequestCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public VideoChapter Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (VideoChapter)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SyncLybraryServerUploadRequestWithChapterCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SyncLybraryServerUploadRequestWithChapterCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public VideoChapter Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (VideoChapter)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SyncLybraryServerUploadResourceCheckCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SyncLybraryServerUploadResourceCheckCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SyncLybraryServerUploadSubtitleCheckCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SyncLybraryServerUploadSubtitleCheckCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SyncLybraryServerVideoUploadConfirmAzureCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SyncLybraryServerVideoUploadConfirmAzureCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SyncLybraryServerVideoUploadLocationCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SyncLybraryServerVideoUploadLocationCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public PutInfo Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (PutInfo)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SyncLybraryServerVideoUploadLocationAzureCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SyncLybraryServerVideoUploadLocationAzureCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public PutInfo Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (PutInfo)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class SyncLybraryServerVideoUploadLocationToAzureCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal SyncLybraryServerVideoUploadLocationToAzureCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public PutInfo Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (PutInfo)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class UpdateCustomerCreditsHoursForCentralCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal UpdateCustomerCreditsHoursForCentralCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class UpdateCustomerForCentralCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal UpdateCustomerForCentralCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class UpdateCustomerStorageHoursForCentralCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal UpdateCustomerStorageHoursForCentralCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class UploadUsersForLibraryCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal UploadUsersForLibraryCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public bool Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (bool)results[0];
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCode("System.Web.Services", "4.8.3761.0")]
    [DebuggerStepThrough]
    [DesignerCategory("code")]
    public partial class ValidateAccountForLibraryCompletedEventArgs : AsyncCompletedEventArgs
    {
        private readonly object[] results;

        internal ValidateAccountForLibraryCompletedEventArgs(object[] results, Exception exception, bool cancelled, object userState) : base(exception, cancelled, userState)
        {
            this.results = results;
        }

        public Settings Result
        {
            get
            {
                RaiseExceptionIfNecessary();
                return (Settings)results[0];
            }
        }
    }

}