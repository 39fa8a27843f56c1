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

            // Subscribed before connecting so the first connection is also reported.
            client.OnConnected += (sender, e) => { Console.WriteLine("Connected."); };
            await client.ConnectAsync();
        }

        public async Task EmitAsync(string eventName, object data)
        {
            // Events sent before connecting or while disconnected are dropped without error.
            if (client != null && client.Connected)
            {
               await client.EmitAsync(eventName, new object[] { data });
            }
        }

        public void On(string eventName, Action<string> handler)
        {
            // Requires ConnectAsync first; the handler gets the first argument as a string.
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
