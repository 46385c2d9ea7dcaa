using System;
using System.Collections.Generic;
using ElvaRiaPackageUtil;

namespace ElvaRia.License.Validator
{
    /// <summary>
    /// Validation is used to license record locally by checking the validity of its licence.
    /// </summary>
    public class LocalContentLicenser
    {
        /// <summary>
        /// Loop through all records of a content source and license its records.
        /// </summary>
        /// <param name="licenceKey">Main licence key from site licence.</param>
        /// <param name="dsLib">Dataset of the content source.</param>
        /// <returns></returns>
        public static IEnumerable<ElvaRiaVideo.CV_VideosRow> LicenseContent(string licenceKey, ElvaRiaVideo dsLib)
        {
            if (String.IsNullOrEmpty(licenceKey)) throw new ArgumentException("Could not license content. The provided licence key is empty.");

            IEnumerable<ElvaRiaVideo.CV_VideosRow> recordList = LocalLicenceRepository.GetLicensedRecordList(dsLib);

            foreach (ElvaRiaVideo.CV_VideosRow record in recordList)
            {
                //Iterate and re-license contents whose licence is invalid
                if (!IsOldLicenceValid(licenceKey, record.ID, (long)record.LocationRef, record.LicenseKey))
                {
                    record.LocationRef = CalculateRecordLicenceLocationRef(record.ID);
                    record.LicenseKey = CalculateRecordLicenceKey(licenceKey, record.ID);
                    yield return record;
                }
            }
        }

        /// <summary>
        /// Validate record licence by recalculating the key and match with locationRef and licenceKey.
        /// </summary>
        /// <param name="licenceKey">Main licence key from site licence.</param>
        /// <param name="recordID">ID of the record.</param>
        /// <param name="locationRef"></param>
        /// <param name="recordLicenceKey"></param>
        /// <returns></returns>
        public static bool IsOldLicenceValid(string licenceKey, int recordID, long locationRef, string recordLicenceKey)
        {
            //Treat the content as valid if locationRef is divisible by 8379 * recordID or 7856 * recordID
            if (locationRef > 0)
                if (locationRef % (8379L * recordID) == 0 || locationRef % (7856 * recordID) == 0)
                    return true;
            if (string.IsNullOrEmpty(licenceKey))
                return false;

            if (locationRef <= 0 || string.IsNullOrEmpty(recordLicenceKey)) return false; //No licence key is availabel for the record

            string newLicenceKey = CalculateRecordLicenceKey(licenceKey, recordID);

            return (recordLicenceKey == newLicenceKey);
        }

        private static long CalculateRecordLicenceLocationRef(int recordID)
        {
            Random r = new Random();
            long rndPart = r.Next(9) + 1;
            return 9138L * recordID * rndPart;
        }

        private static string CalculateRecordLicenceKey(string licenceKey, int recordID)
        {
            long keysPart1 = CalculateReminder(licenceKey, 1764) * recordID % 1432;
            long keysPart2 = CalculateReminder(licenceKey, recordID);
            return (keysPart1 * keysPart2).ToString();
        }

        private static int CalculateReminder(string licenceKey, int moddedBy)
        {
            double part1 = double.Parse(licenceKey.Substring(0, 10)) * Math.Pow(10, 10);
            double part2 = double.Parse(licenceKey.Substring(10, 10));
            double val = ((part1 % moddedBy) + (part2 % moddedBy)) % moddedBy;
            return (int)val;
        }
    }
}
