/*
 * Supplies media paths as a list of DataEntry items, filled from one file or from a directory's
 * .avi files. Both filling constructors chain to the parameterless one first, which creates the
 * designer container and an empty list, so DataList is non-null after any constructor. Dispose
 * releases that container.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace ElvaRia.PlayerComponent.Data
{
    public class DefaultDataProvider : System.ComponentModel.Component, IDataSourceProvider, System.IDisposable
    {
        #region Properties

        /// <summary>
        /// Gets or sets object tag
        /// </summary>
        public object Tag
        {
            get;
            set;
        }

        private List<Model.DataEntry> dataArray = null;
        /// <summary>
        /// Gets or sets data list.
        /// </summary>
        public List<Model.DataEntry> DataList
        {
            // The setter replaces the whole list and accepts null.
            get { return this.dataArray; }
            set { this.dataArray = value; }
        }

        private System.ComponentModel.IContainer components = null;

        #endregion

        #region Constructors

        public DefaultDataProvider()
            : base()
        {
            /// Required to deisgner support
            InitializeComponent();

            // Created here so the chained constructors can Add to it right away.
            this.DataList = new List<Model.DataEntry>();
        }

        public DefaultDataProvider(FileInfo lpHdlSrcFileInfo)
            : this()
        {
            // A null argument throws before any entry is added.
            if (lpHdlSrcFileInfo == null)
            {
                throw new System.NullReferenceException("File info cannot be null.");
            }

            this.DataList.Add(new Model.DataEntry() { DataPath = lpHdlSrcFileInfo.FullName });
        }

        public DefaultDataProvider(DirectoryInfo lpHdlSrcDirInfo)
            : this()
        {
            if (lpHdlSrcDirInfo == null)
            {
                throw new System.NullReferenceException("Dir info cannot be null.");
            }

            // Only *.avi files directly inside the directory are taken, in the order GetFiles
            // returns them; subfolders are not searched, and an empty directory leaves the list
            // empty.
            foreach (FileInfo fi in lpHdlSrcDirInfo.GetFiles("*.avi", SearchOption.TopDirectoryOnly))
            {
                this.DataList.Add(new Model.DataEntry() { DataPath = fi.FullName });
            }
        }

        #endregion

        #region Methods

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
        }

        #endregion
    }
}
