/*
 * Wraps a Socket.IO client. ConnectAsync builds the client with up to three reconnection attempts
 * and waits until the server accepts it or the attempts run out. EmitAsync, On and DisconnectAsync
 * use the client that ConnectAsync stores, so ConnectAsync must run first: EmitAsync and
 * DisconnectAsync do nothing before then.
 */
using System;
using System.Threading.Tasks;
using SocketIOClient;

namespace SocketIoLibrary
{
    public class SocketClient
    {
        private SocketIOClient.SocketIO client;

        public async Task ConnectAsync(string serverUrl)
        {
            client = new SocketIOClient.SocketIO(serverUrl, new SocketIOOptions
            {
                Reconnection = true,
                ReconnectionAttempts = 3,
                ReconnectionDelay = 2000
            });

            // Subscribed before connecting so the first connection is also reported. The library's
            // ConnectAsync returns before the server has accepted the connection, or after giving up.
            var connected = new TaskCompletionSource<bool>();
            client.OnConnected += (sender, e) => { Console.WriteLine("Connected."); connected.TrySetResult(true); };
            // TrySet calls that come after the first result are ignored, so a later error cannot
            // fault a task that has already completed.
            client.OnError += (sender, e) => connected.TrySetException(new Exception(e));
            client.OnReconnectFailed += (sender, e) => connected.TrySetException(new Exception("No connection to " + serverUrl));
            await client.ConnectAsync().ConfigureAwait(false);
            // This rethrows the error or the reconnection failure to the caller.
            await connected.Task.ConfigureAwait(false);
        }

        // Changes with each connection, also after a reconnection.
        public string Id => client?.Id;

        public async Task EmitAsync(string eventName, object data)
        {
            // Emits made while disconnected are dropped silently, not queued.
            if (client != null && client.Connected)
            {
               // The data is sent as one single argument.
               await client.EmitAsync(eventName, new object[] { data });
            }
        }

        public void On(string eventName, Action<string> handler)
        {
            // Only the first value of each response is read, as a string.
            client.On(eventName, response => handler(response.GetValue<string>()));
        }

        public async Task DisconnectAsync()
        {
            if (client != null)
            {
                await client.DisconnectAsync();
                Console.WriteLine("Disconnected.");
            }
        }
    }
}
