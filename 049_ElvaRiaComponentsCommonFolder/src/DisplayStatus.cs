namespace ElvaRia.Components.CommonFolder
{
    /// <summary>
    /// Flags of IDisplayer.Status set while a share copy runs (bits apart from its 0/1/2 codes);
    /// a displayer whose Status is Canceled stops the copy.
    /// </summary>
    public static class DisplayStatus
    {
        public const int Running = 0x100;
        public const int WriteMessage = 0x200;
        public const int Canceled = 0x400;
    }
}
