/*
 * Turns file-search notifications into progress events for subscribers of the calculator.
 * Switching RaiseEvent on looks up a FileSearchProgress from the service container and subscribes
 * to its PropertyChanged. Each LastResult change is then mapped to a position among the library's
 * record ids, and each SearchState change is mapped to an overall state. Both results go out
 * through OnProcessProgressed. The flag, the subscription switch and handler edits share one lock,
 * and events reach subscribers only while the flag is true.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Linq;
using System.Threading;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Accelerate.DataContracts;

namespace ElvaRia.Upload.Accelerate.Controllers
{
    internal class ProgressBySearchProgressCalculator :IDisposable, IServiceProvider,IProgressCalculator
    {
        private bool disposed;
        /// <summary>
        /// Child container built over the parent provider, so any service not added here is
        /// resolved through the parent. Every GetService lookup below goes through it, and it is
        /// disposed with this object.
        /// </summary>
        private ServiceContainer services;

        /// <summary>
        /// One lock guards both raiseEvent and handler, so switching the subscription on or off
        /// never interleaves with adding or removing handlers.
        /// </summary>
        private object accessLock;
        private bool raiseEvent;
        private EventHandler<ProgressEventArgs> handler;

        /// <summary>
        /// Keeps the instance that StartRaisingEvent subscribed to, so StopRaisingEvent detaches
        /// from that same object instead of looking one up again.
        /// </summary>
        private FileSearchProgress searchProgress;

        #region IDisposable 成员

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // After the first call, later calls do nothing. A failure while disposing the
            // container is swallowed, so the flag is still set.
            if (!disposed)
            {
                try
                {
                    services.Dispose();
                }
                catch
                {
                }
                disposed = true;
            }
        }

        #endregion

        #region IServiceProvider 成员

        /// <summary>
        /// Returns null when there is no container. Otherwise the container answers, falling back
        /// to the parent provider.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            return null;
        }

        #endregion

        #region IProgressCalculator 成员

        bool IProgressCalculator.RaiseEvent
        {
            get
            {
                bool _locked = false;
                try
                {
                    // The ref overload sets _locked only once the lock is actually held, so the
                    // finally block releases it only when this thread took it.
                    Monitor.Enter(this.accessLock, ref _locked);

                    return this.raiseEvent;
                }
                finally
                {
                    if (_locked)
                    {
                        Monitor.Exit(this.accessLock);
                    }
                }
            }
            set
            {
                bool _locked = false;
                try
                {
                    Monitor.Enter(this.accessLock, ref _locked);
                    // Only a real change of the flag subscribes or unsubscribes, so setting true
                    // twice does not attach the PropertyChanged handler twice. Start and Stop run
                    // while the lock is held, and an exception from StartRaisingEvent propagates
                    // to the caller.
                    if (this.raiseEvent != value)
                    {
                        this.raiseEvent = value;
                        if (this.raiseEvent)
                        {
                            StartRaisingEvent();
                        }
                        else
                        {
                            StopRaisingEvent();
                        }
                    }
                }
                finally
                {
                    if (_locked)
                    {
                        Monitor.Exit(this.accessLock);
                    }
                }
            }
        }

        event EventHandler<ProgressEventArgs> IProgressCalculator.ProcessProgressed
        {
            add
            {
                bool _locked = false;
                try
                {
                    Monitor.Enter(this.accessLock, ref _locked);
                    // Delegates combine as a multicast list, so a handler added twice is invoked
                    // twice.
                    this.handler += value;
                }
                finally
                {
                    if (_locked)
                    {
                        Monitor.Exit(this.accessLock);
                    }
                }
            }
            remove
            {
                bool _locked = false;
                try
                {
                    Monitor.Enter(this.accessLock, ref _locked);
                    this.handler -= value;
                }
                finally
                {
                    if (_locked)
                    {
                        Monitor.Exit(this.accessLock);
                    }
                }
            }
        }

        #endregion

        public ProgressBySearchProgressCalculator(IServiceProvider parentProvider)
        {

            this.services = new ServiceContainer(parentProvider);
            this.accessLock = new object();
            this.raiseEvent = false;
        }

        ~ProgressBySearchProgressCalculator()
        {
            Dispose(false);
        }

        private void StartRaisingEvent()
        {
            // The calculator has nothing to report from without a search progress object, so it
            // throws instead of running silently.
            FileSearchProgress searchProgress = this.services.GetService<FileSearchProgress>();
            if (searchProgress == null)
            {
                throw new Exception("cannot find FileSearchProgress to start search progress.");
            }
            searchProgress.PropertyChanged += new PropertyChangedEventHandler(this.searchProgress_PropertyChanged);
            this.searchProgress = searchProgress;
        }

        private void StopRaisingEvent()
        {
            if (searchProgress != null)
            {
                searchProgress.PropertyChanged -= new PropertyChangedEventHandler(this.searchProgress_PropertyChanged);
            }
        }

        private void OnProcessProgressed(ProgressEventArgs args)
        {
            // The flag is checked again at delivery, so no event reaches subscribers once
            // RaiseEvent is false.
            if (this.raiseEvent)
            {
                if (this.handler != null)
                {
                    this.handler(this, args);
                }
            }
        }

        private void searchProgress_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (!this.raiseEvent)
            {
                return;
            }
            // Any failure while mapping a notification is swallowed so it does not propagate back
            // to whoever raised PropertyChanged. Examples are a missing service or a sender of
            // another type.
            try
            {
                FileSearchProgress fileSearchProgress = (FileSearchProgress)sender;
                // Property names are compared as literal strings, and all other property changes
                // are ignored.
                if (e.PropertyName == "LastResult")
                {
                    this.UpdateSearchProgressByLastResult(fileSearchProgress);
                }
                else if (e.PropertyName == "SearchState")
                {
                    this.UpdateSearchProgressBySearchState(fileSearchProgress);
                }
            }
            catch
            {
            }
        }

        private void UpdateSearchProgressByLastResult(FileSearchProgress searchProgress)
        {
            RepositoryFileInfo repositoryFileInfo = searchProgress.LastResult;
            if (repositoryFileInfo != null)
            {
                int chapterId = 0;
                // The file name without its extension is read as a chapter id, so a path ending in
                // 42.mp4 gives 42. A name that is not a number leaves chapterId at 0, and the
                // notification is dropped.
                string filename = System.IO.Path.GetFileNameWithoutExtension(repositoryFileInfo.FilePath);
                int.TryParse(filename, out chapterId);
                if (chapterId <= 0)
                {
                    return;
                }
                ILibraryInfoManager libraryInfoManager = this.services.GetService<ILibraryInfoManager>();
                // A chapter with no record (an id of 0 or less) produces no event.
                int recordId = libraryInfoManager.GetRecordId(chapterId);
                if (recordId <= 0)
                {
                    return;
                }
                IEnumerable<int> chapterIds = libraryInfoManager.GetRecordIds();

                // The position is the number of record ids not greater than this record, minus
                // one, which makes it zero-based. For ids {3, 5, 8} and record 5 this gives 2 - 1
                // = 1, against a total of 3.
                int currentProgress = chapterIds.Where(i => i <= recordId)
                                                .Count() - 1;
                int totalProgress = chapterIds.Count();

                int value = currentProgress;
                ProgressEventArgs args = new ProgressEventArgs
                                             {
                                                 CurrentProgress = value, 
                                                 TotalProgress = totalProgress, 
                                                 State = ProgressEventArgs.States.Running
                                             };
                this.OnProcessProgressed(args);
            }
        }

        private void UpdateSearchProgressBySearchState(FileSearchProgress searchProgress)
        {
            bool updatedUIState = false;
            ProgressEventArgs.States state = ProgressEventArgs.States.Unstarted;

            ILibraryInfoManager libraryInfoManager = this.services.GetService<ILibraryInfoManager>();

            IEnumerable<int> chapterIds = libraryInfoManager.GetRecordIds();

            int totalProgress = chapterIds.Count();
            // Stays 0 for the Unstarted event, which reads for example 0 of 3.
            int currentProgress = 0;

            // Only None, Unstarted and Completed set updatedUIState. Searching, Aborted and
            // Cancelled choose a state but send nothing from here, so running progress comes from
            // LastResult updates.
            switch (searchProgress.SearchState)
            {
                case FileSearchStates.None:
                    updatedUIState = true;
                    state = ProgressEventArgs.States.Unstarted;
                    break;
                case FileSearchStates.Unstarted:
                    updatedUIState = true;
                    state = ProgressEventArgs.States.Unstarted;
                    break;
                case FileSearchStates.Searching:
                    state = ProgressEventArgs.States.Running;
                    break;
                case FileSearchStates.Completed:
                    // Completion reports the full count, for example 3 of 3, whatever position the
                    // last LastResult gave.
                    currentProgress = totalProgress;
                    updatedUIState = true;
                    state = ProgressEventArgs.States.Completed;
                    break;
                case FileSearchStates.Aborted:
                    state = ProgressEventArgs.States.Aborted;
                    break;
                case FileSearchStates.Cancelled:
                    state = ProgressEventArgs.States.Aborted;
                    break;
                default:
                    break;
            }
            if (updatedUIState)
            {
                ProgressEventArgs args = new ProgressEventArgs
                                             {
                                                 CurrentProgress = currentProgress, 
                                                 TotalProgress = totalProgress, 
                                                 State = state
                                             };
                this.OnProcessProgressed(args);
            }
        }
    }
}
