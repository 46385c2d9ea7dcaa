namespace ElvaRia.Library.Api.Client
{
    /// <summary>
    /// Action reported to the online service with a push-to notification; NotifyPusher sends it
    /// as its integer value (NotificationData.Status).
    /// </summary>
    public enum PushToAction
    {
        Import = 1,
        DownloadSucceed = 2,
        Delete = 3,
        Deleted = 4,
        DeleteState = 5,
        Exclude = 6,
        CancelPublish = 7,
        PublishMetaData = 8,
        RemoveOrDeleteCourt = 9,
        Id = 10
    }
}
