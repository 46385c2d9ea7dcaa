/*
 * A Windows Forms window that hosts a WPF MainViewElement and binds it to a per-window model. The
 * constructor creates a GUID model id. InitializeServices must run before the form loads: it
 * builds the service container for that id and sets the element's DataContext to the matching view
 * model. Load then runs the first record list refresh and starts the process monitor.
 */
using System;
using System.ComponentModel.Design;
using System.Windows;
using System.Windows.Forms;
using System.Windows.Forms.Integration;

using ElvaRia.Upload.Components;
using ElvaRia.Upload.Forms.Models;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
	public partial class MainView2 : System.Windows.Forms.Form, IServiceProvider
	{
		private ServiceContainer services;
		private String modelId;

		public MainView2()
		{
			InitializeComponent();
			InitializeHostedElements();

			this.modelId = Guid.NewGuid().ToString();
		}

		#region IServiceProvider Members

		object IServiceProvider.GetService(Type serviceType)
		{
			if(this.services != null)
			{
				return this.services.GetService(serviceType);
			}

			return null;
		}

		#endregion

		#region Private Methods - Objects Initialization and Release

		private void InitializeHostedElements()
		{
			MainViewElement forElement = new MainViewElement();
			this.elementHost.Child = forElement;
		}

		/// <summary>
		/// Called from Dispose in the designer half of the class. Errors from disposing the
		/// container are ignored.
		/// </summary>
		private void ReleaseResources()
		{
			try
			{
				if(this.services != null)
				{
					this.services.Dispose();
				}
			}
			catch
			{}
		}

		#endregion

		#region Initialization methods

		public void InitializeServices(IServiceProvider parentProvider)
		{
			// Later calls are ignored, so the container and the DataContext are set only once.
			if(this.services != null)
			{
				return;
			}

			String modelId = this.modelId;

			this.services = MainViewServiceProvider.CreateServices(parentProvider, modelId);
			
			IModelController modelController = this.GetService<IModelController>();
			ModelBase model = modelController.GetModel(modelId);

			IViewModelController viewModelController = this.GetService<IViewModelController>();
			ViewModelBase viewModel = viewModelController.GetViewModel(model);

			(this.elementHost.Child as FrameworkElement).DataContext = viewModel;
		}

		#endregion

		#region Event-handling methods

		/// <summary>
		/// This relies on InitializeServices having run. Before that, this form's provider returns
		/// null for every service.
		/// </summary>
		private void MainView2_Load(object sender, EventArgs e)
		{
			this.GetService<RefreshRecordListsCommand>().PerformFirstRun();
			this.GetService<IProcessMonitor>().Start();
		}

		#endregion
	}
}
