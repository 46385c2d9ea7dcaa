/*
 * Builds the display model for one record. It asks the record manager for full details and pairs
 * them with the shared progress object from the progress controller. It then turns the details
 * into a titled item with requester, product name and request count. Both services are found
 * through the service chain. Any failure is written to the log writer and yields null instead of
 * throwing, so callers must check the result.
 */
using System;
using System.ComponentModel.Design;
using System.Linq;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.DownloadService.Client.Controllers
{
	internal class RecordItemModelController : IDisposable, IServiceProvider
	{
		private bool disposed;
		private ServiceContainer services;

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		protected virtual void Dispose(bool disposing)
		{
			if (!disposed)
			{
				try { services.Dispose(); }
				catch { }

				disposed = true;
			}
		}

		object IServiceProvider.GetService(Type serviceType)
		{
			if (services != null) return services.GetService(serviceType);
			return null;
		}

		public RecordItemModelController(IServiceProvider parentProvider)
		{
			// Services not registered here fall through to the parent provider, which is where the
			// record manager, progress controller and writer are looked up.
			services = new ServiceContainer(parentProvider);
		}

		~RecordItemModelController()
		{
			Dispose(false);
		}

		public RecordItem CreateNewRecordItem(RecordContent record)
		{
			RecordItem result = null;

			try
			{
				var recordManager = this.GetService<IRecordManager>();
				var recordProgressManager = this.GetService<RecordItemProgressModelController>();

				var recordDetail = recordManager.GetRecordDetails(record);
				var progress = recordProgressManager.GetRecordItemProgress(recordDetail);
				
				// A series name prefixes the title in brackets; for example, series "Math" and
				// title "Unit 1" give "[Math] Unit 1". Without a series name the plain title is
				// used.
				string productTitle = "";
				if (String.IsNullOrEmpty(recordDetail.SeriesName))
				{
					productTitle = recordDetail.Title;
				}
				else
				{
					productTitle = String.Format("[{0}] {1}", recordDetail.SeriesName, recordDetail.Title);
				}

				Person requester = recordDetail.Requester;
				// This changes the requester object held by the fetched details, so the email also
				// shows as the display name wherever that object is used later.
				if (String.IsNullOrEmpty(requester.DisplayName))
				{
					requester.DisplayName = requester.Email;
				}

				result = new RecordItem
				{
					CoverImageUri = recordDetail.CoverImageUri,
					Description = recordDetail.Description,
					RemoteId = recordDetail.RemoteId,
					SeriesName = recordDetail.SeriesName,
					Title = productTitle,
					RecordContent = recordDetail,
					RecordProcessProgress = progress,
					Requester = requester,
					ProductName = GetProductName(record.ProductType),
					RequesterMessage = recordDetail.Message,
					TotalRequest = recordDetail.Transactions.Count,
					CreationTime = DateTime.Now
				};
			}
			catch (Exception ex)
			{
				this.GetService<IWriter>().Write(
					ex,
					"Fail to get the video details.",
					"{9E781C4B-5159-45C7-B2FB-B3132C286A55}");
			}

			return result;
		}

		private string GetProductName(int productType)
		{
			var result = "Unknown";

			// Values outside the three mapped product types keep "Unknown".
			switch ((ProductTypes)productType)
			{
				case ProductTypes.CurriculumLibrary:
					result = "Curriculum Library Updates";
					break;
				case ProductTypes.Exchange:
					result = "ElvaRia Exchange";
					break;
				case ProductTypes.Workspace:
					result = "Workspace";
					break;
			}

			return result;
		}
	}
}
