/*
 * Contract for settings panels: load values from a parameter dictionary, then persist edits.
 */
using System.Collections.Generic;


namespace ElvaRia.Options
{
    public interface IOptionPanel
    {
        void LoadParameters(Dictionary<string, string> parameters);

        void SaveChanges();
    }
}
