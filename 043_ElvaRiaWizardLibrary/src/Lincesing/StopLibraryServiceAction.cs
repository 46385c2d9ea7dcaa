/*
 * Saves the Library Server service status in the model and stops the service if it is running.
 * Rollback restarts it only in that case, and StartLibraryServiceAction reads the same saved
 * status.
 */
using System.ServiceProcess;

namespace ElvaRia.Wizard.Library.Lincesing
{
    public class StopLibraryServiceAction : ObjectWithSite, IAction
    {
        #region IAction Members

        public void Execute(IWizardData data)
        {
            var controller = new ServiceController(ServiceNames.LibraryServer);
            ((ActivateModel) data).ElvaRiaLibraryServiceStatus = controller.Status;
            if (controller.Status == ServiceControllerStatus.Running)
                WindowsServiceHelper.StopService(ServiceNames.LibraryServer, Site);
        }

        public void Rollback(IWizardData data)
        {
            var model = (ActivateModel) data;
            if (model.ElvaRiaLibraryServiceStatus == ServiceControllerStatus.Running)
                WindowsServiceHelper.StartService(ServiceNames.LibraryServer, Site);
        }

        #endregion
    }
}
