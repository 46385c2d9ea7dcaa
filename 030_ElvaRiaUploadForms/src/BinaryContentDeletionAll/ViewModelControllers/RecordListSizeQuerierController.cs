/*
 * Keeps a running record count and approximate total size for each of four record-list kinds, and
 * reports them through the QueryCompleted event. Each public call first captures the current
 * totals for its list kind into a query state and stamps it with a new id. A full query then walks
 * the category tree, while add and remove adjust the totals by one record. A call whose id has
 * been overtaken by a newer call for the same kind stops without raising the event. Totals are
 * changed under a lock on the trackings dictionary, and errors go to the displayer service.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Linq;
using System.Threading;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ModelControllers;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModelControllers
{
	class RecordListSizeQuerierController : IDisposable, IServiceProvider, IRecordListSizeQuerier
	{
		/// <summary>
		/// Per-call state; result and args.Result are the same object, so filling result also fills
		/// what event handlers receive.
		/// </summary>
		private class QueryState
		{
			/// <summary>
			/// Taken from Interlocked.Increment at creation; once the tracking's currentId passes
			/// it, this call counts as superseded.
			/// </summary>
			public int queryId;
			public Tracking tracking;
			public RecordListSizeQuerierParameter para;
			public RecordListSizeQuerierResult result;
			public RecordListSizeQuerierEventArgs args;
		}

		/// <summary>
		/// Running totals for one list kind, shared by every call for that kind.
		/// </summary>
		private class Tracking
		{
			/// <summary>
			/// Last id handed out; it only grows, and comparing against it is how older calls
			/// detect that they are stale.
			/// </summary>
			public int currentId;
			public int totalNumber;
			public long approximateSize;
			public double approximateSizeInUnit;
			public string approximateUnitName;
			/// <summary>
			/// Records already counted in the totals; add and remove consult it so one record is
			/// not counted twice or removed when absent.
			/// </summary>
			public List<LibraryRecordModel> libraryRecordModels;

			public Tracking()
			{
				this.libraryRecordModels = new List<LibraryRecordModel>();
			}
		}

		/// <summary>
		///     This boolean will be set to true when the class is disposed.
		/// </summary>
		private bool disposed;

		/// <summary>
		///     This object serves as the container for the class' services.
		/// </summary>
		private ServiceContainer services;

		private EventHandler<RecordListSizeQuerierEventArgs> queryCompletedHandler;

		/// <summary>
		/// Holds exactly one entry per list kind, created in the constructor, and doubles as the
		/// lock object guarding every Tracking write.
		/// </summary>
		private Dictionary<RecordListTypes, Tracking> trackings;

		/// <summary>
		///     Disposes the object.
		/// </summary>
		public void Dispose()
		{
			this.Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		///     Performs the actual disposal of the object.
		/// </summary>
		/// <param name="disposing">True, if the object is to be explicitly disposed.</param>
		protected virtual void Dispose(bool disposing)
		{
			if (!this.disposed)
			{
				try
				{
					// Exceptions are swallowed so that disposed is still set.
					this.services.Dispose();
				}
				catch
				{
				}
				this.disposed = true;
			}
		}

		/// <summary>
		///      Returns the instance of the service.
		/// </summary>
		/// <param name="serviceType">Type of service.</param>
		/// <returns>A service instance.</returns>
		object IServiceProvider.GetService(Type serviceType)
		{
			return this.services != null ? this.services.GetService(serviceType) : null;
		}

		event EventHandler<RecordListSizeQuerierEventArgs> IRecordListSizeQuerier.QueryCompleted
		{
			add
			{
				this.queryCompletedHandler += value;
			}

			remove
			{
				this.queryCompletedHandler -= value;
			}
		}

		void IRecordListSizeQuerier.QuerySizeAsync(RecordListSizeQuerierParameter para)
		{
			var queryState = this.CreateNewQueryState(para);
			// Runs on a thread-pool thread, so QueryCompleted is raised there too, and handlers
			// touching UI must marshal back themselves.
			ThreadPool.QueueUserWorkItem(this.QuerySize, queryState);
		}

		void IRecordListSizeQuerier.QuerySize(RecordListSizeQuerierParameter para)
		{
			var queryState = this.CreateNewQueryState(para);
			// Runs synchronously; any QueryCompleted is raised before this returns.
			this.QuerySize(queryState);
		}

		void IRecordListSizeQuerier.AddRecord(RecordListSizeQuerierParameter para)
		{
			var queryState = this.CreateNewQueryState(para);
			this.AddRecord(queryState);
		}

		void IRecordListSizeQuerier.RemoveRecord(RecordListSizeQuerierParameter para)
		{
			var queryState = this.CreateNewQueryState(para);
			this.RemoveRecord(queryState);
		}

		public RecordListSizeQuerierController(IServiceProvider parentProvider)
		{
			this.services = new ServiceContainer(parentProvider);

			this.trackings = new Dictionary<RecordListTypes, Tracking>()
			{
				{RecordListTypes.All, new Tracking()},
				{RecordListTypes.Failed, new Tracking()},
				{RecordListTypes.Pending, new Tracking()},
				{RecordListTypes.Removed, new Tracking()},
			};
		}

		/// <summary>
		///     Finalizes the object.
		/// </summary>
		~RecordListSizeQuerierController()
		{
			this.Dispose(false);
		}

		private void OnQueryCompleted(RecordListSizeQuerierEventArgs e)
		{
			if (this.queryCompletedHandler != null)
			{
				this.queryCompletedHandler(this, e);
			}
		}

		private QueryState CreateNewQueryState(RecordListSizeQuerierParameter para)
		{
			// A list kind without an entry throws KeyNotFoundException here, before any work is
			// queued.
			var tracking = this.trackings[para.RecordListType];
			// Pre-filled with the current totals, so an add or remove that exits early still
			// reports the unchanged totals.
			var result = new RecordListSizeQuerierResult
				{
					TotalApproximateSize = tracking.approximateSize,
					TotalApproximateSizeInUnit = tracking.approximateSizeInUnit,
					TotalApproximateUnitName = tracking.approximateUnitName,
					TotalNumber = tracking.totalNumber,
				};
			return new QueryState
			{
				para = para,
				queryId = Interlocked.Increment(ref tracking.currentId),
				result = result,
				args = new RecordListSizeQuerierEventArgs()
				{
					Parameter = para,
					Result = result,
				},
				tracking = tracking
			};
		}

		private void TryToCancelQuery(QueryState queryState)
		{
			// Reads currentId outside the lock; a call is cancelled only once a newer call for the
			// same kind exists.
			if (queryState.queryId < queryState.tracking.currentId)
			{
				throw new OperationCanceledException();
			}
		}

		/// <summary>
		/// Depth-first: records of child categories are yielded before the category's own records.
		/// </summary>
		private IEnumerable<LibraryRecordModel> GetLibraryRecordModels(LibraryCategoryModel libraryCategoryModel, RecordListTypes recordListType)
		{
			foreach (var childModel in libraryCategoryModel.LibraryCategoryModels)
			{
				foreach (var childModel2 in this.GetLibraryRecordModels(childModel, recordListType))
				{
					yield return childModel2;
				}
			}

			foreach (var lrm in libraryCategoryModel.LibraryRecordModels)
			{
				switch (recordListType)
				{
					case RecordListTypes.All:
						yield return lrm;
						break;

					case RecordListTypes.Removed:
						if (!lrm.AutoRemoval && lrm.Removed)
						{
							yield return lrm;
						}
						break;

					case RecordListTypes.Pending:
						// A null Selected counts as not selected; a record being removed is
						// pending regardless.
						if ((lrm.Selected.HasValue && lrm.Selected.Value) || lrm.BeingRemoved)
						{
							yield return lrm;
						}
						break;

					case RecordListTypes.Failed:
						if (!lrm.AutoRemoval && lrm.RemovalFailed)
						{
							yield return lrm;
						}
						break;
				}
			}
		}

		private void QueryRecordSize(QueryState queryState)
		{
			// Fetches the root category through the model controller registered in the services.
			var rootModel = (LibraryCategoryModel)((IModelController)this.GetService<LibraryCategoryModelController>()).GetModel(new LibraryCategoryModelController.Parameter() { Id = Constants.ROOT_CATEGORY_ID });
			var recordListType = queryState.para.RecordListType;
			// Materialised once so the tree is walked a single time for both the count and the
			// sum.
			var libraryRecordModels = this.GetLibraryRecordModels(rootModel, recordListType).ToList();

			var totalNumber = libraryRecordModels.Count();
			var totalApproximateSize = libraryRecordModels.Sum(lrm => 
				{
					// Sums chapter sizes; a record with no chapters adds 0, and an empty list
					// gives a total of 0.
					return lrm.LibraryChapterModels.Sum(lcm => lcm.ApproximateSize);
				});
			var totalApproximateSizeInUnit = 0.0;
			string totalApproximateUnitName = null;
			// Produces a scaled value and unit name for display from the byte total.
			TextUtil.ConvertSizeToUnit(totalApproximateSize, out totalApproximateSizeInUnit, out totalApproximateUnitName);

			// Checked after the tree walk but before writing, so a superseded query cannot
			// overwrite totals from a newer one.
			this.TryToCancelQuery(queryState);

			var tracking = queryState.tracking;
			lock (this.trackings)
			{
				tracking.approximateSize = totalApproximateSize;
				tracking.approximateSizeInUnit = totalApproximateSizeInUnit;
				tracking.approximateUnitName = totalApproximateUnitName;
				tracking.totalNumber = totalNumber;
				// Stores a copy, so the tracking list is not shared with this local list.
				tracking.libraryRecordModels = new List<LibraryRecordModel>(libraryRecordModels);
			}

			var result = queryState.result;
			result.TotalApproximateSize = totalApproximateSize;
			result.TotalApproximateSizeInUnit = totalApproximateSizeInUnit;
			result.TotalApproximateUnitName = totalApproximateUnitName;
			result.TotalNumber = totalNumber;
		}

		private void AddAndTrackRecord(QueryState queryState)
		{
			var libraryRecordModel = queryState.para.LibraryRecordModel;
			var tracking = queryState.tracking;

			// Computed outside the lock; only the read-modify-write of the totals is guarded.
			var additionSize = libraryRecordModel.LibraryChapterModels.Sum(lcm => lcm.ApproximateSize);

			var approximateSize = 0L;
			double approximateSizeInUnit = 0;
			string approximateUnitName = null;
			var totalNumber = 0;
			lock (this.trackings)
			{
				//	Do not add if have already added.
				if (tracking.libraryRecordModels.Contains(libraryRecordModel))
				{
					// The totals stay unchanged, and AddRecord still raises the event with the
					// snapshot values.
					return;
				}

				approximateSize = tracking.approximateSize;
				// Example: a total of 1000 plus a record with chapters of 150 and 100 gives 1250,
				// and the count goes from 3 to 4.
				approximateSize += additionSize;
				TextUtil.ConvertSizeToUnit(approximateSize, out approximateSizeInUnit, out approximateUnitName);
				totalNumber = tracking.totalNumber;
				totalNumber++;

				tracking.approximateSize = approximateSize;
				tracking.approximateSizeInUnit = approximateSizeInUnit;
				tracking.approximateUnitName = approximateUnitName;
				tracking.totalNumber = totalNumber;
				tracking.libraryRecordModels.Add(libraryRecordModel);
			}

			var result = queryState.result;
			result.TotalApproximateSize = approximateSize;
			result.TotalApproximateSizeInUnit = approximateSizeInUnit;
			result.TotalApproximateUnitName = approximateUnitName;
			result.TotalNumber = totalNumber;
		}

		private void RemoveAndTrackRecord(QueryState queryState)
		{
			var libraryRecordModel = queryState.para.LibraryRecordModel;
			var tracking = queryState.tracking;

			// Uses the record's chapter sizes at removal time.
			var reductionSize = libraryRecordModel.LibraryChapterModels.Sum(lcm => lcm.ApproximateSize);

			var approximateSize = 0L;
			double approximateSizeInUnit = 0;
			string approximateUnitName = null;
			var totalNumber = 0;
			lock (this.trackings)
			{
				//	Do not reduce if have not added.
				if (!tracking.libraryRecordModels.Contains(libraryRecordModel))
				{
					// Removing a record that was never added leaves the totals unchanged; the
					// event still fires with the snapshot.
					return;
				}

				approximateSize = tracking.approximateSize;
				// Example: 1250 minus 250 gives 1000, and the count goes from 4 to 3.
				approximateSize -= reductionSize;
				TextUtil.ConvertSizeToUnit(approximateSize, out approximateSizeInUnit, out approximateUnitName);
				totalNumber = tracking.totalNumber;
				totalNumber--;

				tracking.approximateSize = approximateSize;
				tracking.approximateSizeInUnit = approximateSizeInUnit;
				tracking.approximateUnitName = approximateUnitName;
				tracking.totalNumber = totalNumber;
				tracking.libraryRecordModels.Remove(libraryRecordModel);
			}

			var result = queryState.result;
			result.TotalApproximateSize = approximateSize;
			result.TotalApproximateSizeInUnit = approximateSizeInUnit;
			result.TotalApproximateUnitName = approximateUnitName;
			result.TotalNumber = totalNumber;
		}

		private void QuerySize(object state)
		{
			var queryState = (QueryState)state;
			try
			{
				// Skips all work if a newer call for this kind was made before this one started,
				// for example while it waited in the thread pool.
				this.TryToCancelQuery(queryState);

				this.QueryRecordSize(queryState);

				// A second check so the event is raised only if this call is still the latest for
				// its kind.
				this.TryToCancelQuery(queryState);

				var args = queryState.args;
				this.OnQueryCompleted(args);
			}
			catch (OperationCanceledException)
			{
			}
			catch (Exception ex)
			{
				// Any other failure is reported as a message and no event is raised.
				this.GetService<IDisplayer>().Message = string.Format("Error occurred while querying record list size. {0}", ex.Message);
			}
		}

		private void AddRecord(object state)
		{
			var queryState = (QueryState)state;
			try
			{
				// Same cancel, work, cancel, raise sequence as QuerySize; the totals are already
				// changed if the second check cancels.
				this.TryToCancelQuery(queryState);

				this.AddAndTrackRecord(queryState);

				this.TryToCancelQuery(queryState);

				var args = queryState.args;
				this.OnQueryCompleted(args);
			}
			catch (OperationCanceledException)
			{
			}
			catch (Exception ex)
			{
				this.GetService<IDisplayer>().Message = string.Format("Error occurred while add record size to total. {0}", ex.Message);
			}
		}

		private void RemoveRecord(object state)
		{
			var queryState = (QueryState)state;
			try
			{
				// Mirrors AddRecord; a cancel after the work leaves the reduced totals in place
				// but raises no event.
				this.TryToCancelQuery(queryState);

				this.RemoveAndTrackRecord(queryState);

				this.TryToCancelQuery(queryState);

				var args = queryState.args;
				this.OnQueryCompleted(args);
			}
			catch (OperationCanceledException)
			{
			}
			catch (Exception ex)
			{
				this.GetService<IDisplayer>().Message = string.Format("Error occurred while remove record size from total. {0}", ex.Message);
			}
		}
	}
}
