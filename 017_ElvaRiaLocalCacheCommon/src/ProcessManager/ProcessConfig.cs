namespace ElvaRia.LocalCache.Common.ProcessManager
{
    public class ProcessConfig
    {
        public string ProcessName { get; set; }
        public string Arguments { get; set; }
    }
}
