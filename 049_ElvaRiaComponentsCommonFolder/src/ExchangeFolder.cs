/*
 * Exposes the Exchange folder as one shared IFolder with a name from resources and the relative
 * path "Exchange". IsEnabled is true only when both the library's EnableNewExchange option and the
 * EnableExchange setting are on, and both are read on each call.
 */
using System.Linq.Expressions;
using ElvaRia.Components.CommonFolder;
using ElvaRia.Components.Configuration;

namespace ElvaRia.Components.CommonFolder
{
    public class ExchangeFolder : IFolder
    {
         private ExchangeFolder()
        {
            
        }

        public static readonly ExchangeFolder Instance = new ExchangeFolder();

        #region IFolder Members
        

        public string Name
        {
            get { return Properties.Resources.ExchangeFolderName; }
        }

        public bool IsEnabled
        {
            get {
                    return Components.Configuration.CConfig.Library.EnableNewExchange && Settings.Default.EnableExchange; 
               }
        }

        public string Path
        {
            get { return "Exchange"; }
        }
        #endregion
    }
}
