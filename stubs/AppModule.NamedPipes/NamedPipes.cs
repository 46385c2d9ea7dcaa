// Stand-in for the AppModule.NamedPipes library (not served): server and client pipe connections over
// System.IO.Pipes in byte mode, which Mono supports. As in the library, each message is a 4-byte length
// followed by its UTF-8 bytes, so only AppModule connections talk to each other.
using System;
using System.IO;
using System.IO.Pipes;
using System.Text;
using System.Threading;
using AppModule.InterProcessComm;

namespace AppModule.InterProcessComm
{
    public enum InterProcessConnectionState { NotSet = 0, Error, Creating, Created, WaitingForClient, ConnectedToClient, ConnectingToServer, ConnectedToServer, Reading, ReadData, Writing, WroteData, Flushing, FlushedData, Disconnecting, Disconnected, Closing, Closed }

    /// <summary>One end of an inter-process connection carrying text messages.</summary>
    public interface IInterProcessConnection : IDisposable
    {
        int NativeHandle { get; }
        void Connect();
        void Close();
        string Read();
        byte[] ReadBytes();
        void Write(string text);
        void WriteBytes(byte[] bytes);
        InterProcessConnectionState GetState();
    }

    public class InterProcessConnectionException : Exception
    {
        public InterProcessConnectionException(string message) : base(message) { }
        public InterProcessConnectionException(string message, Exception inner) : base(message, inner) { }
    }
}

namespace AppModule.NamedPipes
{
    /// <summary>What both ends share: length-prefixed messages on a pipe stream.</summary>
    public abstract class APipeConnection : IInterProcessConnection
    {
        private static int lastHandle;
        private readonly int handle = Interlocked.Increment(ref lastHandle);
        protected PipeStream Stream;
        protected InterProcessConnectionState State = InterProcessConnectionState.NotSet;
        protected string Name;
        protected int MaxReadBytes = int.MaxValue;

        /// <summary>An id of this connection (the library gave the Win32 pipe handle).</summary>
        public int NativeHandle => handle;

        public abstract void Connect();

        public virtual void Close()
        {
            State = InterProcessConnectionState.Closing;
            Stream?.Dispose();
            Stream = null;
            State = InterProcessConnectionState.Closed;
        }

        public string Read() => Encoding.UTF8.GetString(ReadBytes());

        public byte[] ReadBytes()
        {
            CheckConnected();
            State = InterProcessConnectionState.Reading;
            byte[] lengthBytes = ReadExactly(4);
            int length = BitConverter.ToInt32(lengthBytes, 0);
            if (length < 0 || length > MaxReadBytes)
                throw new InterProcessConnectionException("Message of " + length + " bytes exceeds the maximum of " + MaxReadBytes + " on pipe " + Name + ".");
            byte[] data = ReadExactly(length);
            State = InterProcessConnectionState.ReadData;
            return data;
        }

        public void Write(string text) => WriteBytes(Encoding.UTF8.GetBytes(text ?? string.Empty));

        public void WriteBytes(byte[] bytes)
        {
            CheckConnected();
            State = InterProcessConnectionState.Writing;
            Stream.Write(BitConverter.GetBytes(bytes.Length), 0, 4);
            Stream.Write(bytes, 0, bytes.Length);
            Stream.Flush();
            State = InterProcessConnectionState.WroteData;
        }

        public InterProcessConnectionState GetState() => State;

        public void Dispose()
        {
            Close();
            GC.SuppressFinalize(this);
        }

        private byte[] ReadExactly(int count)
        {
            var buffer = new byte[count];
            int offset = 0;
            while (offset < count)
            {
                int n = Stream.Read(buffer, offset, count - offset);
                if (n == 0) throw new InterProcessConnectionException("The pipe " + Name + " was closed by the other end.");
                offset += n;
            }
            return buffer;
        }

        private void CheckConnected()
        {
            if (Stream == null || !Stream.IsConnected)
                throw new InterProcessConnectionException("The pipe " + Name + " is not connected.");
        }
    }

    /// <summary>The server end: waits for one client at a time; Disconnect frees it for the next client.</summary>
    public class ServerPipeConnection : APipeConnection
    {
        public ServerPipeConnection(string name, uint outBuffer, uint inBuffer, int maxReadBytes, bool secure)
        {
            Name = name;
            MaxReadBytes = maxReadBytes;
            State = InterProcessConnectionState.Creating;
            Stream = new NamedPipeServerStream(name, PipeDirection.InOut, 1, PipeTransmissionMode.Byte, PipeOptions.None, (int)inBuffer, (int)outBuffer);
            State = InterProcessConnectionState.Created;
        }

        /// <summary>Blocks until a client connects.</summary>
        public override void Connect()
        {
            if (Stream == null) throw new ObjectDisposedException("ServerPipeConnection");
            State = InterProcessConnectionState.WaitingForClient;
            ((NamedPipeServerStream)Stream).WaitForConnection();
            State = InterProcessConnectionState.ConnectedToClient;
        }

        public void Disconnect()
        {
            State = InterProcessConnectionState.Disconnecting;
            try
            {
                var server = (NamedPipeServerStream)Stream;
                if (server != null && server.IsConnected) server.Disconnect();
            }
            catch (InvalidOperationException) { }
            State = InterProcessConnectionState.Disconnected;
        }
    }

    /// <summary>The client end, on the pipe of that name on a server ("." for this machine).</summary>
    public class ClientPipeConnection : APipeConnection
    {
        private readonly string server;

        public ClientPipeConnection(string name, string server)
        {
            Name = name;
            this.server = server;
        }

        public override void Connect()
        {
            State = InterProcessConnectionState.ConnectingToServer;
            var client = new NamedPipeClientStream(server, Name, PipeDirection.InOut);
            client.Connect(30000);
            Stream = client;
            State = InterProcessConnectionState.ConnectedToServer;
        }
    }
}
