/*
 * Holds an organize type per record list type, starting at Tree, and lets subscribers approve a
 * change before it is stored. SetOrganizeType raises RecordOrganizerTypeChanging with the
 * requested type and stores it only if the event args report Changed afterwards. Then it raises
 * RecordOrganizerTypeChanged with the same args and returns true; otherwise the map is left alone
 * and false is returned. GetOrganizeType reads the stored value, giving None for a list type not
 * in the map. Disposal only releases the service container chained to the parent provider.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;

using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModelControllers
{
    class RecordListOrganizerController : IDisposable, IServiceProvider, IRecordListOrganizer
    {
        private bool disposed = false;
        private ServiceContainer services;
        /// <summary>
        /// Backing delegates for the explicitly implemented interface events; both are raised with
        /// this controller as sender.
        /// </summary>
        private EventHandler<RecordListOrganizerEventArgs> recordOrganizerTypeChangingHandler;
        private EventHandler<RecordListOrganizerEventArgs> recordOrganizerTypeChangedHandler;
        private Dictionary<RecordListTypes, RecordOrganizeTypes> recordOrganizeTypes;

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Releases only the service container, once, and swallows any exception from it; the
        /// finalizer takes the same path.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    this.services.Dispose();
                }
                catch
                {
                }
                this.disposed = true;
            }
        }

        #endregion //IDisposable Members

        #region IServiceProvider Members

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }
            return null;
        }

        #endregion //IServiceProvider Mehtods

        #region IRecordListOrganzier Members

        event EventHandler<RecordListOrganizerEventArgs> IRecordListOrganizer.RecordOrganizerTypeChanging
        {
            add
            {
                this.recordOrganizerTypeChangingHandler += value;
            }
            remove
            {
                this.recordOrganizerTypeChangingHandler -= value;
            }
        }

        event EventHandler<RecordListOrganizerEventArgs> IRecordListOrganizer.RecordOrganizerTypeChanged
        {
            add
            {
                this.recordOrganizerTypeChangedHandler += value;
            }
            remove
            {
                this.recordOrganizerTypeChangedHandler -= value;
            }
        }

        RecordOrganizeTypes IRecordListOrganizer.GetOrganizeType(RecordListOrganizerParameter para)
        {
            return GetRecordOrganizeType(para);
        }

        bool IRecordListOrganizer.SetOrganizeType(RecordListOrganizerParameter para)
        {
            return SetRecordOrganizeType(para);
        }

        #endregion //IRecordListOrganizer Members

        #region Public

        public RecordListOrganizerController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            // A list type missing from this map reads as None until a successful SetOrganizeType
            // adds it.
            this.recordOrganizeTypes = new Dictionary<RecordListTypes, RecordOrganizeTypes>()
            {
                {RecordListTypes.All, RecordOrganizeTypes.Tree},
                {RecordListTypes.Failed, RecordOrganizeTypes.Tree},
                {RecordListTypes.Pending, RecordOrganizeTypes.Tree},
                {RecordListTypes.Removed, RecordOrganizeTypes.Tree},                
            };
        }

        ~RecordListOrganizerController()
        {
            Dispose(false);
        }

        #endregion //Public

        #region Private 

        /// <summary>
        /// Handlers run synchronously, so any of them may set Changed on the shared args before
        /// SetRecordOrganizeType reads it.
        /// </summary>
        private void OnRecordOrganizerTypeChanging(RecordListOrganizerEventArgs e)
        {
            if (this.recordOrganizerTypeChangingHandler != null)
            {
                this.recordOrganizerTypeChangingHandler(this, e);
            }
        }

        private void OnRecordOrganizerTypeChanged(RecordListOrganizerEventArgs e)
        {
            if (this.recordOrganizerTypeChangedHandler != null)
            {
                this.recordOrganizerTypeChangedHandler(this, e);
            }
        }

        /// <summary>
        /// Returns None instead of throwing when the list type has no entry.
        /// </summary>
        private RecordOrganizeTypes GetRecordOrganizeType(RecordListOrganizerParameter para)
        {
            if (this.recordOrganizeTypes.ContainsKey(para.RecordListType))
            {
                return this.recordOrganizeTypes[para.RecordListType];
            }
            return RecordOrganizeTypes.None;
        }

        /// <summary>
        /// One args object goes to both events, so Changed-phase handlers see whatever the Changing
        /// handlers left on it. Example: asking for a new type for Pending stores it, raises
        /// Changed and returns true only if e.Changed is true after the Changing handlers run;
        /// otherwise Pending keeps Tree and the result is false.
        /// </summary>
        private bool SetRecordOrganizeType(RecordListOrganizerParameter para)
        {
            RecordListTypes recordListType = para.RecordListType;
            RecordOrganizeTypes recordOrganizeType = para.RecordOrganizeType;

            RecordListOrganizerEventArgs e = new RecordListOrganizerEventArgs()
            {
                RecordListType = recordListType,
                RecordOrganizeType = recordOrganizeType,
            };

            OnRecordOrganizerTypeChanging(e);

            if (e.Changed)
            {
                // Indexer assignment adds a missing key instead of throwing.
                recordOrganizeTypes[recordListType] = recordOrganizeType;
                OnRecordOrganizerTypeChanged(e);
                
                return true;
            }
            return false;
        }

        #endregion //Private
    }
}
