using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Linq;
using CaptureAndConvert.Utilities;

namespace ElvaRia.Wizard.Library
{
    /// <summary>
    /// A page that runs the actions of its settings (&lt;action type="..."/&gt; elements: IAction types by
    /// assembly-qualified name) in order on a worker thread when it becomes active. When an action fails or the user cancels, the actions run so far (the failing one
    /// included) are rolled back in reverse order and OnFailed or OnCancel is called; then the page
    /// closes to the next page, whose IsEnlist decides from the data what is shown.
    /// </summary>
    public class StandardActionPage : WizardPageTemplate
    {
        private readonly List<Type> _actionTypes = new List<Type>();
        private readonly Button CancelButton;
        private IWizardData _data;
        private Thread _worker;

        public StandardActionPage()
        {
            CancelButton = new Button { Name = "CancelButton", Text = "Cancel", AutoSize = true };
            CancelButton.Click += CancelButton_Click;
            ButtonsPanel.Controls.Add(CancelButton);
        }

        public override void LoadSettings(XElement settings)
        {
            XNamespace ns = Consts.WizardNamespace;
            _actionTypes.Clear();
            foreach (XElement action in settings.Elements(ns + "action"))
                _actionTypes.Add(Type.GetType((string)action.Attribute("type"), true));
            base.LoadSettings(settings);
        }

        public override void LoadData(IWizardData data)
        {
            _data = data;
            base.LoadData(data);
        }

        public override void OnActive()
        {
            base.OnActive();
            CancelButton.Enabled = true;
            // The worker ends on the UI thread (Invoke), so it starts once the page has its window.
            if (IsHandleCreated)
                StartWorker();
            else
                HandleCreated += StartWorkerOnce;
        }

        private void StartWorkerOnce(object sender, EventArgs e)
        {
            HandleCreated -= StartWorkerOnce;
            StartWorker();
        }

        private void StartWorker()
        {
            _worker = ThreadFactory.CreateThread(Run);
            _worker.Start();
        }

        /// <summary>
        /// The worker: runs the actions, then hands the outcome to the UI thread.
        /// </summary>
        private void Run()
        {
            Exception failure = null;
            bool cancelled = false;
            try
            {
                ExecuteActions();
            }
            catch (ThreadAbortException)
            {
                Thread.ResetAbort();
                cancelled = true;
            }
            catch (Exception e)
            {
                failure = e;
            }
            Invoke(new MethodInvoker(() =>
            {
                if (cancelled)
                    OnCancel();
                else if (failure != null)
                    OnFailed(failure);
                OnClosed(WellknownPages.Next);
            }));
        }

        /// <summary>
        /// Runs the actions in order, each with the wizard's services as its Site; rolls back the
        /// ones run so far when one throws or the thread is aborted (the rollback runs in a finally
        /// block, so an abort does not cut it short).
        /// </summary>
        protected virtual void ExecuteActions()
        {
            var executed = new Stack<IAction>();
            bool completed = false;
            try
            {
                foreach (Type type in _actionTypes)
                {
                    var action = (IAction)Activator.CreateInstance(type);
                    if (action is IObjectWithSite)
                        ((IObjectWithSite)action).Site = Services;
                    executed.Push(action);
                    action.Execute(_data);
                }
                completed = true;
            }
            finally
            {
                if (!completed)
                    Rollback(executed);
            }
        }

        private void Rollback(Stack<IAction> executed)
        {
            var logger = Services.GetService<ILogger>();
            while (executed.Count > 0)
            {
                IAction action = executed.Pop();
                try
                {
                    action.Rollback(_data);
                }
                catch (Exception e)
                {
                    logger.SafeLogError("Actions", e, "Rollback of {0} failed.", action.GetType().Name);
                }
            }
        }

        protected virtual void OnFailed(Exception e)
        {
            Services.GetService<ILogger>().SafeLogError("Actions", e, "The actions of page {0} failed.", Name);
        }

        protected virtual void OnCancel()
        {
            Services.GetService<ILogger>().SafeLogWarning("Actions", "The actions of page {0} were cancelled.", Name);
        }

        private void CancelButton_Click(object sender, EventArgs e)
        {
            if (_worker != null && _worker.IsAlive && Services.GetRequiredService<IMessageService>().ShowCancelWarnning() == DialogResult.OK)
            {
                CancelButton.Enabled = false;
                _worker.Abort();
            }
        }
    }
}
