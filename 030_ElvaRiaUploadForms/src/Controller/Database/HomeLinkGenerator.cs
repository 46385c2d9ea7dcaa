using System;
using System.Data.OleDb;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Data;
using ElvaRiaPackageUtil;

namespace ElvaRia.Upload.Forms.Controller.Database
{
    /// <summary>
    /// Asks ElvaRia Online for a record's links (direct and embedded), by the record's GUID from
    /// the home calculator, and writes them to the record (HomeURL, HomeEmbeddedLink) with the
    /// Uploaded status. The GUID needs a Home account: without one CvHomeCalculator throws
    /// LibraryRecordException.
    /// </summary>
    class HomeLinkGenerator : LinkGenerator
    {
        public HomeLinkGenerator(IServiceProvider parentProvider)
            : base(parentProvider)
        {
        }

        /// <summary>
        /// The links last generated, empty before.
        /// </summary>
        public string HomeLink { get; private set; }

        public string HomeEmbeddedLink { get; private set; }

        public override bool GenerateLinks(int intRecordId)
        {
            if (intRecordId <= 0) return false;

            CvHomeUser user = this.GetService<CvHomeUser>() ?? CvState.HomeUser;
            Guid recordGuid = this.GetService<CvHomeCalculator>().CalculateRecordChecksum(intRecordId);

            this.HomeLink = this.hdlCtrlLink.GenerateHomeLink(recordGuid.ToString(), user, LinkType.HomeURL);
            this.HomeEmbeddedLink = this.hdlCtrlLink.GenerateHomeLink(recordGuid.ToString(), user, LinkType.LINKFLAG_ONLINE_EMBED);
            if (string.IsNullOrEmpty(this.HomeLink) || string.IsNullOrEmpty(this.HomeEmbeddedLink)) return false;

            using (var db = new ElvaRiaPackageUtil.Database(CvState.DatabaseFilePath))
            {
                OleDbConnection conn = db.DataConnection;
                try
                {
                    conn.Open();
                    using (var update = new OleDbCommand("UPDATE CV_Videos SET HomeURL = ?, HomeEmbeddedLink = ? WHERE ID = ?", conn))
                    {
                        update.Parameters.AddWithValue("@url", this.HomeLink);
                        update.Parameters.AddWithValue("@embedded", this.HomeEmbeddedLink);
                        update.Parameters.AddWithValue("@id", intRecordId);
                        update.ExecuteNonQuery();
                    }
                }
                finally
                {
                    conn.Close();
                }
            }
            using (var statusUpdater = new HomeStatusUpdater())
            {
                return statusUpdater.UpdateHomeStatus(intRecordId, true, CvDbConstants.HomeStatus.Uploaded);
            }
        }
    }
}
