/*
 * Builds a progress view fed by four single-stage progress displayers that are grouped under one
 * multiple displayer, then drives it from a thread-pool worker while the view runs on the calling
 * thread. The worker waits one second and sets the view model's title and message. It then fills
 * each displayer in turn from 1% to 100% with its own stage message, and finally reports
 * "Finished". Every update from the worker goes through UiInvokeExtensioncs.Dispatch rather than
 * touching the objects directly from the pool thread. The worker is queued before Application.Run
 * because Run blocks the calling thread until the view closes.
 */
using System;
using System.Threading;
using System.Windows.Forms;

using ElvaRia.Upload.Components;

using ElvaRia.Upload.Forms;
using ElvaRia.Upload.Forms.Samples;
using ElvaRia.Upload.Forms.ViewModels;
using ElvaRia.Upload.Forms.Views;

// LibraryTraditionalProgressViewSample
//
// This class is to sample the use of LibraryTraditionalProgressView class.
//
// Written      : 10/12/2008 (Wednesday)
// Last Modified    : 10/12/2008 (Wednesday)
namespace ElvaRia.Upload.Forms.Samples
{
    class LibraryTraditionalProgressViewSample
    {
        public static void ShowProgressTestForm()
        {
            // All four stage displayers are registered on this one object, and the view model
            // receives this object rather than the single ones.
            MultipleProgressDisplayer hdlMuiltipleProgressDisplayer = new MultipleProgressDisplayer() { LinkMessage = true };

            SingleProgressDisplayer hdlSingleProgressDisplayer_1 = new SingleProgressDisplayer();
            // A new Guid per call gives each displayer its own key in the multiple displayer.
            hdlMuiltipleProgressDisplayer.AddDisplayer(Guid.NewGuid().ToUpper(), hdlSingleProgressDisplayer_1);

            SingleProgressDisplayer hdlSingleProgressDisplayer_2 = new SingleProgressDisplayer();
            hdlMuiltipleProgressDisplayer.AddDisplayer(Guid.NewGuid().ToUpper(), hdlSingleProgressDisplayer_2);

            SingleProgressDisplayer hdlSingleProgressDisplayer_3 = new SingleProgressDisplayer();
            hdlMuiltipleProgressDisplayer.AddDisplayer(Guid.NewGuid().ToUpper(), hdlSingleProgressDisplayer_3);

            SingleProgressDisplayer hdlSingleProgressDisplayer_4 = new SingleProgressDisplayer();
            hdlMuiltipleProgressDisplayer.AddDisplayer(Guid.NewGuid().ToUpper(), hdlSingleProgressDisplayer_4);

            LibraryTraditionalProgressViewModel hdlLibraryTraditionalProgressViewModel = new LibraryTraditionalProgressViewModel();
            // The view model reaches the four stages only through this multiple displayer.
            hdlLibraryTraditionalProgressViewModel.SetProgressDisplayer(hdlMuiltipleProgressDisplayer);

            LibraryTraditionalProgressView hdlLibraryTraditionalProgressView = new LibraryTraditionalProgressView() { ViewModel = hdlLibraryTraditionalProgressViewModel };
            hdlLibraryTraditionalProgressView.SetBaseForm();

            ThreadPool.QueueUserWorkItem(new WaitCallback(
                delegate
                {
                    // The one-second pause happens on the pool thread, before the first title
                    // update is dispatched.
                    Thread.Sleep(1000);

                    UiInvokeExtensioncs.Dispatch(new Action(
                        () => 
                        {
                            hdlLibraryTraditionalProgressViewModel.Title = "Progress Test";
                            hdlLibraryTraditionalProgressViewModel.ProgressMessage = "No message";
                        }));

                    // One variable is reused for all four stages, and each loop points it at the
                    // next displayer before its updates begin.
                    IProgressDisplayer hdlIProgressDisplayer = null;

                    hdlIProgressDisplayer = hdlSingleProgressDisplayer_1;
                    for (int i = 0; i < 100; i++)
                    {
                        UiInvokeExtensioncs.Dispatch(new Action(
                            () =>
                            {
                                hdlIProgressDisplayer.Message = "Preparing...";
                                // Progress is a fraction, not a percentage: i runs from 0 to 99,
                                // so the first pass gives 1/100 = 0.01 and the last gives 100/100
                                // = 1.0.
                                hdlIProgressDisplayer.Progress = (double)(i + 1) / (double)100;
                            })); 

                        // 100 steps of 100 ms make each stage last about ten seconds, so the four
                        // stages take roughly forty seconds after the first second's wait.
                        Thread.Sleep(100);
                    }

                    // Second stage, which starts only after the first displayer has been sent 1.0.
                    hdlIProgressDisplayer = hdlSingleProgressDisplayer_2;
                    for (int i = 0; i < 100; i++)
                    {
                        UiInvokeExtensioncs.Dispatch(new Action(
                            () =>
                            {
                                hdlIProgressDisplayer.Message = "Copying...";
                                hdlIProgressDisplayer.Progress = (double)(i + 1) / (double)100;
                            }));

                        Thread.Sleep(100);
                    }

                    hdlIProgressDisplayer = hdlSingleProgressDisplayer_3;
                    for (int i = 0; i < 100; i++)
                    {
                        UiInvokeExtensioncs.Dispatch(new Action(
                            () =>
                            {
                                hdlIProgressDisplayer.Message = "Converting...";
                                hdlIProgressDisplayer.Progress = (double)(i + 1) / (double)100;
                            }));

                        Thread.Sleep(100);
                    }

                    hdlIProgressDisplayer = hdlSingleProgressDisplayer_4;
                    for (int i = 0; i < 100; i++)
                    {
                        UiInvokeExtensioncs.Dispatch(new Action(
                            () =>
                            {
                                hdlIProgressDisplayer.Message = "Importing...";
                                hdlIProgressDisplayer.Progress = (double)(i + 1) / (double)100;
                            }));

                        Thread.Sleep(100);
                    }

                    // Runs after the fourth stage reaches 1.0, and sets the title to the same text
                    // again alongside the final message.
                    UiInvokeExtensioncs.Dispatch(new Action(
                        () =>
                        {
                            hdlLibraryTraditionalProgressViewModel.Title = "Progress Test";
                            hdlLibraryTraditionalProgressViewModel.ProgressMessage = "Finished";
                        }));
                }));

            // Blocks the calling thread until the view closes, while the queued worker runs
            // alongside it.
            Application.Run(hdlLibraryTraditionalProgressView);
        }
    }
}
