/*
 * Keeps a reconnecting WebSocket client that sends queued ResponseBase objects as JSON text and
 * passes each received JSON message to the OnMessageReceived handlers. StartAsync connects and
 * starts a send loop and a read loop. When either loop ends, or a connect attempt fails, Retry
 * waits five seconds and calls StartAsync again, until StopAsync sets the stop flag. AddMessage
 * and the read loop's replies fill a shared queue, and the send loop drains it. The queue and
 * cancellation source are replaced on every start, so code must read these fields rather than keep
 * old references.
 */
using EvvaVio.LoggerConfig;
using EvvaVio.Model.Communicate;
using Newtonsoft.Json;
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Net.WebSockets;
using System.Threading;
using System.Threading.Tasks;

namespace EvvaVio.Utils
{
    public class WebSocketClient : IDisposable
    {
        private readonly CustomLogger _logger = LoggerFactory.CreateLogger(typeof(WebSocketClient));

        private ClientWebSocket _clientWebSocket;
        private CancellationTokenSource _cancellationTokenSource;
        private ConcurrentQueue<ResponseBase> _requestQueue;
        private Task _mainProcess;
        private readonly string _url;
        public bool IsConnected => _clientWebSocket != null && _clientWebSocket.State == WebSocketState.Open;
        public event HandleMessage OnMessageReceived;
        private bool _isStop;
        public WebSocketClient(string url)
        {
            _url = url;
            // The default handler logs the message and answers with ResponseBase.Ok, so every
            // received message gets a reply queued. Invoking the event returns the result of the
            // last subscribed handler, and that is the reply the read loop enqueues.
            OnMessageReceived += message =>
            {
                _logger.Info("Received message: {0}", message);
                return Task.FromResult(ResponseBase.Ok(message.Command, "Success"));
            };
        }

        /// <summary>
        /// Returns true once connected and false if ConnectAsync throws. In both cases the finally
        /// block starts Retry without awaiting it, so a failed connect is tried again after five
        /// seconds.
        /// </summary>
        public async Task<bool> StartAsync()
        {
            // Both are assigned before the first await, so a caller sees the new queue as soon as
            // the call yields.
            _cancellationTokenSource = new CancellationTokenSource();
            _requestQueue = new ConcurrentQueue<ResponseBase>();
            try
            {
                _clientWebSocket = new ClientWebSocket();
                await _clientWebSocket.ConnectAsync(new Uri(_url), _cancellationTokenSource.Token);
                // Holds the task that completes when either loop ends, which Retry awaits.
                _mainProcess = MainProcess();

                return true;
            }
            catch (Exception e)
            {
                Console.WriteLine(e.Message);
                return false;
            }
            finally
            {
                Retry();
            }
        }

        /// <summary>
        /// Only enqueues, and the send loop picks the message up on a later pass. The queue is
        /// created in StartAsync, so that call must come first.
        /// </summary>
        public Task AddMessage(ResponseBase message)
        {
            _requestQueue.Enqueue(message);
            return Task.FromResult(1);
        }
        
        public async Task StopAsync()
        {
            // This is set before cancelling so Retry, which resumes when the loops end, returns
            // instead of reconnecting.
            _isStop = true;
            _cancellationTokenSource.Cancel();
            if (IsConnected)
            {
                await _clientWebSocket.CloseAsync(WebSocketCloseStatus.NormalClosure, string.Empty, CancellationToken.None);
            }
        }

        /// <summary>
        /// Both fields are first assigned in StartAsync, so this expects StartAsync to have been
        /// called.
        /// </summary>
        public void Dispose()
        {
            _cancellationTokenSource.Dispose();
            _clientWebSocket.Dispose();
        }

        private Task MainProcess()
        {
            Task sendMessageTask = Task.Run(() => SendMessage());
            Task readMessageTask = Task.Run(() => ReadMessage());
            // Completes as soon as one loop finishes or throws, and the other loop may keep
            // running.
            return Task.WhenAny(sendMessageTask, readMessageTask);
        }

