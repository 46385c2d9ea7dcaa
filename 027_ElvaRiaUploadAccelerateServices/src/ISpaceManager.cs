/*
 * Contract to check whether enough space remains and to free some up.
 */
namespace ElvaRia.Upload.Accelerate.Services
{
    internal interface ISpaceManager
    {
        bool IsEnoughSpace();

        void FreeUpSpace();
    }
}
