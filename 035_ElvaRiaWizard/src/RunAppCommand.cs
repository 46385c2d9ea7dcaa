/*
 * A command that resolves the main form from its site and runs the message loop on it. It returns
 * null once that form closes.
 */
using ElvaRia.ServiceModel;
using System.Windows.Forms;

namespace ElvaRia.Wizard
{
    public class RunAppCommand : ObjectWithSite, ICommand
    {
        #region ICommand 成员

        public object Execute(object args)
        {
            Application.Run(base.Site.GetRequiredService<MainForm>());
            return null;
        }

        #endregion
    }
}
