using System;
using System.ComponentModel.Design;
using System.Linq;
using System.Windows.Forms;

namespace ElvaRia.Wizard
{
    /// <summary>
    /// Builds the service container (wizard service, message service, main form), starts each
    /// service with its Site and runs the main form through RunAppCommand. Exits with 0 only when a
    /// wizard's data says it was applied (037's licence renewal reads this), otherwise with 1.
    /// </summary>
    static class Program
    {
        [STAThread]
        static int Main()
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            ServiceContainer services = new ServiceContainer();
            WizardService wizardService = new WizardService() { Site = services };
            MessageService messageService = new MessageService() { Site = services };
            MainForm mainForm = new MainForm();
            ((IObjectWithSite)mainForm).Site = services;
            services.AddService(typeof(ILogger), new TraceLogger());
            services.AddService(typeof(IWizardService), wizardService);
            services.AddService(typeof(IMessageService), messageService);
            services.AddService(typeof(MainForm), mainForm);

            // The wizards and the first page exist before the form lists and shows them.
            wizardService.InitializeService();
            mainForm.InitializeService();
            messageService.InitializeService();

            new RunAppCommand() { Site = services }.Execute(null);

            messageService.UninitializeService();
            mainForm.UninitializeService();
            wizardService.UninitializeService();
            return wizardService.Wizards.Any(w => w.Data != null && w.Data.Applied) ? 0 : 1;
        }
    }
}