        private async Task SendMessage()
        {
            // At most one message is sent per 100 ms pass, so 10 queued messages take about one
            // second to go out.
            while (!_cancellationTokenSource.IsCancellationRequested && !_isStop)
            {
                if (_requestQueue.TryDequeue(out ResponseBase message) && message != null)
                {
                    _logger.Info("[SendMessage]: Sending message: {0}", message);
                    byte[] sendBytes = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(message));
                    // With CancellationToken.None a started send is not cut off by cancellation.
                    // An exception here ends the loop and so completes MainProcess.
                    await _clientWebSocket.SendAsync(new ArraySegment<byte>(sendBytes), WebSocketMessageType.Text, true, CancellationToken.None);
                }

                try
                {
                    await Task.Delay(100, _cancellationTokenSource.Token);
                }
                catch (TaskCanceledException)
                {
                    break;
                }
            }

        }

        private async Task ReadMessage()
        {
            // Larger messages arrive in parts. A 2500-byte message is read as 1024, 1024 and 452
            // bytes and joined in dataStream until EndOfMessage.
            byte[] buffer = new byte[1024];
            using (MemoryStream dataStream = new MemoryStream())
            {
                while (_clientWebSocket.State == WebSocketState.Open)
                {
                    _logger.Info("[HandleWebSocketConnection]: Status: {0}", _clientWebSocket.State.ToString());
                    WebSocketReceiveResult receiveResult;
                    do
                    {
                        receiveResult = await _clientWebSocket.ReceiveAsync(new ArraySegment<byte>(buffer), _cancellationTokenSource.Token);
                        if (receiveResult.MessageType == WebSocketMessageType.Close)
                        {
                            // A close frame is answered with a normal close and ends the read
                            // loop, which lets Retry proceed.
                            await _clientWebSocket.CloseAsync(WebSocketCloseStatus.NormalClosure, string.Empty, _cancellationTokenSource.Token);
                            return;
                        }

                        await dataStream.WriteAsync(buffer, 0, receiveResult.Count);
                    }
                    while (!receiveResult.EndOfMessage);

                    string data = System.Text.Encoding.UTF8.GetString(dataStream.ToArray());
                    _logger.Info("[HandleWebSocketConnection]: Received: {0}", data);
                    
                    if (OnMessageReceived != null)
                    {
                        var response = await OnMessageReceived(JsonConvert.DeserializeObject<ResponseBase>(data));
                        if (response != null)
                        {
                            await AddMessage(response);
                        }
                    }

                    // Clears the stream so the next message does not begin with this one's bytes.
                    dataStream.SetLength(0);
                }
            }
        }

        private async Task Retry()
        {
            if (_isStop)
            {
                return;
            }
            
            if (_mainProcess != null)
            {
                // After a failed connect this is null or the completed task of an earlier
                // connection, so the wait ends at once.
                await _mainProcess;
            }

            // StartAsync creates a new queue and token source. Any replies still queued from the
            // old connection are discarded here. Fresh ones stand in during the wait, and messages
            // queued meanwhile are moved to the queue StartAsync creates.
            _requestQueue = new ConcurrentQueue<ResponseBase>();
            _cancellationTokenSource = new CancellationTokenSource();
            _logger.Info("[HandleWebSocketConnection]: Client disconnect!");
            await Task.Delay(5000);
            GC.WaitForPendingFinalizers();
            // Checked again because StopAsync may be called during the five-second wait.
            if (_isStop)
            {
                return;
            }

            ConcurrentQueue<ResponseBase> pending = _requestQueue;
            // StartAsync replaces _requestQueue before its first await, so when this call returns
            // the field already points at the new queue.
            StartAsync();
            while (pending.TryDequeue(out ResponseBase message))
            {
                _requestQueue.Enqueue(message);
            }

        }
    }
}
