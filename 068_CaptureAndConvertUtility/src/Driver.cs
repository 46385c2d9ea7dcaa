using System;

namespace CaptureAndConvertUtility
{
    class Driver
    {
        /// <summary>
        /// The function used by conversion. Which doesn't need the user input any more..
        /// </summary>
        /// <param name="args">Command</param>
        static void Main(string[] args)
        {
            // Registered first, so failures outside the try below still reach the console. The
            // handler does not prevent the process from ending.
            AppDomain.CurrentDomain.UnhandledException += new UnhandledExceptionEventHandler(CurrentDomain_UnhandledException);
            
            try
            {
                // Initialize the log manager
                try
                {
                    // Creating the instances runs each logger's static setup before
                    // InitializeLogger; CvLog sets its category there.
                    CvLog cvlog = new CvLog();
                    ElvaRia.Upload.Components.CvLog uplog = new ElvaRia.Upload.Components.CvLog();
                    ElvaRiaPackageUtil.CvLog cvPackageLog = new ElvaRiaPackageUtil.CvLog();
                    CvLog.InitializeLogger();
                    // Both libraries then write through this program's single logger. A setup
                    // failure is printed and the run continues.
                    ElvaRia.Upload.Components.CvLog.Logger = CvLog.Logger;
                    ElvaRiaPackageUtil.CvLog.Logger = CvLog.Logger;
                }
                catch (Exception logEx)
                {
                    Console.WriteLine(logEx.ToString());
                }


                // Analyze the command from console and initialize controller..
                CvCommandAnalyzer cvCmdAnalyzer = new CvCommandAnalyzer(args);
                // A null processor is allowed in using, and Dispose still runs if Start throws.
                using (ElvaRia.Upload.Components.Controller.IProcedureController processController = cvCmdAnalyzer.GetProcessor())
                {
                    // If upload controller could be initilized..
                    if (null != processController)
                    {
                        // A failed command ends the program with exit code 1, which its caller
                        // (029's CvAlternativeHomeUploader, CvConverter) reads as the failure.
                        processController.ProcedureAborted += (s, e) => Environment.ExitCode = 1;
                        processController.Start(null);
                    }
                }
                // The logger is closed only after the processor is disposed, so messages written
                // during disposal are kept. If Start throws, this step is skipped and the outer
                // catch records the error.
                try
                {
                    // Close the log manager
                    CvLog.CloseLogger();
                }
                catch (Exception logEx)
                {
                    Console.WriteLine(logEx.ToString());
                }                
            }
            catch (Exception ex)
            {
                Environment.ExitCode = 1;
                CvLog.RecordMessage(ex, null, "{77F4383B-A4F0-4ce5-A2A1-80A94B539D17}");
            }
        }

        private static void CurrentDomain_UnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            try
            {
                Console.WriteLine(e.ExceptionObject.ToString());
            }
            catch { }
        }
    }
}
