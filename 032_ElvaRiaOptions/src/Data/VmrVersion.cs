/*
 * Numeric VMR version codes stored in the DVR registry settings.
 */
namespace ElvaRia.Options.Data
{
    enum VmrVersion
    {
        VMR7 = 7,
        VMR9 = 9
    }
}
