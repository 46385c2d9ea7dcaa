/*
 * Declares customer lookup by activation key and by paged id range.
 */
namespace ElvaRia.License
{
    public interface ICustomRepository
    {
        CustomInfo GetCustomInfo(string key);

        CustomInfo[] GetCustomInfos(int startCustomId, int maxCount);
    }
}
