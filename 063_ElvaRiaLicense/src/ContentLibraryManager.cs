/*
 * Lists the content library names offered per country office and checks whether a name belongs to
 * a country. It also acts as an IServiceProvider over its own ServiceContainer, which is chained
 * to a parent provider. The name lists are fixed in code, and each name in them has a matching
 * case in ContentRepository.GetContentLibrary. The container is created in the constructor and
 * released by Dispose or, failing that, by the finalizer.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Linq;

namespace ElvaRia.License
{
    public class ContentLibraryManager : IDisposable, IServiceProvider
    {
        /// <summary>
        /// Guards Dispose(bool) so the container is disposed at most once, however many times
        /// Dispose is called.
        /// </summary>
        private bool disposed;
        private ServiceContainer services;

        public void Dispose()
        {
            Dispose(true);
            // The finalizer is no longer needed once resources are released here.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// disposing is true when called from Dispose and false when called from the finalizer, but
        /// the container is disposed in both cases. Any exception it throws is swallowed, so the
        /// object is still marked disposed.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    services.Dispose();
                }
                catch { }

                disposed = true;
            }
        }

        /// <summary>
        /// Explicit implementation, reachable only through an IServiceProvider reference. The
        /// ServiceContainer answers from its own registrations first and then asks the parent
        /// provider given to the constructor.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            else
            {
                // Reached only if services is null, which the constructor never leaves it.
                return null;
            }
        }

        public ContentLibraryManager(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
        }

        ~ContentLibraryManager()
        {
            Dispose(false);
        }

        /// <summary>
        /// Exact, case-sensitive match against the country's list, so "au-mediastore" is rejected
        /// for AU. A code with no case gets an empty list and so always returns false.
        /// </summary>
        public bool IsLibraryNameValid(CountryOfficeCode country, string libraryName)
        {
            return GetContentLibraryNames(country).Contains(libraryName);
        }

        /// <summary>
        /// Builds a fresh array on each call, so callers may change it freely. AU gives 22 names,
        /// UK 16, NZ 20 and CA 2, each prefixed with its office code. Any other code falls through
        /// the switch and yields an empty array, not null.
        /// </summary>
        public string[] GetContentLibraryNames(CountryOfficeCode country)
        {
            List<string> libraries = new List<string>();
            switch (country)
            {
                case CountryOfficeCode.AU:
                    libraries.Add("AU-CVDLPrimary");
                    libraries.Add("AU-CVDLSecondary");
                    libraries.Add("AU-4Learning");
                    libraries.Add("AU-DiscoveryEducation");
                    libraries.Add("AU-MediaStore");
                    libraries.Add("AU-MarcomPrimary");
                    libraries.Add("AU-MarcomSecondary");
                    libraries.Add("AU-MarcomTertiary");
                    libraries.Add("AU-NationalGeographicPrimary");
                    libraries.Add("AU-NationalGeographicSecondary");
                    libraries.Add("AU-NationalGeographicTertiary");
                    libraries.Add("AU-GettyImagesSecondary");
                    libraries.Add("AU-GettyImagesTertiary");
                    libraries.Add("AU-SteveParishPrimary");
                    libraries.Add("AU-SteveParishSecondary");
                    libraries.Add("AU-CVDLPrimary_2");
                    libraries.Add("AU-CurriculumLibraryPlusSecondary");
                    libraries.Add("AU-CurriculumLibraryPlusSecondaryNoVea");
                    libraries.Add("AU-CurriculumLibraryPlusTertiary");
                    libraries.Add("AU-LegacyCurriculumLibraryPrimary");
                    libraries.Add("AU-LegacyCurriculumLibrary");
                    libraries.Add("AU-LegacyCurriculumLibraryPlusSecondary");
                    break;
                // UK lists six fewer names than AU and uses the UK prefix throughout.
                case CountryOfficeCode.UK:
                    libraries.Add("UK-CVDLPrimary");
                    libraries.Add("UK-CVDLSecondary");
                    libraries.Add("UK-DiscoveryEducation");
                    libraries.Add("UK-MediaStore");
                    libraries.Add("UK-NationalGeographicPrimary");
                    libraries.Add("UK-NationalGeographicSecondary");
                    libraries.Add("UK-NationalGeographicTertiary");
                    libraries.Add("UK-GettyImagesSecondary");
                    libraries.Add("UK-GettyImagesTertiary");
                    libraries.Add("UK-CVDLPrimary_2");
                    libraries.Add("UK-CurriculumLibraryPlusSecondary");
                    libraries.Add("UK-CurriculumLibraryPlusSecondaryNoVea");
                    libraries.Add("UK-CurriculumLibraryPlusTertiary");
                    libraries.Add("UK-LegacyCurriculumLibraryPrimary");
                    libraries.Add("UK-LegacyCurriculumLibrary");
                    libraries.Add("UK-LegacyCurriculumLibraryPlusSecondary");
                    break;
                // NZ repeats the AU names under the NZ prefix except for two AU-only entries,
                // giving 20.
                case CountryOfficeCode.NZ:
                    libraries.Add("NZ-CVDLPrimary");
                    libraries.Add("NZ-CVDLSecondary");
                    libraries.Add("NZ-4Learning");
                    libraries.Add("NZ-DiscoveryEducation");
                    libraries.Add("NZ-MediaStore");
                    libraries.Add("NZ-MarcomPrimary");
                    libraries.Add("NZ-MarcomSecondary");
                    libraries.Add("NZ-MarcomTertiary");
                    libraries.Add("NZ-NationalGeographicPrimary");
                    libraries.Add("NZ-NationalGeographicSecondary");
                    libraries.Add("NZ-NationalGeographicTertiary");
                    libraries.Add("NZ-GettyImagesSecondary");
                    libraries.Add("NZ-GettyImagesTertiary");
                    libraries.Add("NZ-CVDLPrimary_2");
                    libraries.Add("NZ-CurriculumLibraryPlusSecondary");
                    libraries.Add("NZ-CurriculumLibraryPlusSecondaryNoVea");
                    libraries.Add("NZ-CurriculumLibraryPlusTertiary");
                    libraries.Add("NZ-LegacyCurriculumLibraryPrimary");
                    libraries.Add("NZ-LegacyCurriculumLibrary");
                    libraries.Add("NZ-LegacyCurriculumLibraryPlusSecondary");
                    break;
                // ContentRepository matches "CA-CVDLElementry" in exactly this form, so the two
                // strings must stay identical.
                case CountryOfficeCode.CA:
                    libraries.Add("CA-CVDLElementry");
                    libraries.Add("CA-CVDLSecondary");
                    break;
            }
            return libraries.ToArray();
        }
    }
}
