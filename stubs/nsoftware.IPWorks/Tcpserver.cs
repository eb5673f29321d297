// Replacement for /n software's IPWorks TCP server, which no package registry serves. It holds
// only what libScoreboard calls, written from those calls, over real sockets: it listens on
// LocalPort, keeps each accepted client in Connections (before OnConnected is raised), sends
// bytes to a connection and raises OnDisconnected when a client leaves.
using System;
using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace nsoftware.IPWorks
{
    public class Connection
    {
        internal TcpClient Client { get; set; }
        public string ConnectionId { get; internal set; }
        public bool Connected { get; internal set; }
    }

    public class TcpserverConnectionRequestEventArgs : EventArgs { }

    public class TcpserverConnectedEventArgs : EventArgs
    {
        public TcpserverConnectedEventArgs(string connectionId) { ConnectionId = connectionId; }
        public string ConnectionId { get; private set; }
    }

    public class TcpserverDisconnectedEventArgs : EventArgs
    {
        public TcpserverDisconnectedEventArgs(string connectionId) { ConnectionId = connectionId; }
        public string ConnectionId { get; private set; }
    }

    public class TcpserverErrorEventArgs : EventArgs
    {
        public TcpserverErrorEventArgs(int errorCode, string description) { ErrorCode = errorCode; Description = description; }
        public int ErrorCode { get; private set; }
        public string Description { get; private set; }
    }

    public class Tcpserver
    {
        private TcpListener _listener;
        private int _lastId = 0;

        public event EventHandler<TcpserverConnectionRequestEventArgs> OnConnectionRequest;
        public event EventHandler<TcpserverConnectedEventArgs> OnConnected;
        public event EventHandler<TcpserverDisconnectedEventArgs> OnDisconnected;
        public event EventHandler<TcpserverErrorEventArgs> OnError;

        /// <summary>
        /// Kept for the callers; this replacement needs no licence.
        /// </summary>
        public string RuntimeLicense { get; set; }

        /// <summary>
        /// Whether closing a connection waits for unsent data.
        /// </summary>
        public bool Linger { get; set; }

        public int LocalPort { get; set; }

        public ConcurrentDictionary<string, Connection> Connections { get; } = new ConcurrentDictionary<string, Connection>();

        public void StartListening()
        {
            _listener = new TcpListener(IPAddress.Any, LocalPort);
            _listener.Start();
            new Thread(AcceptLoop) { IsBackground = true }.Start(_listener);
        }

        public void Shutdown()
        {
            if (_listener != null) { _listener.Stop(); }
            _listener = null;
            foreach (Connection connection in Connections.Values)
            {
                connection.Connected = false;
                connection.Client.Close();
            }
            Connections.Clear();
        }

        public void Send(string connectionId, byte[] data)
        {
            Connection connection;
            try
            {
                if (!Connections.TryGetValue(connectionId, out connection)) { throw new InvalidOperationException("No connection " + connectionId); }
                connection.Client.GetStream().Write(data, 0, data.Length);
            }
            catch (Exception ex)
            {
                SocketException socket = (ex.InnerException as SocketException) ?? (ex as SocketException);
                OnError?.Invoke(this, new TcpserverErrorEventArgs(socket != null ? socket.ErrorCode : -1, ex.Message));
            }
        }

        private void AcceptLoop(object listener)
        {
            try
            {
                while (true)
                {
                    TcpClient client = ((TcpListener)listener).AcceptTcpClient();
                    OnConnectionRequest?.Invoke(this, new TcpserverConnectionRequestEventArgs());
                    client.LingerState = new LingerOption(Linger, 0);
                    Connection connection = new Connection { Client = client, ConnectionId = Interlocked.Increment(ref _lastId).ToString(), Connected = true };
                    Connections[connection.ConnectionId] = connection;
                    new Thread(ReadUntilClosed) { IsBackground = true }.Start(connection);
                    OnConnected?.Invoke(this, new TcpserverConnectedEventArgs(connection.ConnectionId));
                }
            }
            catch (Exception)
            {
                // Shutdown stopped the listener.
            }
        }

        /// <summary>
        /// Displays send nothing that the callers read; a read of 0 bytes or an error means the
        /// display left.
        /// </summary>
        private void ReadUntilClosed(object state)
        {
            Connection connection = (Connection)state;
            byte[] buffer = new byte[1024];
            try
            {
                while (connection.Client.GetStream().Read(buffer, 0, buffer.Length) > 0) { }
            }
            catch (Exception)
            {
                // The connection was closed.
            }
            if (!connection.Connected) { return; }
            connection.Connected = false;
            Connection removed;
            Connections.TryRemove(connection.ConnectionId, out removed);
            connection.Client.Close();
            OnDisconnected?.Invoke(this, new TcpserverDisconnectedEventArgs(connection.ConnectionId));
        }
    }
}
