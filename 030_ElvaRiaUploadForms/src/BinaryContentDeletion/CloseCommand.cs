/*
 * Closes a Windows Forms window through a WPF ICommand. Execute finds the Form from its parameter:
 * the parameter itself, a service from it, or a service from this command's own container, which
 * chains to the provider given to the constructor. A nonzero executeAccessToken marks an Execute
 * in progress, so CanExecute reports false until ReturnAccess resets it.
 */
using System;
using System.ComponentModel.Design;
using System.Windows.Forms;
using System.Windows.Threading;

using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
	/// <summary>
	/// Defines the mechanism to close a form.
	/// </summary>
	internal class CloseCommand : System.Windows.Input.ICommand, IDisposable, IServiceProvider
	{
		private Boolean disposed = false;
		private ServiceContainer services;

		#region ICommand Members

		event EventHandler System.Windows.Input.ICommand.CanExecuteChanged
		{
			add
			{
				this.canExecuteChangedEventHandler += value;
			}
			remove
			{
				this.canExecuteChangedEventHandler -= value;
			}
		}

		Boolean System.Windows.Input.ICommand.CanExecute(Object parameter)
		{
			// CanExecute is true only while no Execute holds the access token.
			if(this.executeAccessToken != 0)
			{
				return false;
			}

			return true;
		}

		void System.Windows.Input.ICommand.Execute(Object parameter)
		{
			// If the token cannot be taken, the call does nothing. The finally block returns the
			// token even when the Form lookup throws.
			if(ThreadSafeAccessor.AcquireAccess(ref this.executeAccessToken, 0) == false)
			{
				return;
			}

			try
			{
				Form window = this.GetService<Form>(parameter);

				if(window == null)
				{
					throw new ArgumentException("Cannot find Form object.");
				}

				// The close is wrapped in an Action and passed to Dispatch rather than called
				// directly. The token is returned once Dispatch comes back.
				new Action(() =>
				{
					window.Close();
				}).Dispatch();
			}
			finally
			{
				ThreadSafeAccessor.ReturnAccess(ref this.executeAccessToken);
			}
		}

		#endregion

		private EventHandler canExecuteChangedEventHandler;
		private Int32 executeAccessToken;


		#region Public Methods

		public CloseCommand(IServiceProvider parentProvider)
		{
			this.services = new ServiceContainer(parentProvider);

			this.executeAccessToken = 0;
		}

		#endregion

		~CloseCommand()
		{
			this.Dispose(false);
		}

		/// <summary>
		/// The lookup tries the parameter itself if it is a T, then the parameter as a service
		/// provider, then this command's own services. It yields null if none of them has a T.
		/// </summary>
		private T GetService<T>(Object parameter)
			where T : class
		{
			if(parameter is T)
			{
				return parameter as T;
			}

			T result = default(T);

			IServiceProvider serviceProvider = parameter as IServiceProvider;

			if(serviceProvider != null)
			{
				result = serviceProvider.GetService<T>();
			}

			if(result == null)
			{
				result = this.GetService<T>();
			}

			return result;
		}
		
		#region IDisposable Methods
		
		public void Dispose()
		{
	        this.Dispose(true);
        	GC.SuppressFinalize(this);
		}
		
		protected virtual void Dispose(Boolean disposing)
		{
			if(this.disposed == false)
			{
				try
				{
					this.services.Dispose();
				}
				catch
				{}

				this.disposed = true;
			}
		}

		#endregion

		#region IServiceProvider Members

		Object IServiceProvider.GetService(Type serviceType)
		{
			if(this.services != null)
			{
				return this.services.GetService(serviceType);
			}

			return null;
		}

		#endregion
	}
}
