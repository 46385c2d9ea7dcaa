/*
 * Base for handlers that hold child handlers and forward each request to one of them. CanHandle
 * asks the children in list order and records the first that accepts in state.Handler. Handle then
 * calls that recorded handler, running the check itself first when nothing is recorded. Derived
 * classes supply the children through CreateRequestSocketHandlers, which runs once, on first use,
 * and they share services through a ServiceContainer chained to the parent provider. Disposal
 * disposes each child that implements IDisposable, then the service container.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Threading;

namespace ElvaRia.Library.Components.Host.Controllers.HttpWebRequests
{
    internal abstract class HttpRequestSocketHandlerContainerBase : IDisposable, IServiceProvider, IRequestSocketHandler
    {
        #region IDisposable Members

        bool disposed = false;

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    // IsValueCreated is checked first so that disposing never triggers creation of
                    // the children.
                    if (this.requestSocketHandlers != null && this.requestSocketHandlers.IsValueCreated)
                    {
                        List<IRequestSocketHandler> handlers = this.requestSocketHandlers.Value;
                        if(handlers != null) {
                            this.DisposeHandlers(handlers);
                        }
                    }
                }
                catch
                {
                    // Do nothing.
                }
                finally
                {
                    this.requestSocketHandlers = null;
                }



                try
                {
                    if(this.services != null) {
                        try {
                            this.services.Dispose();
                        }
                        catch {
                            // Do nothing.
                        }
                        finally {
                            this.services = null;
                        }
                    }
                }
                catch
                {
                    // Do nothing.
                }

                this.disposed = true;
            }
        }

        #endregion


        #region IServiceProvider Members

        protected ServiceContainer services;

        object IServiceProvider.GetService(Type serviceType)
        {

            if (this.services != null) return this.services.GetService(serviceType);
            return null;
        }

        #endregion

        #region IRequestSocketHandler Members

        bool IRequestSocketHandler.CanHandle(RequestSocketState state)
        {
            return this.CanHandleRequest(state);
        }

        void IRequestSocketHandler.Handle(RequestSocketState state)
        {
            // When an earlier check already recorded a handler, the check is not repeated and the
            // recorded handler is called directly.
            if (state.Handler == null)
            {
                IRequestSocketHandler thisHandler = this;
                if (!thisHandler.CanHandle(state))
                {
                    // When no child accepts the request, ArgumentException is thrown with the
                    // request's initial instruction in the message.
                    throw new ArgumentException("Cannot handle request. " + state.InitialData.Instruction);
                }
            }
            state.Handler.Handle(state);
        }
        #endregion

        #region Properties

        protected Lazy<List<IRequestSocketHandler>> requestSocketHandlers;

        protected abstract List<IRequestSocketHandler> CreateRequestSocketHandlers();

        #endregion

        #region Constructor & Destructor

        public HttpRequestSocketHandlerContainerBase(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            // ExecutionAndPublication makes concurrent first requests build the list only once,
            // and all of them see the same list.
            this.requestSocketHandlers = new Lazy<List<IRequestSocketHandler>>(
                () => {
                    return this.CreateRequestSocketHandlers();
                },
                LazyThreadSafetyMode.ExecutionAndPublication);
        }

        ~HttpRequestSocketHandlerContainerBase()
        {
            this.Dispose(false);
        }

        #endregion

        protected virtual bool CanHandleRequest(RequestSocketState state) {

            // Children are asked in list order, so when two accept the same request the earlier
            // one wins.
            List<IRequestSocketHandler> handlers = this.requestSocketHandlers.Value;
            foreach (IRequestSocketHandler handler in handlers)
            {
                if(handler.CanHandle(state))
                {
                    // An existing handler is never overwritten. When a child is itself a
                    // container, its own check runs first and records its matching child.
                    // state.Handler therefore ends up as the innermost handler, and Handle calls
                    // it without passing back through the containers.
                    if(state.Handler == null)
                    {
                        state.Handler = handler;
                    }
                    return true;
                }
            }
            return false;
        }

        // Utils

        private void DisposeHandlers(List<IRequestSocketHandler> handlers)
        {
            // Each child is disposed in its own try so one failing child does not stop the rest,
            // and the list is emptied afterwards.
            foreach (IRequestSocketHandler handler in handlers)
            {
                try
                {
                    IDisposable disposable = handler as IDisposable;
                    if (disposable != null)
                    {
                        disposable.Dispose();
                    }
                }
                catch
                {
                    // Do nothing.
                }
            }
            handlers.Clear();
        }

    }
}
