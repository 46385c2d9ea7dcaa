namespace ElvaRia.LocalCache.Common.Utils.CommandLineParser
{
    /// <summary>
    /// Option type. Used when defining command line option. e.g.: -h, -v, -v:true, -name:value
    /// </summary>
    internal enum OptionType
    {
        /// <summary>
        /// Flag takes no value, as in -h; Value carries one, as in -name:value.
        /// </summary>
        Flag,
        Value
    }
}
