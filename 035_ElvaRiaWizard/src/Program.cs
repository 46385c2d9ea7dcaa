using System;
using System.ComponentModel.Design;
using System.Windows.Forms;

namespace ElvaRia.Wizard
{
    /// <summary>
    /// Builds the service container (wizard service, message service, main form), starts each
    /// service with its Site and runs the main form through RunAppCommand.
    /// </summary>
    static class Program
    {
        [STAThread]
        static void Main()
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
        }
    }
}
