using System;

namespace ElvaRia.Library.DownloadService.Ui.Logic
{
	/// <summary>
	/// Controller of the list of collection badges, registered by UiServiceProvider.
	/// </summary>
	public sealed class RecordItemCollectionIndicatorCollectionViewModelController : ServiceViewModelController
	{
		public RecordItemCollectionIndicatorCollectionViewModelController(IServiceProvider parentProvider)
			: base(parentProvider)
		{
		}
	}
}
