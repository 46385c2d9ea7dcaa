namespace ElvaRia.Components.Configuration
{
    /// <summary>The kind of ElvaRia installation on this machine.</summary>
    public enum InstanceTypes
    {
        Unknown,
        Server,
        Manager,
        Player
    }
}
