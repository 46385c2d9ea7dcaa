/*
 * Runs a named pipe server that accepts clients one at a time on a dedicated thread and hands each
 * received message to DataReceived subscribers. StartListening starts a thread running Listen,
 * which repeatedly creates a NamedPipeServerAtom, waits for a client, raises ClientConnected,
 * reads one message and then disposes the atom. Live atoms are tracked in hdlLstSvrAtom, which is
 * also the lock shared by the listener thread, a thread-pool cleaner that periodically drops atoms
 * whose pipe handles are gone, the atom event handlers and StopListening. StopListening releases a
 * pending wait by connecting to its own pipe, aborts and joins the thread, then disposes all
 * atoms; Dispose stops the cleaner before doing the same.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Components.IPC
{
    public class NamedPipeServer : IDisposable
    {
        #region Constants

        /// <summary>
        /// Upper bound in milliseconds that StopListening waits for the listener thread to end
        /// after aborting it; if the thread takes longer, its reference is dropped anyway.
        /// </summary>
        private const int THREAD_WAIT_TIMEOUT = 5000;

        #endregion
        #region Variables

        /// <summary>
        /// Set once Dispose has run, which makes later Dispose calls do nothing.
        /// </summary>
        protected bool disposed;
        /// <summary>
        /// Read by the Listen loop on the listener thread and set by StopListening on the caller's
        /// thread; StartListening clears it before starting a new thread, otherwise the new loop
        /// would exit at once.
        /// </summary>
        protected bool blStopping;

        /// <summary>
        /// Passed as the state object of the cleaner's thread-pool wait registration and handed
        /// back to its callback.
        /// </summary>
        protected object hdlState;

        protected string strPipeName;
        /// <summary>
        /// Atoms waiting for or serving a client. The list is also the lock for every change to it,
        /// since the listener thread, the cleaner callback and caller threads all touch it. Its
        /// initial capacity is the connection limit: CreateServerAtom adds only while Count is
        /// below Capacity, so the list never grows past it.
        /// </summary>
        private List<NamedPipeServerAtom> hdlLstSvrAtom;
        /// <summary>
        /// Listener thread running Listen; null before StartListening and after StopListening has
        /// stopped it.
        /// </summary>
        private Thread hdlThdProc;
        /// <summary>
        /// Owns the signal handle and wait registration that drive the periodic sweep; replaced by
        /// InitializeCleaner and set to null by DisposeCleaner.
        /// </summary>
        private CvController hdlCtrlCleaner;

        #endregion
        #region Properties

        public bool Disposed
        {
            get
            {
                return this.disposed;
            }
        }

        #endregion
        #region Constructors/Destructors

        /// <summary>
        /// Sets every field to its idle default. Used alone, as a subclass may, it leaves the pipe
        /// name empty and starts no cleaner, so only the public constructor yields a server whose
        /// stale atoms are swept.
        /// </summary>
        protected NamedPipeServer()
        {
            this.disposed = false;
            this.blStopping = false;
            this.hdlState = new object();
            this.strPipeName = String.Empty;
            this.hdlLstSvrAtom = new List<NamedPipeServerAtom>(CvConstants.PIPE_SERVER_CAPACITY);
            this.hdlThdProc = null;
            this.hdlCtrlCleaner = null;  
        }

        /// <summary>
        /// Rejects a null or empty name before storing it, then starts the cleaner, so sweeping
        /// runs from construction, before StartListening is called. The name is kept as given and
        /// passed unchanged to each atom and to the client in SendTrivialMessage.
        /// </summary>
        public NamedPipeServer(string lpStrPipeName) : this()
        {
            if (lpStrPipeName == null)
            {
                throw new ArgumentNullException("Pipe name cannot be null.");
            }

            if (lpStrPipeName.Length == 0)
            {
                throw new ArgumentException("Pipe name cannot be empty.");
            }

            this.strPipeName = lpStrPipeName;
            this.InitializeCleaner();
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The cleaner is disposed before the listener is stopped and its atoms disposed; disposed
        /// is set last, after both steps have run.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                this.DisposeCleaner();
                this.StopListening();
                this.disposed = true;
            }
        }

        #endregion
        #region Methods

        /// <summary>
        /// Replaces any existing cleaner, then registers a thread-pool wait on its signal handle
        /// with the SERVER_CLEAN_INTERVAL timeout and executeOnlyOnce false, so the callback runs
        /// each time the interval elapses or the handle is signaled, until the registration is
        /// removed. A failure is logged and leaves hdlCtrlCleaner either null or without a
        /// registration.
        /// </summary>
        private void InitializeCleaner()
        {
            try
            {
                this.DisposeCleaner();

                this.hdlCtrlCleaner = new CvController();

                this.hdlCtrlCleaner.RegisteredWaitHandle = ThreadPool.RegisterWaitForSingleObject(this.hdlCtrlCleaner.SignalHandle, new WaitOrTimerCallback(this.hdlCtrlCleaner_WaitOrTimerCallback), this.hdlState, CvConstants.SERVER_CLEAN_INTERVAL, false);
            }
            catch (ThreadAbortException lpHdlExpt)
            {
                // A thread abort is passed on without logging; any other exception is logged under
                // a fixed identifier and swallowed. The same pattern recurs throughout this class.
                throw lpHdlExpt;
            }
            catch (System.Exception lpHdlExpt)
            {
                LoggerManager<CvLogger>.RecordMessage(lpHdlExpt, null, "{0AC62594-85D3-40fa-BE26-1E7A5648EA6A}");
            }
        }

        /// <summary>
        /// Disposes the current cleaner if there is one; the finally clears the field even when
        /// Dispose throws, so a later call does not dispose the same controller again.
        /// </summary>
        private void DisposeCleaner()
        {
            try
            {
                if (this.hdlCtrlCleaner != null)
                {
                    this.hdlCtrlCleaner.Dispose();
                }
            }
            catch (ThreadAbortException lpHdlExpt)
            {
                throw lpHdlExpt;
            }
            catch (System.Exception lpHdlExpt)
            {
                LoggerManager<CvLogger>.RecordMessage(lpHdlExpt, null, "{4EA506DA-36C5-455b-A03D-F83A991D4967}");
            }
            finally
            {
                this.hdlCtrlCleaner = null;
            }
        }

        /// <summary>
        /// Gets the fully qualified name for local named pipe.
        /// </summary>
        /// <param name="lpStrPipeName">The named pipe name.</param>
        /// <returns>A valid server address.</returns>
        public static string GetLocalPipePath(string lpStrPipeName)
        {         
            string strServerAddress = null;
            
            strServerAddress = ".";

            if (lpStrPipeName == null)
            {
                // Because a fresh GUID is drawn, each call with a null or blank name gives a
                // different path.
                lpStrPipeName = Guid.NewGuid().ToString();
            }

            lpStrPipeName = lpStrPipeName.Trim('\\', ' ');

            if (lpStrPipeName.Length == 0)
            {
                lpStrPipeName = Guid.NewGuid().ToString();
            }

            return String.Format(@"\\{0}\pipe\{1}", strServerAddress, lpStrPipeName);
        }

        /// <summary>
        /// Stops any running listener and disposes its atoms before starting a new thread, so
        /// calling this twice replaces the first listener rather than adding a second. It returns
        /// once the thread is started; errors inside Listen are logged there and never reach the
        /// caller.
        /// </summary>
        public void StartListening()
        {
            try
            {
                // close any existing connection
                this.StopListening();

                // create a thread for the processing so that main client thread does not block
                this.blStopping = false;
                // The thread is created without IsBackground, so it is a foreground thread that
                // keeps the process alive until StopListening or Dispose ends it.
                this.hdlThdProc = new Thread(this.Listen);
                this.hdlThdProc.Start();
            }
            catch (ThreadAbortException lpHdlExpt)
            {
                throw lpHdlExpt;
            }
            catch (Exception lpHdlExpt)
            {
                LoggerManager<CvLogger>.RecordMessage(lpHdlExpt, null, "{995A1B27-0133-421f-9B75-24506AD9E4ED}");
            }
        }

        /// <summary>
        /// Order matters: blStopping is raised first, then a dummy connection releases a Listen
        /// blocked in WaitForConnection so it can see the flag, then the thread is aborted and
        /// joined for up to THREAD_WAIT_TIMEOUT. Atoms are disconnected even when no thread was
        /// running.
        /// </summary>
        public void StopListening()
        {
            try
            {
                // The thread counts as running when neither the Stopped nor the Aborted flag is
                // set in its state mask.
                if (this.hdlThdProc != null && (this.hdlThdProc.ThreadState & (ThreadState.Stopped | ThreadState.Aborted)) == 0)
                {
                    this.blStopping = true;
                    this.SendTrivialMessage();

                    try
                    {
                        // Errors from Abort are ignored so that the join and cleanup below still
                        // run.
                        this.hdlThdProc.Abort();
                    }
                    catch
                    {
                    }

                    // Join is skipped when StopListening runs on the listener thread itself, since
                    // a thread cannot wait for its own end; the two threads are compared by their
                    // hash codes.
                    if (Thread.CurrentThread.GetHashCode() != this.hdlThdProc.GetHashCode())
                    {
                        this.hdlThdProc.Join(THREAD_WAIT_TIMEOUT);
                    }

                    // Cleared even if Join timed out, so a later StartListening creates a fresh
                    // thread.
                    this.hdlThdProc = null;
                }

                // Disposes the atoms left in the list, including one whose connection came from
                // SendTrivialMessage, because Listen leaves that atom in place when blStopping is
                // set.
                this.DisconnectAllServerAtoms();
            }
            catch (ThreadAbortException lpHdlExpt)
            {
                throw lpHdlExpt;
            }
            catch (System.Exception lpHdlExpt)
            {
                LoggerManager<CvLogger>.RecordMessage(lpHdlExpt, null, "{40DB63EF-6E28-4e0b-AA91-266FEE36D8ED}");
            }
        }

        /// <summary>
        /// Listens this instance.
        /// </summary>
        private void Listen()
        {
            try
            {
                // Each pass serves one client on this thread: create an atom, wait for a
                // connection, wire its events, raise ClientConnected, read one message, dispose
                // the atom. The next client is not accepted until the pass ends. The loop ends
                // when blStopping is seen at the top, or on a thread abort, which both catch
                // levels rethrow.
                while (!this.blStopping)
                {
                    NamedPipeServerAtom lpHdlPipeSvrAtom = null;
                    try
                    {
                        if ((lpHdlPipeSvrAtom = this.CreateServerAtom()) == null)
                        {
                            // A null atom means the server is full or the new atom was not ready;
                            // sleeping 10 seconds keeps the loop from spinning until a slot is
                            // freed.
                            Thread.Sleep(10000);
                            continue;
                        }

                        if (!lpHdlPipeSvrAtom.WaitForConnection())
                        {
                            // A failed wait disposes the atom and removes it from the list, so its
                            // slot is free on the next pass.
                            this.DisconnectServerAtom(lpHdlPipeSvrAtom);
                            continue;
                        }

                        // A connection that arrives after blStopping is set, such as the one from
                        // SendTrivialMessage, is left unserved and the loop then exits.
                        if (!this.blStopping)
                        {
                            // Handlers are attached only after a connection, so events from an
                            // atom that never connected do not reach this class.
                            lpHdlPipeSvrAtom.ReadAborted += new EventHandler(this.lpHdlPipeSvrAtom_ReadAborted);
                            lpHdlPipeSvrAtom.ReadCompleted += new EventHandler(this.lpHdlPipeSvrAtom_ReadCompleted);
                            lpHdlPipeSvrAtom.WriteAborted += new EventHandler(this.lpHdlPipeSvrAtom_WriteAborted);
                            lpHdlPipeSvrAtom.WriteCompleted += new EventHandler(this.lpHdlPipeSvrAtom_WriteCompleted);

                            // Raised on the listener thread before any data is read, so a slow
                            // subscriber delays the read.
                            this.OnClientConnected(new NamedPipeOperationEventArgs(lpHdlPipeSvrAtom));

                            // Reads into a fresh MemoryStream from its start; EndRead is called on
                            // this same thread before the atom is disposed, so each atom serves
                            // exactly one read.
                            lpHdlPipeSvrAtom.BeginRead(new MemoryStream(), 0, SeekOrigin.Begin);
                            lpHdlPipeSvrAtom.EndRead();
                            this.DisconnectServerAtom(lpHdlPipeSvrAtom);
                        }
                    }
                    catch (ThreadAbortException lpHdlExpt)
                    {
                        throw lpHdlExpt;
                    }
                    catch (System.Exception lpHdlExpt)
                    {
                        // Any other failure during one pass is logged and the loop goes on with a
                        // new atom.
                        LoggerManager<CvLogger>.RecordMessage(lpHdlExpt, null, "{0AB2D021-91E7-4732-BA43-06FF702A08CD}");
                    }
                }
            }
            catch (ThreadAbortException lpHdlExpt)
            {
                throw lpHdlExpt;
            }
            catch (System.Exception lpHdlExpt)
            {
                LoggerManager<CvLogger>.RecordMessage(lpHdlExpt, null, "{5438D20B-88F3-408a-8709-E26AA224A8D9}");
            }
        }

        private void SendTrivialMessage()
        {
            // Creates a client for this server's own pipe name and writes an empty string through
            // it, giving a Listen blocked in WaitForConnection a connection to return with. The
            // client is disposed in the finally whether or not the write succeeds, and failures
            // are only logged.
            NamedPipeClient lpHdlPipeClient = null;
            try
            {
                lpHdlPipeClient = new NamedPipeClient(this.strPipeName);
                lpHdlPipeClient.BeginWrite(String.Empty);
                lpHdlPipeClient.EndWrite();
            }
            catch (ThreadAbortException lpHdlExpt)
            {
                throw lpHdlExpt;
            }
            catch (System.Exception lpHdlExpt)
            {
                LoggerManager<CvLogger>.RecordMessage(lpHdlExpt, null, "{922029B8-A198-4f83-81F8-6C12991A06E6}");
            }
            finally
            {
                if (lpHdlPipeClient != null)
                {
                    lpHdlPipeClient.Dispose();
                }
            }
        }

        /// <summary>
        /// Creates the server atom.
        /// </summary>
        /// <returns></returns>
        private NamedPipeServerAtom CreateServerAtom()
        {
            // Under the list lock, stale atoms are swept first so their slots count as free, then
            // a new atom is created only while Count is below Capacity. It is added only when its
            // Status has the ReadyForConnection flag; otherwise it is disposed and null returned.
            // Null is also returned, after logging, when the server is full, and on any exception.
            NamedPipeServerAtom lpHdlConn = null;

            try
            {
                lock (this.hdlLstSvrAtom)
                {
                    this.DisconnectUnavailableServerAtoms();

                    // Example: with a capacity of 4 and 4 atoms left after the sweep, no atom is
                    // created, the full message is logged and Listen sleeps before retrying.
                    if (this.hdlLstSvrAtom.Count < this.hdlLstSvrAtom.Capacity)
                    {
                        lpHdlConn = new NamedPipeServerAtom(this.strPipeName);
                        // Status is a flag set, so the ready bit is tested by masking rather than
                        // by equality.
                        if ((lpHdlConn.Status & PipeStatus.ReadyForConnection) > 0)
                        {
                            this.hdlLstSvrAtom.Add(lpHdlConn);
                        }
                        else
                        {
                            lpHdlConn.Dispose();
                            lpHdlConn = null;
                        }
                    }
                    else
                    {
                        LoggerManager<CvLogger>.RecordMessage(
                            null,
                            String.Format("Unable to create more named pipe client, Server is full. Pipe: {0}; Capacity: {1}", this.strPipeName, this.hdlLstSvrAtom.Capacity),
                            "{A51DDDFE-4AB8-4658-9A19-D6CE2960C79F}");
                    }
                }

                return lpHdlConn;
            }
            catch (ThreadAbortException lpHdlExpt)
            {
                throw lpHdlExpt;
            }
            catch (System.Exception lpHdlExpt)
            {
                LoggerManager<CvLogger>.RecordMessage(lpHdlExpt, null, "{63A08CA2-1109-4676-BBD0-5825D826C371}");
                return null;
            }
        }

        /// <summary>
        /// Disposes the atom and, in the finally, removes it from the list even if Dispose throws,
        /// so the slot is freed either way. A null atom is ignored; one not in the list is still
        /// disposed. The lock is re-entrant, so callers already holding it, such as the sweep and
        /// DisconnectAllServerAtoms, can call this without deadlocking.
        /// </summary>
        private void DisconnectServerAtom(NamedPipeServerAtom lpHdlPipeSvrAtom)
        {
            try
            {
                if (lpHdlPipeSvrAtom != null)
                {
                    lock (this.hdlLstSvrAtom)
                    {
                        try
                        {
                            lpHdlPipeSvrAtom.Dispose();
                        }
                        finally
                        {
                            if (this.hdlLstSvrAtom.Contains(lpHdlPipeSvrAtom))
                            {
                                this.hdlLstSvrAtom.Remove(lpHdlPipeSvrAtom);
                            }
                        }
                    }
                }
            }
            catch (ThreadAbortException lpHdlExpt)
            {
                throw lpHdlExpt;
            }
            catch (System.Exception lpHdlExpt)
            {
                LoggerManager<CvLogger>.RecordMessage(lpHdlExpt, null, "{E856318F-07EB-4823-914D-95A6C6E52CFB}");
            }
        }

        /// <summary>
        /// Holds the lock for the whole drain, so no new atom can be added midway; each pass
        /// removes the first item and relies on DisconnectServerAtom's finally to shrink the list.
        /// </summary>
        private void DisconnectAllServerAtoms()
        {
            try
            {
                lock (this.hdlLstSvrAtom)
                {
                    while (this.hdlLstSvrAtom.Count > 0)
                    {
                        this.DisconnectServerAtom(this.hdlLstSvrAtom[0]);
                    }
                }
            }
            catch (ThreadAbortException lpHdlExpt)
            {
                throw lpHdlExpt;
            }
            catch (System.Exception lpHdlExpt)
            {
                LoggerManager<CvLogger>.RecordMessage(lpHdlExpt, null, "{13952286-2328-4963-B1EA-E9EB4DAFC3A3}");
            }
        }

        private void DisconnectUnavailableServerAtoms()
        {
            // Walks the list under its lock and disconnects each atom whose pipe handle is null,
            // closed or invalid. After a removal the index is decremented and the finally
            // increments it back, so the item that slid into the freed slot is checked next.
            // Example: with [A, B] and A stale, A is removed at index 0, the index goes to -1 and
            // back to 0, and B, now at 0, is tested.
            int intIdx = 0;

            try
            {
                lock (this.hdlLstSvrAtom)
                {
                    while (intIdx < this.hdlLstSvrAtom.Count)
                    {
                        bool blClientIsUnavailable = false;
                        NamedPipeServerAtom lpHdlClientAtom = null;

                        try
                        {
                            lpHdlClientAtom = this.hdlLstSvrAtom[intIdx];

                            if (lpHdlClientAtom.PipeHandle == null)
                            {
                                blClientIsUnavailable = true;
                            }
                            else if (lpHdlClientAtom.PipeHandle.IsClosed)
                            {
                                blClientIsUnavailable = true;
                            }
                            else if (lpHdlClientAtom.PipeHandle.IsInvalid)
                            {
                                blClientIsUnavailable = true;
                            }

                            if (blClientIsUnavailable)
                            {
                                this.DisconnectServerAtom(lpHdlClientAtom);
                                intIdx--;
                            }
                        }
                        catch (ThreadAbortException lpHdlExpt)
                        {
                            throw lpHdlExpt;
                        }
                        catch (System.Exception lpHdlExpt)
                        {
                            // A failure on one atom is logged and the walk moves on to the next
                            // index.
                            LoggerManager<CvLogger>.RecordMessage(lpHdlExpt, null, "{934A4257-352E-46aa-8C3D-191E6592F4FF}");
                        }
                        finally
                        {
                            intIdx++;
                        }
                    }
                }
            }
            catch (ThreadAbortException lpHdlExpt)
            {
                throw lpHdlExpt;
            }
            catch (System.Exception lpHdlExpt)
            {
                LoggerManager<CvLogger>.RecordMessage(lpHdlExpt, null, "{6E3D8342-E291-4fdb-A725-F36E8C17C2F5}");
            }
        }

        /// <summary>
        /// Runs on a thread-pool thread each time the cleaner's interval elapses or its handle is
        /// signaled; both cases are treated alike and only the sweep runs, under the same list lock
        /// the listener uses.
        /// </summary>
        private void hdlCtrlCleaner_WaitOrTimerCallback(object state, bool blTimeout)
        {
            try
            {
                this.DisconnectUnavailableServerAtoms();
            }
            catch (ThreadAbortException lpHdlExpt)
            {
                throw lpHdlExpt;
            }
            catch (System.Exception lpHdlExpt)
            {
                LoggerManager<CvLogger>.RecordMessage(lpHdlExpt, null, "{5322AA79-203E-460f-98CB-0FE58E2849CB}");
            }
        }

        /// <summary>
        /// Logs the failure with the atom's pipe name and message, closes the stream being read
        /// into, and disconnects the atom. Events whose sender or arguments are not of the expected
        /// types are ignored; the finally then receives a null atom and does nothing.
        /// </summary>
        private void lpHdlPipeSvrAtom_ReadAborted(object sender, EventArgs e)
        {
            NamedPipeServerAtom lpHdlPipeSvrAtom = null;
            OperationAbortedEventArgs lpHdlArgs = null;

            try
            {
                if (!this.IsValidParameters(sender, typeof(NamedPipeServerAtom), e, typeof(OperationAbortedEventArgs)))
                {
                    return;
                }

                lpHdlPipeSvrAtom = (NamedPipeServerAtom)sender;
                lpHdlArgs = (OperationAbortedEventArgs)e;

                LoggerManager<CvLogger>.RecordMessage(lpHdlArgs.Exception, String.Format("Read operation failed. Pipe: {0}; Message: {1}", lpHdlPipeSvrAtom.PipeName, lpHdlArgs.Message), "{07607849-6416-460f-B0E2-4CDEF2FF5536}");

                if (lpHdlArgs.DataStream != null)
                {
                    lpHdlArgs.DataStream.Close();
                }

                this.DisconnectServerAtom(lpHdlPipeSvrAtom);
            }
            catch (ThreadAbortException lpHdlExpt)
            {
                throw lpHdlExpt;
            }
            catch (System.Exception lpHdlExpt)
            {
                LoggerManager<CvLogger>.RecordMessage(lpHdlExpt, null, "{BFCB09E5-4D90-4c5b-8958-7C8F4EA0F844}");
            }
            finally
            {
                this.DisconnectClientIfInvalid(lpHdlPipeSvrAtom);
            }
        }

        /// <summary>
        /// Raises DataReceived with the atom and the read result, then closes DataStream, so
        /// subscribers must finish with the stream before returning. The atom is not disconnected
        /// here; Listen does that after EndRead, unless the finally first finds its handle invalid
        /// or the atom disposed.
        /// </summary>
        private void lpHdlPipeSvrAtom_ReadCompleted(object sender, EventArgs e)
        {
            NamedPipeServerAtom lpHdlPipeSvrAtom = null;
            OperationEventArgs lpHdlArgs = null;

            try
            {
                if (!this.IsValidParameters(sender, typeof(NamedPipeServerAtom), e, typeof(OperationEventArgs)))
                {
                    return;
                }

                lpHdlPipeSvrAtom = (NamedPipeServerAtom)sender;
                lpHdlArgs = (OperationEventArgs)e;

                this.OnDataReceived(new NamedPipeOperationEventArgs(lpHdlPipeSvrAtom, lpHdlArgs));

                if (lpHdlArgs.DataStream != null)
                {
                    lpHdlArgs.DataStream.Close();
                }
            }
            catch (ThreadAbortException lpHdlExpt)
            {
                throw lpHdlExpt;
            }
            catch (System.Exception lpHdlExpt)
            {
                LoggerManager<CvLogger>.RecordMessage(lpHdlExpt, null, "{48DF956A-D6EB-476e-B52C-F1146A01FAAC}");
            }
            finally
            {
                this.DisconnectClientIfInvalid(lpHdlPipeSvrAtom);
            }
        }

        /// <summary>
        /// Logs and closes the stream but, unlike a read failure, does not disconnect the atom
        /// itself; only the check in the finally may do so.
        /// </summary>
        private void lpHdlPipeSvrAtom_WriteAborted(object sender, EventArgs e)
        {
            NamedPipeServerAtom lpHdlPipeSvrAtom = null;
            OperationAbortedEventArgs lpHdlArgs = null;

            try
            {
                if (!this.IsValidParameters(sender, typeof(NamedPipeServerAtom), e, typeof(OperationAbortedEventArgs)))
                {
                    return;
                }

                lpHdlPipeSvrAtom = (NamedPipeServerAtom)sender;
                lpHdlArgs = (OperationAbortedEventArgs)e;

                LoggerManager<CvLogger>.RecordMessage(lpHdlArgs.Exception, String.Format("Write operation failed. Pipe: {0}; Message: {1}", lpHdlPipeSvrAtom.PipeName, lpHdlArgs.Message), "{4DE7B462-FE31-49e5-8FBB-1765A400A334}");

                if (lpHdlArgs.DataStream != null)
                {
                    lpHdlArgs.DataStream.Close();
                }
            }
            catch (ThreadAbortException lpHdlExpt)
            {
                throw lpHdlExpt;
            }
            catch (System.Exception lpHdlExpt)
            {
                LoggerManager<CvLogger>.RecordMessage(lpHdlExpt, null, "{D912C5F8-44F6-4845-A226-A5808B2E0360}");
            }
            finally
            {
                this.DisconnectClientIfInvalid(lpHdlPipeSvrAtom);
            }
        }

        /// <summary>
        /// Only closes the written stream; no event is raised to subscribers for a finished write.
        /// </summary>
        private void lpHdlPipeSvrAtom_WriteCompleted(object sender, EventArgs e)
        {
            NamedPipeServerAtom lpHdlPipeSvrAtom = null;
            OperationEventArgs lpHdlArgs = null;

            try
            {
                if (!this.IsValidParameters(sender, typeof(NamedPipeServerAtom), e, typeof(OperationEventArgs)))
                {
                    return;
                }

                lpHdlPipeSvrAtom = (NamedPipeServerAtom)sender;
                lpHdlArgs = (OperationEventArgs)e;

                if (lpHdlArgs.DataStream != null)
                {
                    lpHdlArgs.DataStream.Close();
                }
            }
            catch (ThreadAbortException lpHdlExpt)
            {
                throw lpHdlExpt;
            }
            catch (System.Exception lpHdlExpt)
            {
                LoggerManager<CvLogger>.RecordMessage(lpHdlExpt, null, "{EFA86E59-B318-44db-978D-CD01985FF38A}");
            }
            finally
            {
                this.DisconnectClientIfInvalid(lpHdlPipeSvrAtom);
            }
        }

        /// <summary>
        /// Returns true only when sender and e are non-null and assignable to the requested types,
        /// so derived types pass; a null requested type yields false.
        /// </summary>
        private bool IsValidParameters(object sender, Type desiredSenderType, EventArgs e, Type desiredEventArgsType)
        {
            try
            {
                if (sender == null)
                {
                    return false;
                }

                if (desiredSenderType == null)
                {
                    return false;
                }

                if (!desiredSenderType.IsAssignableFrom(sender.GetType()))
                {
                    return false;
                }

                if (e == null)
                {
                    return false;
                }

                if (desiredEventArgsType == null)
                {
                    return false;
                }

                if (!desiredEventArgsType.IsAssignableFrom(e.GetType()))
                {
                    return false;
                }

                return true;
            }
            catch (ThreadAbortException lpHdlExpt)
            {
                throw lpHdlExpt;
            }
            catch (System.Exception lpHdlExpt)
            {
                LoggerManager<CvLogger>.RecordMessage(lpHdlExpt, null, "{65E3FD9E-50A1-45b4-935A-B7156C1B614A}");
                return false;
            }
        }

        /// <summary>
        /// Returns true only when it disconnected the atom, which happens when the handle is
        /// invalid or the atom is already disposed. A null atom or null handle returns false before
        /// Disposed is checked and leaves the atom in place, unlike the sweep, which treats a null
        /// or closed handle as stale.
        /// </summary>
        private bool DisconnectClientIfInvalid(NamedPipeServerAtom lpHdlPipeSvrAtom)
        {
            try
            {
                if (lpHdlPipeSvrAtom == null)
                {
                    return false;
                }

                if (lpHdlPipeSvrAtom.PipeHandle == null)
                {
                    return false;
                }

                if (lpHdlPipeSvrAtom.PipeHandle.IsInvalid)
                {
                    this.DisconnectServerAtom(lpHdlPipeSvrAtom);
                    return true;
                }

                if (lpHdlPipeSvrAtom.Disposed)
                {
                    this.DisconnectServerAtom(lpHdlPipeSvrAtom);
                    return true;
                }

                return false;
            }
            catch (ThreadAbortException lpHdlExpt)
            {
                throw lpHdlExpt;
            }
            catch (System.Exception lpHdlExpt)
            {
                LoggerManager<CvLogger>.RecordMessage(lpHdlExpt, null, "{C7D6888E-C828-49b4-9EDA-F51031C8C45D}");
                return false;
            }
        }

        #endregion
        #region Events

        /// <summary>
        /// Raised from the read-completed handler with a NamedPipeOperationEventArgs carrying the
        /// atom and the read result; the sender is this server.
        /// </summary>
        public event EventHandler DataReceived;

        private void OnDataReceived(NamedPipeOperationEventArgs e)
        {
            if (this.DataReceived != null)
            {
                this.DataReceived(this, e);
            }
        }

        /// <summary>
        /// Raised on the listener thread after a client connects and before its message is read.
        /// </summary>
        public event EventHandler ClientConnected;

        private void OnClientConnected(NamedPipeOperationEventArgs e)
        {
            if (this.ClientConnected != null)
            {
                this.ClientConnected(this, e);
            }
        }

        #endregion
    }
}
