/*
 * Stages and outcomes of a conversion, numbered as powers of two without the Flags attribute.
 */
namespace ElvaRia.Upload.Forms.Controller
{
    internal enum ConversionStatus
    {
        Starting = 1,
        Analyzing = 2,
        Converting = 4,
        Failed = 8,
        Cancelled = 16,
        Converted = 32,
    }
}
