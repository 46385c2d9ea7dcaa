/*
 * Five regions numbered 1 to 5; no member equals zero.
 */
namespace ElvaRia
{
    public enum UserRegion
    {
        Australia = 1,
        NewZealand = 2,
        UK = 3,
        CA = 4,
        ZA = 5
    }
}
