/*
 * Maps a FileResolutions value to the DataLocations member with the same underlying integer,
 * falling back to DataLocations.Content when no member has that number.
 */
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Components.Controller.Database;

namespace ElvaRia.Upload.Accelerate.Clients.Extensions
{
    internal static class FileResolutionsExtension
    {
        private static DataLocations defaultLocation = DataLocations.Content;
        public static DataLocations ConvertToDataLocation(this FileResolutions resolution)
        {
            var tempIntValue = (int)resolution;
            var retVal = defaultLocation;
            // IsDefined guards the cast, since casting an int with no matching member would give
            // an unnamed enum value.
            if(System.Enum.IsDefined(typeof(DataLocations), tempIntValue))
            {
                retVal = (DataLocations)tempIntValue;
            }
            return retVal;
        }
    }
}
