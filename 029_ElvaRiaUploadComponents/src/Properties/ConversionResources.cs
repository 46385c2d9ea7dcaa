namespace ElvaRia.Upload.Components.Properties
{
    /// <summary>
    /// The built-in Windows Media conversion profiles (.prx) that CvProfileManager writes when none is
    /// configured. The shipped profile files are not in the tree; each is given in its plainest form,
    /// an empty profile element named after the file.
    /// </summary>
    internal static class ConversionResources
    {
        internal static string cbr128 => "<profile version=\"589824\" name=\"cbr128\" description=\"\"></profile>";

        internal static string cbr128_14_9 => "<profile version=\"589824\" name=\"cbr128_14_9\" description=\"\"></profile>";

        internal static string cbr128_wide => "<profile version=\"589824\" name=\"cbr128_wide\" description=\"\"></profile>";
    }
}
