/*
 * Checks one chapter's library content by running a chain of child validators and merging their
 * results. The child list is built lazily on the first call to Validate, from the path and address
 * properties as they stand at that moment, so those properties must be set before that first call.
 * Validate ORs each child's status flags together, and IsValid then reads the combined flags and
 * either accepts them or throws an exception naming the first failed rule. Each child's Validating
 * and Validated events are re-raised from this object, with the progress rewritten as a fraction
 * of the whole chain. The object owns a service container chained to the parent provider, and
 * disposing it disposes the children and that container.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Threading;

using ElvaRia.Upload.Components;

namespace ElvaRia.Library.Components.Host.Controllers.LibraryContentValidator
{
    /// <summary>
    /// Use multiple validators to verify library content.
    /// Input:
    ///   chapter Id
    ///   expecting library file status
    /// Output:
    ///   exception details
    /// </summary>
    internal class LibraryContentMultipleValidator : IDisposable,
                                                     IServiceProvider,
                                                     ILibraryContentValidator
    {
        /// <summary>
        /// Makes Dispose idempotent, so any call after the first does nothing.
        /// </summary>
        private bool disposed = false;

        /// <summary>
        /// Child validators are given this object as their service provider, so their lookups go
        /// through this container and, when it lacks a service, on to the parent provider passed to
        /// the constructor.
        /// </summary>
        private ServiceContainer services;
        /// <summary>
        /// These three values are copied into the child validators only when the lazy list is
        /// built, so later changes do not reach validators that already exist.
        /// </summary>
        private string binaryDirPath;
        private string localCacheDirPath;
        private string localCacheServerAddress;

        /// <summary>
        /// Backing delegates for the explicitly implemented events, raised by OnValidating and
        /// OnValidated.
        /// </summary>
        private EventHandler<LibraryContentValidatorEventArgs> validatingHandler;
        private EventHandler<LibraryContentValidatorEventArgs> validatedHandler;

        /// <summary>
        /// ExecutionAndPublication runs the factory at most once, even when several threads touch
        /// Value at the same time.
        /// </summary>
        private Lazy<List<ILibraryContentValidator>> validators;

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }
        protected virtual void Dispose(bool disposing)
        {
            // Each cleanup step has its own empty catch, so a failure in one step does not stop
            // the next or leave the disposed flag unset.
            if (!this.disposed)
            {
                try
                {
                    // Checking IsValueCreated avoids building the whole validator list only to
                    // dispose it.
                    if (this.validators.IsValueCreated)
                    {
                        List<ILibraryContentValidator> validatorList = this.validators.Value;

                        foreach (ILibraryContentValidator validator in validatorList)
                        {
                            IDisposable validatorDisposable = validator as IDisposable;
                            if (validatorDisposable != null)
                            {
                                // Each child's Dispose runs in its own try, so one throwing child
                                // does not keep the remaining children from being disposed.
                                try
                                {
                                    validatorDisposable.Dispose();
                                }
                                catch
                                {
                                }
                            }
                        }
                        // After the list is cleared, a later Validate runs no children and returns
                        // Unknown.
                        validatorList.Clear();
                    }
                }
                catch
                {
                }

                // The container is disposed even if the validator cleanup above failed, and this
                // runs whether the call came from Dispose or from the finalizer.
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

        #region IServiceProvider Members

        /// <summary>
        /// Explicit implementation, so callers reach it only through an IServiceProvider reference;
        /// it yields null when no container exists.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
                return this.services.GetService(serviceType);
            return null;
        }
        #endregion

        #region ILibraryContentValidator Members

        /// <summary>
        /// Handlers attached here are called with this object as sender and with progress across
        /// the whole chain, not per child.
        /// </summary>
        event EventHandler<LibraryContentValidatorEventArgs> ILibraryContentValidator.Validating
        {
            add { this.validatingHandler += value; }
            remove { this.validatingHandler -= value; }
        }

        event EventHandler<LibraryContentValidatorEventArgs> ILibraryContentValidator.Validated
        {
            add { this.validatedHandler += value; }
            remove { this.validatedHandler -= value; }
        }

        /// <summary>
        /// IsFileStatusValid either returns true or throws LibraryContentValidatorException, so a
        /// false result never comes back from this method.
        /// </summary>
        bool ILibraryContentValidator.IsValid(LibraryFileStatus fileStatus)
        {
            bool valid = this.IsFileStatusValid(fileStatus);

            return valid;
        }

        /// <summary>
        /// The first call builds the child list, then every child runs in list order and its flags
        /// are ORed into the result. For example, a Validate result from one child plus
        /// ExistsInAzure and AzureContentIsIdenticalToBinary from another yields all those flags
        /// together. An exception from any child propagates and skips the children after it.
        /// </summary>
        LibraryFileStatus ILibraryContentValidator.Validate(int chapterId)
        {
            // Unknown is the starting value, and it is returned unchanged when the list is empty.
            LibraryFileStatus fileStatus = LibraryFileStatus.Unknown;
            foreach (ILibraryContentValidator validator in validators.Value)
            {
                LibraryFileStatus valStatus = validator.Validate(chapterId);
                fileStatus |= valStatus;
            }

            return fileStatus;
        }

        #endregion

        #region public properties.
        /// <summary>
        /// The setter rejects null or empty input and stores the path with exactly one trailing
        /// separator, so an input ending in two separators is stored with one.
        /// </summary>
        public string BinaryDirPath
        {
            get
            {
                return this.binaryDirPath;
            }
            set
            {
                if (string.IsNullOrEmpty(value))
                {
                    throw new ArgumentException("Binary directory path cannot be empty.");
                }

                if (this.binaryDirPath != value)
                {
                    // The raw input is compared with the normalized stored value, so the same path
                    // given with or without a trailing separator is normalized again to the same
                    // result.
                    this.binaryDirPath = value.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
                }
            }
        }
        /// <summary>
        /// Same rules as BinaryDirPath: the value must not be empty and is stored with exactly one
        /// trailing separator.
        /// </summary>
        public string LocalCacheDirPath
        {
            get
            {
                return this.localCacheDirPath;
            }
            set
            {
                if (string.IsNullOrEmpty(value))
                {
                    throw new ArgumentException("Local cache directory path cannot be empty.");
                }

                if (this.localCacheDirPath != value)
                {
                    this.localCacheDirPath = value.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
                }
            }
        }
        /// <summary>
        /// Unlike the directory paths, this value has all trailing alternate separators removed and
        /// none appended, so "x/" and "x//" are both stored as "x".
        /// </summary>
        public string LocalCacheServerAddress
        {
            get
            {
                return this.localCacheServerAddress;
            }
            set
            {
                if (string.IsNullOrEmpty(value))
                {
                    throw new ArgumentException("local cache server address cannot be empty.");
                }

                if (this.localCacheServerAddress != value)
                {
                    this.localCacheServerAddress = value.TrimEnd(Path.AltDirectorySeparatorChar);
                }
            }
        }
        #endregion
     
        #region ctor/dtor
        /// <summary>
        /// Only the container and the lazy factory are created here, so no child validator exists
        /// until Validate or an event handler first reads validators.Value.
        /// </summary>
        public LibraryContentMultipleValidator(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);

            this.validators = new Lazy<List<ILibraryContentValidator>>(() =>
            {
                // Whether a HostServiceContext is available decides which factory overload builds
                // the list, and only the overload that receives the context can add the backup
                // validator.
                HostServiceContext hostContext = this.GetService<HostServiceContext>();
                List<ILibraryContentValidator> validatorList = null;
                if (hostContext == null)
                {
                    validatorList = this.CreateLibraryContentValidators();
                }
                else
                {
                    validatorList = this.CreateLibraryContentValidators(hostContext);
                }

                return validatorList;
            }, LazyThreadSafetyMode.ExecutionAndPublication);
        }
        /// <summary>
        /// The finalizer runs the same cleanup with disposing set to false, and it is skipped when
        /// Dispose has already called GC.SuppressFinalize.
        /// </summary>
        ~LibraryContentMultipleValidator()
        {
            this.Dispose(false);
        }

        #endregion

        #region Private methods.
        /// <summary>
        /// The handler is invoked with this object as sender.
        /// </summary>
        private void OnValidating(LibraryContentValidatorEventArgs e)
        {
            if (this.validatingHandler != null)
                this.validatingHandler(this, e);
        }

        private void OnValidated(LibraryContentValidatorEventArgs e)
        {
            if (this.validatedHandler != null)
                this.validatedHandler(this, e);
        }

        /// <summary>
        /// The rules are checked in a fixed order. ExistsInSqlServerLibraryContent accepts the
        /// status at once. Next, local cache content must be present and identical to the binary,
        /// and its absence is allowed only when the local cache is disabled. Finally, Azure content
        /// must be present and identical to the binary. For example, ExistsInLocalCache without
        /// LocalCacheContentIsIdenticalToBinary throws. ExistsInLocalCache,
        /// LocalCacheContentIsIdenticalToBinary, ExistsInAzure and AzureContentIsIdenticalToBinary
        /// together return true.
        /// </summary>
        private bool IsFileStatusValid(LibraryFileStatus fileStatus)
        {
            if ((fileStatus & LibraryFileStatus.ExistsInSqlServerLibraryContent) == LibraryFileStatus.ExistsInSqlServerLibraryContent)
            {
                return true;
            }

            if ((fileStatus & LibraryFileStatus.ExistsInLocalCache) == LibraryFileStatus.ExistsInLocalCache)
            {
                if ((fileStatus & LibraryFileStatus.LocalCacheContentIsIdenticalToBinary) != LibraryFileStatus.LocalCacheContentIsIdenticalToBinary)
                {
                    throw new LibraryContentValidatorException(ErrorMessageText.ExistsInLocalCacheContentDifferentFromBinary);
                }
            }
            else
            {
                // Defaulting to true means that, if the settings check throws, a missing local
                // cache is still reported as an error after the message is shown.
                bool isLocalCacheEnabled = true;
                try
                {
                    isLocalCacheEnabled = LibraryContentValidatorUtil.IsLocalCacheEnabled();
                }
                catch (Exception ex)
                {
                    string errMsg = string.Format("Error occurred while checking local cache enabled settings from registry. Error: {0}.", ex.Message);

                    // The exception is reported through the displayer and not rethrown, so
                    // validation continues to the enabled check.
                    IDisplayer displayer = this.GetService<IDisplayer>();
                    displayer.Message = errMsg;
                }

                if (isLocalCacheEnabled)
                {
                    throw new LibraryContentValidatorException(ErrorMessageText.NotExistsInLocalCache);
                }
            }

            // This point is reached only when the local cache rule passed or the local cache is
            // disabled, and from here the method returns true or throws.
            if ((fileStatus & LibraryFileStatus.ExistsInAzure) == LibraryFileStatus.ExistsInAzure)
            {
                if ((fileStatus & LibraryFileStatus.AzureContentIsIdenticalToBinary) != LibraryFileStatus.AzureContentIsIdenticalToBinary)
                {
                    throw new LibraryContentValidatorException(ErrorMessageText.ExistsInAzureContentDifferentFromBinary);
                }
                return true;
            }
            else
            {
                throw new LibraryContentValidatorException(ErrorMessageText.NotExistsInAzure);
            }
        }

        /// <summary>
        /// Builds six validators in a fixed order. That order decides the sequence Validate runs
        /// them in and the progress fraction each one reports. Each child receives this object as
        /// its service provider and has both events wired to the forwarding handlers below.
        /// </summary>
        private List<ILibraryContentValidator> CreateLibraryContentValidators()
        {
            // The field values are captured once, so every child built in this pass sees the same
            // binary path and server address.
            string binaryDirPath = this.binaryDirPath;
            string configLocalCacheServerAddress = this.localCacheServerAddress;

            List<ILibraryContentValidator> validatorList = new List<ILibraryContentValidator>();
            ILibraryContentValidator validator = null;

            //Binary validator.
            validator = new LibraryContentBinaryValidator(this)
            {
                BinaryDirPath = binaryDirPath,
                LocalCacheServerAddress = configLocalCacheServerAddress
            };
            validator.Validating += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validating);
            validator.Validated += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validated);
            validatorList.Add(validator);

            //Azure validator.
            validator = new LibraryContentAzureBinaryContentByServerValidator(this)
            {
                LocalCacheServerAddress = configLocalCacheServerAddress
            };
            validator.Validating += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validating);
            validator.Validated += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validated);
            validatorList.Add(validator);

            validator = new LibraryContentAzureCacheContentByServerValidator(this)
            {
                LocalCacheServerAddress = configLocalCacheServerAddress
            };
            validator.Validating += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validating);
            validator.Validated += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validated);
            validatorList.Add(validator);

            validator = new LibraryContentAzureValidator(this);
            validator.Validating += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validating);
            validator.Validated += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validated);
            validatorList.Add(validator);

            //binary cache content from server vs local cache content validation.
            validator = new LibraryContentBinaryCacheContentByServerValidator(this)
            {
                LocalCacheServerAddress = configLocalCacheServerAddress
            };
            validator.Validating += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validating);
            validator.Validated += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validated);
            validatorList.Add(validator);

            //Local cache validator.
            validator = new LibraryContentLocalCacheValidator(this)
            {
                LocalCacheDirPath = this.localCacheDirPath,
                LocalCacheServerAddress = configLocalCacheServerAddress
            };
            validator.Validating += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validating);
            validator.Validated += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validated);
            validatorList.Add(validator);

            return validatorList;
        }
        /// <summary>
        /// Builds the same sequence as the parameterless overload, but when
        /// EnableBinaryFileBackupVerification is set, a backup validator is inserted second. That
        /// makes seven validators and changes every later child's progress fraction.
        /// </summary>
        private List<ILibraryContentValidator> CreateLibraryContentValidators(HostServiceContext context)
        {
            string binaryDirPath = this.binaryDirPath;
            string configLocalCacheServerAddress = this.localCacheServerAddress;

            List<ILibraryContentValidator> validatorList = new List<ILibraryContentValidator>();
            ILibraryContentValidator validator = null;

            //Binary validator.
            validator = new LibraryContentBinaryValidator(this)
            {
                BinaryDirPath = binaryDirPath,
                LocalCacheServerAddress = configLocalCacheServerAddress
            };
            validator.Validating += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validating);
            validator.Validated += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validated);
            validatorList.Add(validator);

            //binary backup validator
            if (context.EnableBinaryFileBackupVerification)
            {
                // The backup validator receives only the binary path, not the server address.
                ILibraryContentValidator binaryBackupValidator = new LibraryContentBinaryBackupValidator(this)
                {
                    BinaryDirPath = binaryDirPath
                };
                binaryBackupValidator.Validating += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validating);
                binaryBackupValidator.Validated += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validated);
                validatorList.Add(binaryBackupValidator);
            }

            //Azure validator.
            validator = new LibraryContentAzureBinaryContentByServerValidator(this)
            {
                LocalCacheServerAddress = configLocalCacheServerAddress
            };
            validator.Validating += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validating);
            validator.Validated += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validated);
            validatorList.Add(validator);

            validator = new LibraryContentAzureCacheContentByServerValidator(this)
            {
                LocalCacheServerAddress = configLocalCacheServerAddress
            };
            validator.Validating += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validating);
            validator.Validated += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validated);
            validatorList.Add(validator);

            validator = new LibraryContentAzureValidator(this);
            validator.Validating += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validating);
            validator.Validated += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validated);
            validatorList.Add(validator);

            //binary cache content from server vs local cache content validation.
            validator = new LibraryContentBinaryCacheContentByServerValidator(this)
            {
                LocalCacheServerAddress = configLocalCacheServerAddress
            };
            validator.Validating += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validating);
            validator.Validated += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validated);
            validatorList.Add(validator);

            //Local cache validator.
            validator = new LibraryContentLocalCacheValidator(this)
            {
                LocalCacheDirPath = this.localCacheDirPath,
                LocalCacheServerAddress = configLocalCacheServerAddress
            };
            validator.Validating += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validating);
            validator.Validated += new EventHandler<LibraryContentValidatorEventArgs>(validator_Validated);
            validatorList.Add(validator);

            return validatorList;
        }
        #endregion

        #region validator event handle.
        /// <summary>
        /// Turns a child's start event into overall progress: index divided by count. For example,
        /// the third of six children (index 2) reports 2/6, about 0.33, when it starts.
        /// </summary>
        void validator_Validating(object sender, LibraryContentValidatorEventArgs e)
        {
            ILibraryContentValidator validator = (ILibraryContentValidator)sender;
            int validatorCount = this.validators.Value.Count;
            int validatorIndex = this.validators.Value.IndexOf(validator);

            double progress = validatorIndex * 1.0 / validatorCount;

            // A new args object is raised rather than the child's, carrying over the chapter,
            // expected status and Valid while replacing Progress with the chain-wide value.
            LibraryContentValidatorEventArgs args = new LibraryContentValidatorEventArgs
            {
                ChapterId = e.ChapterId,
                ExpectingLibraryFileStatus = e.ExpectingLibraryFileStatus,
                Progress = progress,
                Valid = e.Valid
            };

            this.OnValidating(args);
        }

        /// <summary>
        /// Completion progress counts the finished child itself: (index + 1) / count. With six
        /// children the last one reports 6/6 = 1.0, and the first reports 1/6.
        /// </summary>
        void validator_Validated(object sender, LibraryContentValidatorEventArgs e)
        {
            ILibraryContentValidator validator = (ILibraryContentValidator)sender;
            int validatorCount = this.validators.Value.Count;
            int validatorIndex = this.validators.Value.IndexOf(validator);

            // Multiplying by 1.0 forces floating-point division. Integer division would give 0 for
            // every child except the last.
            double progress = (validatorIndex + 1) * 1.0 / validatorCount;

            LibraryContentValidatorEventArgs args = new LibraryContentValidatorEventArgs
            {
                ChapterId = e.ChapterId,
                ExpectingLibraryFileStatus = e.ExpectingLibraryFileStatus,
                Progress = progress,
                Valid = e.Valid
            };

            this.OnValidated(args);
        }
        #endregion
    }
}
