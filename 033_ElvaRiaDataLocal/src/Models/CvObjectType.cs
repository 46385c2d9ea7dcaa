/*
 * Numeric codes for content kinds; every value is explicit, and 2 is unassigned.
 */
using System;

namespace ElvaRia.Data.Local.Models
{
    /// <summary>
    /// ElvaRia Type.
    /// </summary>
    public enum CvObjectType
    {
        Undefined = 0,
        Video = 1,
        Audio = 3,
        ImageCollection = 4,
        LearningObject = 5,
        PodcastEpisodes = 6
    }
}
