/*
 * Carries a content library, its licence and its records, and works out expiry from the licence
 * each time it is read.
 */
namespace ElvaRia.License.Validator
{
    using ElvaRia.License;
    using System;
    using System.Collections.Generic;

    using CV_VideosRow = ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow;

    public class ContentValidationResult : IValidationResult
    {
        public bool LicenceExpired
        {
            get
            {
                // A missing licence counts as expired, and an ExpireDate of DateTime.MinValue
                // means the licence never expires; otherwise it is expired once that date is
                // earlier than local DateTime.Now.
                if (Licence == null)
                    return true;

                if (Licence.ExpireDate == DateTime.MinValue)
                    return false;

                if (Licence.ExpireDate < DateTime.Now)
                    return true;

                return false;
            }
        }

        public ContentLicense Licence { get; set; }

        public ContentLibrary Library { get; set; }

        /// <summary>
        /// Archive's list of public records.
        /// </summary>
        public IEnumerable<CV_VideosRow> Records { get; set; }
    }
}
