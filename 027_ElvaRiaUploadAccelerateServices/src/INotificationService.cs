/*
 * A WCF contract: clients register or unregister by Guid and receive NotificationInfo pushes
 * through the callback interface below.
 */
using System;
using System.ServiceModel;
using ElvaRia.Upload.Accelerate.DataContracts;

namespace ElvaRia.Upload.Accelerate.Services
{
    /// <summary>
    /// CallbackContract makes this a duplex contract, so the service can call NotifyClient back
    /// over each client's own channel.
    /// </summary>
    [ServiceContract(CallbackContract = typeof(INotificationServiceCallback))]
    public interface INotificationService
    {
        [OperationContract]
        Guid RegisterClient(Guid id);

        [OperationContract]
        void UnregisterClient(Guid id);
    }

    //No server side method        
    public interface INotificationServiceCallback
    {
        [OperationContract]
        void NotifyClient(NotificationInfo notification);
    }
}
