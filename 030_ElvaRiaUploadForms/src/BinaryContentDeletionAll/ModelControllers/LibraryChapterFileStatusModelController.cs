/*
 * Stores LibraryChapterFileStatusModel objects in a two-level map from chapter id to file status
 * to model, so each chapter can hold one model per status value. CreateModel returns the model
 * already stored for that pair, or builds one from the Parameter, copying ChapterId into the
 * model's ParentId. It then registers the model, creating the chapter's inner dictionary on first
 * use. GetModel and RemoveModel look up by the same pair. Service lookups go to a ServiceContainer
 * chained to the parent provider, and Dispose releases it once.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;

using ElvaRia.Library.Components;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ModelControllers
{
    internal class LibraryChapterFileStatusModelController : IDisposable, IServiceProvider, IModelController
    {
        public class Parameter
        {
            public int ChapterId
            {
                get;
                set;
            }

            public LibraryFileStatus LibraryFileStatus
            {
                get;
                set;
            }

            public string Message
            {
                get;
                set;
            }

            public bool? StatusValid
            {
                get;
                set;
            }
        }

        public LibraryChapterFileStatusModelController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            this.models = new Dictionary<int, Dictionary<LibraryFileStatus, LibraryChapterFileStatusModel>>();
        }

        ~LibraryChapterFileStatusModelController()
        {
            this.Dispose(false);
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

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

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }

            return null;
        }

        ModelBase IModelController.CreateModel(object parameter)
        {
            Parameter para = (Parameter) parameter;

            // The key is only ChapterId plus LibraryFileStatus; Message and StatusValid are not
            // compared. Example: a second request for chapter 7 with the same status but a new
            // Message returns the first model, which keeps its old Message.
            LibraryChapterFileStatusModel model = this.GetViewModel(para);

            if (model == null)
            {
                model = this.CreateViewModel(para);
                this.RegisterModel(para, model);
            }

            return model;
        }

        ModelBase IModelController.GetModel(object parameter)
        {
            Parameter para = (Parameter) parameter;

            return this.GetViewModel(para);
        }

        void IModelController.RemoveModel(object parameter)
        {
            Parameter para = (Parameter) parameter;

            // This check keeps the direct indexing in UnregisterModel from throwing
            // KeyNotFoundException for an unknown chapter.
            if (this.GetViewModel(para) != null)
            {
                this.UnregisterModel(para);
            }
        }

        private LibraryChapterFileStatusModel CreateViewModel(Parameter para)
        {
            int chapterId = para.ChapterId;
            string message = para.Message;
            bool? statusValid = para.StatusValid;
            LibraryFileStatus libraryFileStatus = para.LibraryFileStatus;

            // ChapterId becomes ParentId, so the status model records which chapter it belongs to.
            return new LibraryChapterFileStatusModel()
            {
                LibraryFileStatus = libraryFileStatus,
                Message = message,
                ParentId = chapterId,
                StatusValid = statusValid,
            };
        }

        private LibraryChapterFileStatusModel GetViewModel(Parameter para)
        {
            int chapterId = para.ChapterId;
            LibraryFileStatus libraryFileStatus = para.LibraryFileStatus;

            // Both levels are checked, so an unknown chapter and a known chapter without that
            // status both give null instead of throwing.
            if (!this.models.ContainsKey(chapterId))
            {
                return null;
            }

            Dictionary<LibraryFileStatus, LibraryChapterFileStatusModel> dictionary = this.models[chapterId];

            // The status is compared as a whole value, so two statuses that share some bits are
            // different keys.
            if (!dictionary.ContainsKey(libraryFileStatus))
            {
                return null;
            }
            
            return dictionary[libraryFileStatus];
        }

        private void RegisterModel(Parameter para, LibraryChapterFileStatusModel model)
        {
            int chapterId = para.ChapterId;
            LibraryFileStatus libraryFileStatus = para.LibraryFileStatus;

            Dictionary<LibraryFileStatus, LibraryChapterFileStatusModel> dictionary = null;

            // The inner dictionary is created when the chapter is first registered and reused
            // after that.
            if (this.models.ContainsKey(chapterId))
            {
                dictionary = this.models[chapterId];
            }
            else
            {
                dictionary = new Dictionary<LibraryFileStatus, LibraryChapterFileStatusModel>();
                this.models.Add(chapterId, dictionary);
            }

            // Add throws on a status already present for the chapter, but CreateModel only
            // registers after the lookup found none.
            dictionary.Add(libraryFileStatus, model);
        }

        private void UnregisterModel(Parameter para)
        {
            int chapterId = para.ChapterId;
            LibraryFileStatus libraryFileStatus = para.LibraryFileStatus;

            Dictionary<LibraryFileStatus, LibraryChapterFileStatusModel> dictionary = this.models[chapterId];
            // Only the status entry is removed. An emptied inner dictionary stays under its
            // chapter id and is reused by the next registration.
            dictionary.Remove(libraryFileStatus);
        }

        private bool disposed;
        private ServiceContainer services;
        private Dictionary<int, Dictionary<LibraryFileStatus, LibraryChapterFileStatusModel>> models;
    }
}
