/*
 * Checks the records of a video library against the content licences held in a licence repository
 * and reports the outcome through events. Run first checks that library data, licensee and
 * repository are set, then drives the lazy ValidateLisencedRecordStatus iterator to completion. On
 * success, ProcessCompleted carries the result list; any exception, including one thrown by an
 * event handler, ends in ProcessAborted instead. Each result pairs a licence with its library and
 * the library records that library lists, and a final result gathers the records that no licence
 * covers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElvaRia.License;
using ElvaRiaPackageUtil;

namespace ElvaRia.License.Validator
{
    public class LocalContentValidator : LocalValidator
    {
        public event EventHandler ProcessStarted = null;
        public event EventHandler<ContentValidationEventArgs> ProcessAborted = null;
        public event EventHandler<ContentValidationEventArgs> ProcessCompleted = null;

        protected virtual void OnProcessStarted(EventArgs e)
        {
            if (this.ProcessStarted != null)
            {
                this.ProcessStarted(this, e);
            }
        }

        protected virtual void OnProcessAborted(ContentValidationEventArgs e)
        {
            if (this.ProcessAborted != null)
            {
                this.ProcessAborted(this, e);
            }
        }

        protected virtual void OnProcessCompleted(ContentValidationEventArgs e)
        {
            if (this.ProcessCompleted != null)
            {
                this.ProcessCompleted(this, e);
            }
        }

        public ElvaRiaVideo DataSource { get; set; }

        /// <summary>
        /// Copied from application settings once in the constructor, so a later change to the
        /// setting is not seen by an existing instance.
        /// </summary>
        private bool allowVideosWithoutLicence;

        public LocalContentValidator() : base()
        {
            this.allowVideosWithoutLicence = ElvaRia.License.Validator.Properties.Settings.Default.AllowVideosWithoutLicence;
        }

        public void Run()
        {
            try
            {
                // Because this call sits inside the try, an exception from a ProcessStarted
                // handler is also reported through ProcessAborted.
                this.OnProcessStarted(EventArgs.Empty);

                if (this.DataSource == null)
                {
                    throw new ArgumentException("No library data is provided for record licence validation.");
                }

                if (this.Licensee == null)
                {
                    throw new ArgumentException("No licensee is provided for record licence validation.");
                }

                if (this.LicenceRepository == null)
                {
                    throw new ArgumentException("No licence repository is provided for record licence vaildation.");
                }
                
                // Runs only after all three inputs are present, and anything it throws is reported
                // through ProcessAborted like the checks above.
                this.CancelOperationIfNotActivated();

                // ToList forces the whole iterator to run here, inside the try, so its exceptions
                // reach ProcessAborted. The Records queries inside each result stay deferred and
                // are evaluated only when a handler enumerates them.
                List<ContentValidationResult> results = this.ValidateLisencedRecordStatus().ToList<ContentValidationResult>();
                
                this.OnProcessCompleted(new ContentValidationEventArgs()
                {
                    Exception = null,
                    Results = results
                });
            }
            catch (Exception ex)
            {
                // A failure in a ProcessCompleted handler also lands here, so both events can fire
                // for one run; Results is left unset on abort.
                this.OnProcessAborted(new ContentValidationEventArgs()
                {
                    Exception = ex
                });
            }
        }

        /// <summary>
        /// Yields one result per licence of each activation record, then one final result for the
        /// library records that no matched library lists. Item codes are compared
        /// case-insensitively by lowering both sides.
        /// </summary>
        private IEnumerable<ContentValidationResult> ValidateLisencedRecordStatus()
        {
            List<ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow> records = LocalLicenceRepository.GetLicensedRecordList(this.DataSource).ToList<ElvaRiaPackageUtil.ElvaRiaVideo.CV_VideosRow>();
            List<string> licensedItemCodes = new List<string>();
            
            ActivateData record;
            // The enumerator is walked by hand with a finally block so that it is disposed even
            // when iteration stops early or throws.
            IEnumerator<ActivateData> enumerator = this.LicenceRepository.GetActivationData().GetEnumerator();
            try
            {
            	while (enumerator.MoveNext())
            	{
                    record = enumerator.Current;
                    // Activation records lacking either collection contribute no results and no
                    // licensed item codes.
                    if(record.ContentLicenses == null || record.ContentLibraries == null)
                    {
                        continue;
                    }
                    ContentLicense[] licences = record.ContentLicenses.ToArray<ContentLicense>();
                    for (int index = 0; index < licences.Length; index++)
                    {
                        var licence = licences[index];

                        // Library names must match exactly and case-sensitively, and if several
                        // libraries share a name only the first is used.
                        var content = record.ContentLibraries.Where<ContentLibrary>(c => c.Name == licence.LibraryName).FirstOrDefault<ContentLibrary>();

                        // A licence whose library is absent from this activation record is
                        // reported with Licence alone, leaving Library and Records unset.
                        if (content == null)
                        {
                            yield return new ContentValidationResult()
                            {
                                Licence = licence
                            };
                        }
                        else
                        {
                            // Example: the item codes "AB1", "ab1" and "Cd2" become "ab1" and
                            // "cd2".
                            List<string> licensedContents =
                                content.ItemCodes.Select<String, string>(i => i.ToLower()).Distinct<string>().ToList<string>();

                            // Collected across all licences so the final step knows which item
                            // codes are licensed at all; the loop must finish before the
                            // unlicensed query below is built.
                            licensedItemCodes.AddRange(licensedContents);

                            var matchedRecords = from recordRow in records
                                                 join itemCode in licensedContents
                                                 on recordRow.ItemCode.ToLower() equals itemCode
                                                 select recordRow;

                            yield return new ContentValidationResult()
                            {
                                Library = content,
                                Licence = licence,
                                Records = matchedRecords
                            };
                        }
                    }
                }
            }
            finally
            {
                enumerator.Dispose();
            }

            //from all licences record list
            List<string> licensedRecords = licensedItemCodes.Distinct<string>().ToList<string>();

            //from library record list
            var recordsNoLicence =
                        from recordRow in records
                        join recordItemGroup in licensedRecords
                        on (recordRow.ItemCode == null ? null : recordRow.ItemCode.ToLower()) equals recordItemGroup
                          into groups
                        from itemCode in groups.DefaultIfEmpty()
                        where itemCode == null
                        select recordRow;

            //records not in liences
            if (this.allowVideosWithoutLicence)
            {
                // The query above keeps records whose lowered item code matches no licensed code,
                // as well as records with a null item code; with records "A1" and "B2" and the
                // licensed code "a1", only "B2" remains. These records get a placeholder licence
                // whose ExpireDate is DateTime.MinValue. This last result is yielded even when no
                // record is unlicensed, so the result list is never empty.
                yield return new ContentValidationResult()
                {
                    Licence = new ContentLicense()
                    {
                        ExpireDate = DateTime.MinValue
                    },
                    Records = recordsNoLicence
                };
            }
            else
            {
                // With the setting off, the unlicensed records are reported with no licence at
                // all.
                yield return new ContentValidationResult()
                {
                    Records = recordsNoLicence
                };
            }
        }
    }
}
