/*
 * Maps a publisher rating ID to a master rating number, picking the table by the CountryCode
 * resource. Four tables are handled. Each starts from a default value, overrides it for IDs 1 to
 * 7, and returns the default for any other ID. An unmatched or null country code returns 0.
 */
namespace ElvaRia
{
    public class RatingHelper
    {
        public static ulong MapPublisherRatingToMasterRating(int publisherRatingId)
        {
            // Comparison ignores case. A null CountryCode compares unequal to every code, so it
            // falls through to 0.
            if (string.Compare(ElvaRia.Resources.CountryCode, "61", true) == 0)
            {
                // Each Map method receives the ID unchanged and never returns 0.
                return MapAURatingToMaster(publisherRatingId);
            }
            else if (string.Compare(ElvaRia.Resources.CountryCode, "44", true) == 0)
            {
                return MapUKRatingToMaster(publisherRatingId);
            }
            else if (string.Compare(ElvaRia.Resources.CountryCode, "64", true) == 0)
            {
                return MapNZRatingToMaster(publisherRatingId);
            }
            else if (string.Compare(ElvaRia.Resources.CountryCode, "27", true) == 0)
            {
                return MapZARatingToMaster(publisherRatingId);
            }
            // Any country code other than the four handled yields 0, which no table returns.
            return 0;
        }

        private static ulong MapAURatingToMaster(int publisherRatingId)
        {
            // IDs 1 to 5 map to 55+ID, so 3 gives 58. ID 6 gives 61, and 7, 0, negatives or
            // anything above 7 give 55.
            ulong masterRating = 55; //#M. AU - 1;
            switch (publisherRatingId)
            {
                case 1:
                    masterRating = 56; //#M. AU - 2
                    break;
                case 2:
                    masterRating = 57; //#M. AU - 3
                    break;
                case 3:
                    masterRating = 58; //#M. AU - 4
                    break;
                case 4:
                    masterRating = 59; //#M. AU - 5
                    break;
                case 5:
                    masterRating = 60; //#M. AU - 6
                    break;
                case 6:
                    masterRating = 61; //#M. AU - 10
                    break;
                case 7:
                    // Case 7 repeats the default, so it behaves like an unknown ID.
                    masterRating = 55; //#M. AU - 1
                    break;
            }
            return masterRating;
        }

        private static ulong MapNZRatingToMaster(int publisherRatingId)
        {
            // ID 7 and unmatched IDs share the default. ID 3 returns 195 rather than continuing
            // the 109–114 run, and 113 is never returned.
            ulong masterRating = 108; //#M. NZ - None
            switch (publisherRatingId)
            {
                case 1:
                    masterRating = 109; //#M. NZ - G
                    break;
                case 2:
                    masterRating = 110; //#M. NZ - PG
                    break;
                case 3:
                    masterRating = 195; //#M. NZ - PGR
                    break;
                case 4:
                    masterRating = 111; //#M. NZ - M
                    break;
                case 5:
                    masterRating = 112; //#M. NZ - R13
                    break;
                case 6:
                    masterRating = 114; //#M. NZ - R16
                    break;
                case 7:
                    masterRating = 108; //#M. NZ - None
                    break;
            }
            return masterRating;
        }

        private static ulong MapUKRatingToMaster(int publisherRatingId)
        {
            // IDs 1 and 7 and every unmatched ID all return 179. Only 2 to 6 are distinct: 2 gives
            // 180, up to 6 giving 184.
            ulong masterRating = 179; //#M. UK - Unclassified
            switch (publisherRatingId)
            {
                case 1:
                    masterRating = 179; //#M. UK - Unclassified
                    break;
                case 2:
                    masterRating = 180; //#M. UK - U 
                    break;
                case 3:
                    masterRating = 181; //#M. UK - PG
                    break;
                case 4:
                    masterRating = 182; //#M. UK - 12 / 12A
                    break;
                case 5:
                    masterRating = 183; //#M. UK - 15
                    break;
                case 6:
                    masterRating = 184; //#M. UK - 18
                    break;
                case 7:
                    masterRating = 179; //#M. UK - None
                    break;
            }
            return masterRating;
        }

        private static ulong MapZARatingToMaster(int publisherRatingId)
        {
            // IDs 1 to 3 map to 150587–150589, while 150590 and 150592 are skipped. ID 7 and
            // unmatched IDs return the default.
            ulong masterRating = 150586; //#M. ZA - None
            switch (publisherRatingId)
            {
                case 1:
                    masterRating = 150587; //#M. ZA - A
                    break;
                case 2:
                    masterRating = 150588; //#M. ZA - 7 & up
                    break;
                case 3:
                    masterRating = 150589; //#M. ZA - 10PG
                    break;
                case 4:
                    masterRating = 150591; //#M. ZA - 13 & up
                    break;
                case 5:
                    masterRating = 150593; //#M. ZA - 16 & up
                    break;
                case 6:
                    masterRating = 150594; //#M. ZA - 18 & up
                    break;
                case 7:
                    masterRating = 150586; //#M. ZA - None
                    break;
            }
            return masterRating;
        }
    }
}
