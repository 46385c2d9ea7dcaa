/*
 * Holds numeric codes for content licences and licence subtypes as static fields; the values 33
 * and 34 equal the keys ContentRepository uses for the CVDLPrimary_2 libraries and for
 * AU-CurriculumLibraryPlusSecondary.
 */
namespace ElvaRia.License
{
    internal class ContentLicences
    {
        public static int GETTY_IMAGES = 20;
        public static int ELVARIA_PRIMARY_COLLECTION = 33;
        public static int CURRICULUM_LIBRARY_PLUS_SECONDARY = 34;
        public static int LICENCE_SUB_TYPE_PRIMARY = 1;
        public static int LICENCE_SUB_TYPE_SECONDARY = 2;
        public static int LICENCE_SUB_TYPE_TERTIARY = 3;
    }
}
