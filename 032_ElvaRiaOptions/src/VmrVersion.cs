/*
 * VMR version codes, including EVR as 10, in the Options namespace.
 */
namespace ElvaRia.Options
{
    enum VmrVersion
    {
        VMR7 = 7,
        VMR9 = 9,
        EVR = 10
    }
}
