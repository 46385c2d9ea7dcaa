namespace ElvaRia.ServiceModel
{
    /// <summary>A service of an application's service container, started and stopped with it.</summary>
    public interface IService
    {
        void InitializeService();

        void UninitializeService();
    }
}
