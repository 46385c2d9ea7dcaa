/*
 * Looks up a media rating's title by ID in Resources.AllMediaRatings, which parses the Ratings
 * resource once and caches it.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElvaRia
{
    public class RatingUtils
    {
        /// <summary>
        /// Get String for a sinlge rating ID
        /// </summary>
        /// <param name="ratingID"></param>
        /// <returns></returns>
        public static string RatingStringByID(int ratingID)
        {
            // Stays empty when the list is null or no ID matches. With duplicate IDs, the first
            // match's title is returned.
            string ratingTitle = "";
            List<ElvaRia.Rating> ratingList = ElvaRia.Resources.AllMediaRatings;

            if (ratingList != null)
            {

                ElvaRia.Rating rating = (from o in ratingList
                                           where o.ID == ratingID
                                           select o).FirstOrDefault();

                if (rating != null)
                {
                    ratingTitle = rating.Title;
                }
            }
            return ratingTitle;
        }
    }
}
