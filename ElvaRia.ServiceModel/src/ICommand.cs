namespace ElvaRia.ServiceModel
{
    /// <summary>A command an application runs with an argument; it returns its result.</summary>
    public interface ICommand
    {
        object Execute(object args);
    }
}
