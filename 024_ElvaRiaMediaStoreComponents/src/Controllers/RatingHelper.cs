/*
 * Converts between numeric rating ids 1 to 7 and their short labels in both directions, using the
 * same table each way.
 */
namespace ElvaRia.MediaStore.Components.Controllers
{
    internal static class RatingHelper
    {
        public static string GetRatingLabel(int ratingId)
        {
            switch (ratingId)
            {
                case 1:
                    return "E";

                case 2:
                    return "G";

                case 3:
                    return "PG";

                case 4:
                    return "M";

                case 5:
                    return "MA";

                case 6:
                    return "R";

                case 7:
                    return "Unrated";

                // Any id outside 1 to 7, including 0 and negative values, falls back to "G".
                default:
                    return "G";
            }
        }

        /// <summary>
        /// Matching is exact and case-sensitive, so null, "pg" or any unknown label gives 2, the id
        /// of "G"; unknown values in either direction settle on G.
        /// </summary>
        public static int GetRatingId(string ratingLabel)
        {
            switch (ratingLabel)
            {
                case "E":
                    return 1;

                case "G":
                    return 2;

                case "PG":
                    return 3;

                case "M":
                    return 4;

                case "MA":
                    return 5;

                case "R":
                    return 6;

                case "Unrated":
                    return 7;

                default:
                    return 2;
            }
        }
    }
}
