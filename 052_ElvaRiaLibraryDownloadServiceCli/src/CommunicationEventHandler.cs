/*
 * Declares the delegate signature for handlers that receive communication event arguments.
 */
using System.ServiceModel;
using ElvaRia.Library.DownloadService.Client.General;

namespace ElvaRia.Library.DownloadService.Client
{
	public delegate void CommunicationEventHandler(object sender, CommunicationEventArgs args);
}
