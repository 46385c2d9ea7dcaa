/*
 * Windows Forms dialog that hosts a WPF MainViewElement in an ElementHost and wires it to
 * services, commands, models and a view model. The constructor builds the form and places the WPF
 * element. InitializeServices must then be called with a parent provider: it creates the service
 * container, reads the server settings, builds the two models and sets the view model as the
 * element's DataContext. On Load the RefreshCommand runs once, and Dispose releases the container.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Windows.Forms;
using ElvaRiaPackageUtil;
using XPTable.Editors;
using ElvaRia.Upload.Forms.ServerConnection.Controllers;
using ElvaRia.Upload.Forms.ViewModels;
using ElvaRia.Upload.Forms.ServerConnection.Views;

namespace ElvaRia.Upload.Forms.ServerConnection.Views
{
    public class MainView : Form, System.IServiceProvider
    {
        /// <summary>
        /// Null until InitializeServices runs; GetService and ReleaseResources both check for null.
        /// </summary>
        private ServiceContainer services;
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Integration.ElementHost elementHost;

        #region IServiceProvider インターフェイスメンバ

        /// <summary>
        /// Explicit interface member that returns null before InitializeServices has created the
        /// container and otherwise defers to the container.
        /// </summary>
        object System.IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }

            return null;
        }

        #endregion
    
        /// <summary>
        /// Order matters here. InitializeComponent creates elementHost with no child, and
        /// InitializeHostedElements then gives it the WPF element that InitializeServices later
        /// casts to FrameworkElement.
        /// </summary>
        public MainView()
        {
            this.InitializeComponent();

            this.InitializeHostedElements();
        }

        private void InitializeHostedElements()
        {
            MainViewElement mainView = new MainViewElement();

            this.elementHost.Child = mainView;
        }

        /// <summary>
        /// Any exception from disposing the container is caught and dropped, so Dispose still goes
        /// on to base.Dispose.
        /// </summary>
        private void ReleaseResources()
        {
            try
            {
                if (this.services != null)
                {
                    this.services.Dispose();
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Must run after construction and before the form loads. It wraps the shared
        /// BasicServiceProvider.Services in a new container, which the explicit GetService then
        /// answers from.
        /// </summary>
        public void InitializeServices(System.IServiceProvider parentProvider)
        {
            BasicServiceProvider.InitializeServices(parentProvider);
            
            this.services = new ServiceContainer(BasicServiceProvider.Services);
            
            Guid id = BasicServiceProvider.ServiceGuid;
            bool isLocalServer;
            bool remoteAdminAlllowed = false;
            string serverName = null;
            string serverAddress = null;
            
            IPublisherSettingManager publisherSettingManager = this.GetService<IPublisherSettingManager>();
            IServerSettingManager serverSettingManager = this.GetService<IServerSettingManager>();
            
            // サーバサイドかどうかによってコマンドを有効にする
            isLocalServer = publisherSettingManager.IsLocalServer();

            // The remote admin setting is read only for a local server. For a remote server,
            // remoteAdminAlllowed stays false, so the network access parameter gets LocalServer
            // false and RemoteAdminAllowed false.
            if (isLocalServer)
            {
                remoteAdminAlllowed = serverSettingManager.GetAllowRemoteAdmin();
            }

            // サーバ名設定と、サーバアドレス設定をパラメータに設定する
            serverName = serverSettingManager.GetServerName();
            // The name and address are read whether the server is local or not, and they go only
            // into the server status model parameter.
            serverAddress = serverSettingManager.GetServerAddress();
            
            // 保存成功後のアクションを設定
            Action acceptAction = 
                () =>
                {
                    // DialogResult is set before Close, so the code that shows the dialog sees OK;
                    // the cancel action does the same with Cancel.
                    this.DialogResult = System.Windows.Forms.DialogResult.OK;
                    this.Close();
                };

            Action cancelAction =
                () =>
                {
                    this.DialogResult = System.Windows.Forms.DialogResult.Cancel;
                    this.Close();
                };
            
            //Command
            ElvaRia.Upload.Forms.ServerConnection.Commands.AcceptCommand acceptCommand = this.GetService<ElvaRia.Upload.Forms.ServerConnection.Commands.AcceptCommand>();
            // Only the accept and cancel commands get close actions. The apply, browse and refresh
            // commands are fetched and passed straight to the view model controller.
            acceptCommand.RegisterCloseAction(acceptAction);

            ElvaRia.Upload.Forms.ServerConnection.Commands.CancelCommand cancelCommand = this.GetService<ElvaRia.Upload.Forms.ServerConnection.Commands.CancelCommand>();
            cancelCommand.RegisterCloseAction(cancelAction);

            ElvaRia.Upload.Forms.ServerConnection.Commands.ApplyCommand applyCommand = this.GetService<ElvaRia.Upload.Forms.ServerConnection.Commands.ApplyCommand>();
            ElvaRia.Upload.Forms.ServerConnection.Commands.BrowseDirectoryCommand browseDirectoryCommand = this.GetService<ElvaRia.Upload.Forms.ServerConnection.Commands.BrowseDirectoryCommand>();
            ElvaRia.Upload.Forms.ServerConnection.Commands.BrowseFileCommand browseFileCommand = this.GetService<ElvaRia.Upload.Forms.ServerConnection.Commands.BrowseFileCommand>();
            ElvaRia.Upload.Forms.ServerConnection.Commands.RefreshCommand refreshCommand = this.GetService<ElvaRia.Upload.Forms.ServerConnection.Commands.RefreshCommand>();

            //Models
            ElvaRia.Upload.Forms.ServerConnection.ModelControllers.NetworkAccessModelController networkAccessModelController = this.GetService<ElvaRia.Upload.Forms.ServerConnection.ModelControllers.NetworkAccessModelController>();
            // CreateModel's result is cast to the concrete model type, so a differently typed
            // result would throw InvalidCastException here.
            ElvaRia.Upload.Forms.ServerConnection.Models.NetworkAccessModel networkAccessModel = (ElvaRia.Upload.Forms.ServerConnection.Models.NetworkAccessModel)networkAccessModelController.CreateModel(new ElvaRia.Upload.Forms.ServerConnection.ModelControllers.NetworkAccessModelController.Parameter()
            {
                Id = id,
                LocalServer = isLocalServer,
                RemoteAdminAllowed = remoteAdminAlllowed
            });

            ElvaRia.Upload.Forms.ServerConnection.ModelControllers.ServerStatusModelController serverStatusModelController = this.GetService<ElvaRia.Upload.Forms.ServerConnection.ModelControllers.ServerStatusModelController>();
            ElvaRia.Upload.Forms.ServerConnection.Models.ServerStatusModel serverStatusModel = (ElvaRia.Upload.Forms.ServerConnection.Models.ServerStatusModel)serverStatusModelController.CreateModel(new ElvaRia.Upload.Forms.ServerConnection.ModelControllers.ServerStatusModelController.Parameter()
            {
                Id = id,
                LocalServer = isLocalServer,
                ServerAddress = serverAddress,
                ServerName = serverName
            });

            //ViewModels
            IViewModelController mainViewViewModelController = this.GetService<IViewModelController>();
            ElvaRia.Upload.Forms.ServerConnection.ViewModelControllers.MainViewViewModelController.Parameter parameter = new ElvaRia.Upload.Forms.ServerConnection.ViewModelControllers.MainViewViewModelController.Parameter()
            {
                BrowseDirectoryCommand = browseDirectoryCommand,
                BrowseFileCommand = browseFileCommand,
                Id = id,
                LocalServer = isLocalServer,
                AcceptCommand = acceptCommand,
                ApplyCommand = applyCommand,
                CancelCommand = cancelCommand,
                NetworkAccessModel = networkAccessModel,
                RefreshCommand = refreshCommand,
                ServerStatusModel = serverStatusModel,
            };

            // The result becomes the DataContext of the element placed by the constructor; the
            // cast requires that child to be a WPF FrameworkElement.
            var viewModel  = mainViewViewModelController.CreateViewModel(parameter);
            
            ((System.Windows.FrameworkElement)this.elementHost.Child).DataContext = viewModel;


            // For a non-local server the form's outer Height is set to 570 pixels; a local server
            // keeps the size set in InitializeComponent.
            if (!isLocalServer)
            {
                this.Height = 570;
              
            }
        }

        /// <summary>
        /// Looks up the RefreshCommand and runs it with a null parameter, so it relies on
        /// InitializeServices having filled the container first.
        /// </summary>
        private void RefreshServerStatus()
        {
            ElvaRia.Upload.Forms.ServerConnection.Commands.RefreshCommand refreshCommand = this.GetService<ElvaRia.Upload.Forms.ServerConnection.Commands.RefreshCommand>();
            refreshCommand.Execute(null);
        }

        private void MainView_Load(object sender, EventArgs e)
        {
            RefreshServerStatus();
        }

        /// <summary>
        /// Disposes components only when disposing is true, but releases the service container in
        /// both cases before the base class disposes.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && this.components != null)
            {
                this.components.Dispose();
            }
            this.ReleaseResources();
            base.Dispose(disposing);
        }

        /// <summary>
        /// The ElementHost fills a fixed dialog with a 488 by 564 client area, and Load is hooked
        /// to MainView_Load here.
        /// </summary>
        private void InitializeComponent()
        {
            this.elementHost = new System.Windows.Forms.Integration.ElementHost();
            this.SuspendLayout();
            // 
            // elementHost
            // 
            this.elementHost.BackColor = System.Drawing.Color.White;
            this.elementHost.Dock = System.Windows.Forms.DockStyle.Fill;
            this.elementHost.Location = new System.Drawing.Point(0, 0);
            this.elementHost.Name = "elementHost";
            this.elementHost.Size = new System.Drawing.Size(488, 564);
            this.elementHost.TabIndex = 1;
            this.elementHost.Text = "host";
            this.elementHost.Child = null;
            //
            // MainView
            //
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSize = true;
            this.ClientSize = new System.Drawing.Size(488, 564);
            this.Controls.Add(this.elementHost);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.Name = "MainView";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "ElvaRia Publisher Service Details";
            this.Load += new System.EventHandler(this.MainView_Load);
            this.ResumeLayout(false);
        }
    }
}
