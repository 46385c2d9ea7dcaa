/*
 * Single-step contract that updaters implement; ServiceUpdater calls Update on each child.
 */
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Service.Update
{
	interface IServiceUpdater
	{
		#region IServiceUpdater Members

		void Update();

		#endregion
	}
}
