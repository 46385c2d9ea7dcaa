/*
 * Resolves a content library name to a ContentLibrary that holds its title and item codes.
 * GetContentLibrary maps each known name to a numeric key and a display title, then asks the
 * CentralDataService for the item codes under that key. The three MediaStore names go to
 * GetMediaStoreLibrary instead, which takes its codes from a data service chosen by
 * MediastoreDataFactory. Both services are supplied through the constructor and kept for the
 * object's lifetime. Unknown names give null rather than an exception.
 */
using System.Linq;
using System.ServiceModel;
using System.ComponentModel;


using ElvaRia.License.LibraryData;

namespace ElvaRia.License
{
    public class ContentRepository
    {
        /// <summary>
        /// Neither argument is checked here; a null service first fails when a lookup calls it.
        /// </summary>
        public ContentRepository(CentralDataService centralDataService, MediastoreDataFactory mediastoreDataFactory)
        {
            _centralDataService      = centralDataService;
            _mediastoreDataFactory = mediastoreDataFactory;
        }

        private readonly CentralDataService _centralDataService;
        private readonly MediastoreDataFactory _mediastoreDataFactory;
        
        /// <summary>
        /// Returns a library whose Name is the requested string and whose ItemCodes come from the
        /// central data service for the mapped key. Matching is exact and case-sensitive, so
        /// "au-4learning" falls to default. Several names share one key, and so share item codes
        /// while keeping their own name and title. For example, AU-CurriculumLibraryPlusSecondary
        /// and AU-CurriculumLibraryPlusTertiary both load key 34.
        /// </summary>
        public ContentLibrary GetContentLibrary(string libraryName)
        {
            // Every case either sets key or returns, so key is definitely assigned before the
            // check below; 0 marks a name with no mapping.
            int key;
            // Initialised because the default branch leaves it unset, and the compiler cannot tell
            // that key 0 returns before title is read.
            string title = "";
            switch (libraryName)
            {
                case "AU-4Learning":
                    key = 8;
                    // Two-line titles are verbatim strings, so each one contains the source file's
                    // own line break between its two parts.
                    title = @"4 Learning Digital Video Library
For Secondary Schools";
                    break;
                // AU and NZ use the same keys for most matching names, for example 2 and 3 for the
                // CVDL primary and secondary libraries, so both offices load the same item codes
                // for them. UK and CA have their own keys for these.
                case "AU-CVDLPrimary":
                    key = 2;
                    title = @"ElvaRia Digital Video Library
For Primary Schools";
                    break;
                case "AU-CVDLSecondary":
                    key = 3;
                    title = @"ElvaRia Digital Video Library
For Secondary Schools";
                    break;
                case "AU-DiscoveryEducation":
                    key = 1;
                    title = @"Discovery Education Digital Video Library
For Secondary Schools";
                    break;
                case "AU-MarcomPrimary":
                    key = 21;
                    title = @"Marcom Video Library
For Primary Schools";
                    break;
                case "AU-MarcomSecondary":
                    key = 22;
                    title = @"Marcom Video Library
For Secondary Schools";
                    break;
                case "AU-MarcomTertiary":
                    key = 23;
                    title = @"Marcom Video Library
For Tertiary Institutions";
                    break;
                // These three keys, 24 to 26, are reused unchanged by the NZ and UK libraries of
                // the same names.
                case "AU-NationalGeographicPrimary":
                    key = 24;
                    title = @"National Geographic Video Library
For Primary Schools";
                    break;
                case "AU-NationalGeographicSecondary":
                    key = 25;
                    title = @"National Geographic Video Library
For Secondary Schools";
                    break;
                case "AU-NationalGeographicTertiary":
                    key = 26;
                    title = @"National Geographic Video Library
For Tertiary Institutions";
                    break;
                case "AU-GettyImagesSecondary":
                    key = 27;
                    title = @"Getty Images Library
For Secondary Schools";
                    break;
                // Shares key 27 with the secondary entry above: same item codes, different title.
                case "AU-GettyImagesTertiary":
                    key = 27;
                    title = @"Getty Images Library
For Tertiary Institutions";
                    break;
                case "AU-SteveParishPrimary":
                    key = 28;
                    title = @"Steve Parish Photography Collection
For Primary Schools";
                    break;
                // Shares key 28 with the primary entry above.
                case "AU-SteveParishSecondary":
                    key = 28;
                    title = @"Steve Parish Photography Collection
For Secondary Schools";
                    break;
                // This title is a single line with no embedded line break, unlike most titles
                // around it.
                case "AU-CVDLPrimary_2":
                    key = 33;
                    title = @"ElvaRia Primary Collection";
                    break;
                // The three legacy libraries use keys 42 to 44 under AU, NZ and UK alike; the
                // primary one takes 44, above the other two's 42 and 43.
                case "AU-LegacyCurriculumLibraryPrimary":
                    key = 44;
                    title = @"Legacy Curriculum Library
for Primary Schools";
                    break;
                case "AU-LegacyCurriculumLibrary":
                    key = 42;

                    title = @"Legacy Curriculum Library
for Secondary Schools";
                    break;
                case "AU-LegacyCurriculumLibraryPlusSecondary":
                    key = 43;
                    title = @"Legacy Curriculum Library Plus
for Secondary Schools";
                    break;
                case "NZ-4Learning":
                    key = 8;
                    title = @"4 Learning Digital Video Library
For Secondary Schools";
                    break;
                case "NZ-CVDLPrimary":
                    key = 2;
                    title = @"ElvaRia Digital Video Library
For Primary Schools";
                    break;
                case "NZ-CVDLSecondary":
                    key = 3;
                    title = @"ElvaRia Digital Video Library
For Secondary Schools";
                    break;
                case "NZ-DiscoveryEducation":
                    key = 1;
                    title = @"Discovery Education Digital Video Library
For Secondary Schools";
                    break;
                case "NZ-MarcomPrimary":
                    key = 21;
                    title = @"Marcom Video Library
For Primary Schools";
                    break;
                case "NZ-MarcomSecondary":
                    key = 22;
                    title = @"Marcom Video Library
For Secondary Schools";
                    break;
                case "NZ-MarcomTertiary":
                    key = 23;
                    title = @"Marcom Video Library
For Tertiary Institutions";
                    break;
                case "NZ-NationalGeographicPrimary":
                    key = 24;
                    title = @"National Geographic Video Library
For Primary Schools";
                    break;
                case "NZ-NationalGeographicSecondary":
                    key = 25;
                    title = @"National Geographic Video Library
For Secondary Schools";
                    break;
                case "NZ-NationalGeographicTertiary":
                    key = 26;
                    title = @"National Geographic Video Library
For Tertiary Institutions";
                    break;
                case "NZ-GettyImagesSecondary":
                    key = 27;
                    title = @"Getty Images Library
For Secondary Schools";
                    break;
                case "NZ-GettyImagesTertiary":
                    key = 27;
                    title = @"Getty Images Library
For Tertiary Institutions";
                    break;
                case "NZ-CVDLPrimary_2":
                    key = 33;
                    title = @"ElvaRia Primary Collection";
                    break;
                case "NZ-LegacyCurriculumLibraryPrimary":
                    key = 44;
                    title = @"Legacy Curriculum Library
for Primary Schools";
                    break;
                case "NZ-LegacyCurriculumLibrary":
                    key = 42;
                    title = @"Legacy Curriculum Library
for Secondary Schools";
                    break;
                case "NZ-LegacyCurriculumLibraryPlusSecondary":
                    key = 43;
                    title = @"Legacy Curriculum Library Plus
for Secondary Schools";
                    break;
                case "UK-NationalGeographicPrimary":
                    key = 24;
                    title = @"National Geographic Video Library
For Primary Schools";
                    break;
                case "UK-NationalGeographicSecondary":
                    key = 25;
                    title = @"National Geographic Video Library
For Secondary Schools";
                    break;
                case "UK-NationalGeographicTertiary":
                    key = 26;
                    title = @"National Geographic Video Library
For Tertiary Institutions";
                    break;
                case "UK-GettyImagesSecondary":
                    key = 27;
                    title = @"Getty Images Library
For Secondary Schools";
                    break;
                case "UK-GettyImagesTertiary":
                    key = 27;
                    title = @"Getty Images Library
For Tertiary Institutions";
                    break;
                case "UK-CVDLPrimary_2":
                    key = 33;
                    title = @"ElvaRia Primary Collection";
                    break;
                // UK's CVDL libraries use keys 4 and 5 where AU and NZ use 2 and 3, and the next
                // UK entry likewise uses 7 where they use 1.
                case "UK-CVDLPrimary":
                    key = 4;
                    title = @"ElvaRia Digital Video Library
For Primary Schools";
                    break;
                case "UK-CVDLSecondary":
                    key = 5;
                    title = @"ElvaRia Digital Video Library
For Secondary Schools";
                    break;
                case "UK-DiscoveryEducation":
                    key = 7;
                    title = @"Discovery Education Digital Video Library
For Secondary Schools";
                    break;
                case "UK-LegacyCurriculumLibraryPrimary":
                    key = 44;
                    title = @"Legacy Curriculum Library
for Primary Schools";
                    break;
                case "UK-LegacyCurriculumLibrary":
                    key = 42;
                    title = @"Legacy Curriculum Library
for Secondary Schools";
                    break;
                case "UK-LegacyCurriculumLibraryPlusSecondary":
                    key = 43;
                    title = @"Legacy Curriculum Library Plus
for Secondary Schools";
                    break;
                // CA keys 13 and 14 appear nowhere else in this switch.
                case "CA-CVDLElementry":
                    key = 13;
                    title = @"ElvaRia Digital Video Library
For Primary Schools";
                    break;
                case "CA-CVDLSecondary":
                    key = 14;
                    title = @"ElvaRia Digital Video Library
For Secondary Schools";
                    break;
                // Stacked labels send all three MediaStore names to GetMediaStoreLibrary before
                // any key is set, so these libraries never touch the central data service.
                case "AU-MediaStore":
                case "UK-MediaStore":
                case "NZ-MediaStore":
                    return GetMediaStoreLibrary(libraryName);
                // Curriculum Library Plus keys come in pairs per office: AU 34/35, NZ 36/37 and UK
                // 38/39. The tertiary entry reuses its office's secondary key, and the NoVea entry
                // uses the next number.
                case "AU-CurriculumLibraryPlusSecondary":
                    key = 34;
                    title = @"Curriculum Library Plus for Secondary Schools";
                    break;
                case "AU-CurriculumLibraryPlusSecondaryNoVea":
                    key = 35;
                    title = @"Curriculum Library Plus for Secondary Schools (No VEA content)";
                    break;
                case "AU-CurriculumLibraryPlusTertiary":
                    key = 34;
                    title = @"Curriculum Library Plus for Tertiary";
                    break;
                case "NZ-CurriculumLibraryPlusSecondary":
                    key = 36;
                    title = @"Curriculum Library Plus for Secondary Schools";
                    break;
                case "NZ-CurriculumLibraryPlusSecondaryNoVea":
                    key = 37;
                    title = @"Curriculum Library Plus for Secondary Schools (No VEA content)";
                    break;
                case "NZ-CurriculumLibraryPlusTertiary":
                    key = 36;
                    title = @"Curriculum Library Plus for Tertiary";
                    break;
                case "UK-CurriculumLibraryPlusSecondary":
                    key = 38;
                    title = @"Curriculum Library Plus for Secondary Schools";
                    break;
                case "UK-CurriculumLibraryPlusSecondaryNoVea":
                    key = 39;
                    title = @"Curriculum Library Plus for Secondary Schools (No VEA content)";
                    break;
                case "UK-CurriculumLibraryPlusTertiary":
                    key = 38;
                    title = @"Curriculum Library Plus for Tertiary";
                    break;
                // Any other name, including null, lands here.
                default:
                    key = 0;
                    break;
            }
            // Callers get null for an unknown name and must check for it.
            if (key == 0) return null;

            // The key is the only input to this call, so names that share a key get identical code
            // lists, copied into an array for ItemCodes.
            var list = _centralDataService.GetItemCodes(key);
            var library = new ContentLibrary
            {
                ItemCodes = list.ToArray(),
                Name      = libraryName,
                Title     = title
            };
            return library;
        }

        /// <summary>
        /// The parameter receives a library name such as "UK-MediaStore", not a bare country code,
        /// and that same string is passed to the factory. GetContentLibrary calls this only with
        /// the three MediaStore names, so the default branch, which would label the library
        /// AU-MediaStore, is not reached from there.
        /// </summary>
        private ContentLibrary GetMediaStoreLibrary(string country)
        {
            var library = new ContentLibrary();
            switch (country)
            {
                case "AU-MediaStore":
                    library.Name = "AU-MediaStore";
                    break;
                case "UK-MediaStore":
                    library.Name = "UK-MediaStore";
                    break;
                case "NZ-MediaStore":
                    library.Name = "NZ-MediaStore";
                    break;
                default:
                    library.Name = "AU-MediaStore";
                    break;
            }
            // All three MediaStore libraries share this two-line title; only Name and ItemCodes
            // differ between them.
            library.Title      = @"Media Store Video Library
For Direct Content Purchases";
            // The data service is chosen on each call from the library-name string, and its item
            // codes are copied into an array.
            library.ItemCodes = _mediastoreDataFactory.GetMediastoreDataService(country).GetItemCodes().ToArray();
            return library;
        }
    }
}
