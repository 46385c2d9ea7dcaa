/*
 * Derives a per-record Guid checksum for a home user. The public constructor stores the user and
 * immediately computes a seed from it. CalculateRecordChecksum then hashes the record id joined
 * with that seed through the inherited Md5CalcStr. The seed is fixed at construction, so assigning
 * HomeUser later does not change checksums.
 */
namespace ElvaRia.Upload.Components {
    using ElvaRiaPackageUtil;
    using System;

    public class CvHomeCalculator : CvCalculator {
        /// <summary>
        /// Seed for every checksum, set once by Initialize. It is the user name when HomeUser is
        /// non-null, carries the Home account flag and has a non-blank name; otherwise it is null
        /// and every checksum call throws.
        /// </summary>
        private string strRecordIdChecksumSeed;

        public CvHomeUser HomeUser { get; set; }

        private CvHomeCalculator() {
            this.strRecordIdChecksumSeed = string.Empty;
            this.HomeUser = null;
        }

        public CvHomeCalculator(CvHomeUser homeUser): this() {
            this.HomeUser = homeUser;
            this.Initialize();
        }

        protected override void Dispose(bool disposing) {
            this.HomeUser = null;

            base.Dispose(disposing);
        }

        private void Initialize() {
            this.strRecordIdChecksumSeed = this.GetRecordChecksumSeed();
        }

        public Guid CalculateRecordChecksum(int intRecordId) {
            if (string.IsNullOrWhiteSpace(this.strRecordIdChecksumSeed)) {
                throw new LibraryRecordException("No ADM account found") {
                    RecordId = intRecordId,
                    RecordType = RecordTypes.MainRecord
                };
            }

            if (intRecordId <= 0) {
                throw new LibraryRecordException("Invalid record Id") {
                    RecordId = intRecordId,
                    RecordType = RecordTypes.MainRecord
                };
            }

            // The id comes first with no separator, so id 42 with seed "owner" hashes the string
            // "42owner".
            return new Guid(this.Md5CalcStr(intRecordId + this.strRecordIdChecksumSeed));
        }

        private string GetRecordChecksumSeed() {
            string strReturn = null;

            if (this.HomeUser != null && (this.HomeUser.CurrentUserType & AccountType.Home) == AccountType.Home && !string.IsNullOrWhiteSpace(this.HomeUser.UserName)) {
                strReturn = this.HomeUser.UserName;
            }

            return strReturn;
        }
    }
}
