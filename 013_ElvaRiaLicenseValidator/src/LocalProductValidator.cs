using System;
using System.Collections.Generic;
using System.Linq;

namespace ElvaRia.License.Validator
{
    /// <summary>
    /// abstract class for Validating local licence.
    /// </summary>
    public abstract class LocalValidator
    {
        /// <summary>
        /// The licensee to be validate.
        /// </summary>
        public virtual CustomInfo Licensee { get; set; }

        /// <summary>
        /// The repository to validate licence from.
        /// </summary>
        public virtual ILicenceRepository LicenceRepository { get; set; }

        /// <summary>
        /// Cancel the process when the Application is not Activated.
        /// </summary>
        protected virtual void CancelOperationIfNotActivated()
        {
            string exceptionMessage = "{0} Please run Activation Wizard from ElvaRia Publisher to retrieve it.";
            string filePath = LocalLicenceReader.GetDefaultLicenceDataFilePath();
            if (string.IsNullOrEmpty(filePath))
                throw new LicenseException(string.Format(exceptionMessage, "Could not locate the activation data."));
            //Throw LicenseException when can't find file in filePath
            if (!System.IO.File.Exists(filePath))
                throw new LicenseException(string.Format(exceptionMessage, "Could not find the activation data."),
                    new System.IO.FileNotFoundException(string.Format("Could not find file: {0}", filePath)));
            //Throw LicenseException when LicenceReader couldn't read the file successfully
            try
            {
                LocalLicenceReader.GetLicenceData(filePath);
            }
            catch (LicenseException ex)
            {
                throw new LicenseException(string.Format(exceptionMessage, "The activation data is not valid."), ex);
            }
            catch (Exception ex)
            {
                throw new LicenseException(string.Format(exceptionMessage, "The activation data is corrupted."), ex);
            }
        }
    }

    /// <summary>
    /// LocalProductValidator handles all logic behind product validation process.
    /// </summary>
    public class LocalProductValidator : LocalValidator
    {
        public event EventHandler ProcessStarted;
        public event EventHandler<ProductValidationEventArgs> ProcessAborted;
        public event EventHandler<ProductValidationEventArgs> ProcessCompleted;

        protected virtual void OnProcessStarted(EventArgs e)
        {
            if (ProcessStarted != null)
                ProcessStarted(this, e);
        }

        protected virtual void OnProcessAborted(ProductValidationEventArgs e)
        {
            if (ProcessAborted != null)
                ProcessAborted(this, e);
        }

        protected virtual void OnProcessCompleted(ProductValidationEventArgs e)
        {
            if (ProcessCompleted != null)
                ProcessCompleted(this, e);
        }

        /// <summary>
        /// Perform validation logic after all requirements for validation are met and fire ProcessCompleted event
        /// if all steps complete without any problems, otherwise fire ProcessAborted event.
        /// </summary>
        public void Run()
        {
            try
            {
                OnProcessStarted(EventArgs.Empty);
                //Check if Licensee is null, throw ArgumentExcption for Licensee
                if (Licensee == null)
                    throw new ArgumentException("No licensee is provided for record licence validation.");
                //Check if LicenceRepository is null, throw ArgumentException for LicenceRepository
                if (LicenceRepository == null)
                    throw new ArgumentException("No licence repository is provided for record licence vaildation.");

                CancelOperationIfNotActivated();

                CustomInfo customerInfo = GetCustomerInfo();
                IEnumerable<ProductValidationResult> results = ValidateProductLicenceStatus().ToList();

                OnProcessCompleted(new ProductValidationEventArgs
                {
                    Exception = null, CustomerInfo = customerInfo, Results = results
                });
            }
            catch (Exception ex)
            {
                OnProcessAborted(new ProductValidationEventArgs
                {
                    Exception = ex
                });
            }
        }


        /// <summary>
        /// Retrieve customer info from active data
        /// </summary>
        /// <returns>customer info if exist, otherwise return null</returns>
        private CustomInfo GetCustomerInfo()
        {
            CustomInfo customerInfo = LicenceRepository.GetActivationData()
                .Where(licenceData => licenceData.CustomInfo != null)
                .Select(licenceData => licenceData.CustomInfo).FirstOrDefault();
            return customerInfo;
        }

        /// <summary>
        /// Execute validation process and yield a result for each product licence
        /// </summary>
        /// <returns>validation results</returns>
        private IEnumerable<ProductValidationResult> ValidateProductLicenceStatus()
        {
            foreach (ActivateData licenceData in LicenceRepository.GetActivationData())
            {
                if (licenceData.ProductLicenses == null) continue;

                foreach (var licence in licenceData.ProductLicenses)
                {
                    if (licence != null)
                        yield return new ProductValidationResult
                        {
                            Licence = licence,
                        };
                }
            }
        }
    }

    public class ProductValidationResult : IValidationResult
    {
        public bool LicenceExpired
        {
            get
            {
                if (Licence == null) return true;
                //If licence doesn't have expiration date, then it never expires.
                if (Licence.ExpireDate == DateTime.MinValue) return false;
                //If licence expiration date is earlier than now, then the licence expired.
                if (Licence.ExpireDate < DateTime.Now)
                    return true;

                return false;
            }
        }

        public ProductLicense Licence { get; set; }
    }
}
