// Stand-in for the Apache NMS ActiveMQ client (not served by NuGet here), speaking STOMP 1.1/1.2
// over TCP to the broker named by an "activemq:tcp://host:port" (or "tcp://host:port") URI.
// Only what the program's QueueListener calls: connect, subscribe to a queue, receive text.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Apache.NMS.ActiveMQ.Commands;

namespace Apache.NMS.ActiveMQ
{
    public class ConnectionFactory : IConnectionFactory
    {
        private const int DefaultPort = 61616;

        private readonly string host;
        private readonly int port;

        public ConnectionFactory(string brokerUri)
        {
            string uri = brokerUri.Trim();
            if (uri.StartsWith("activemq:", StringComparison.OrdinalIgnoreCase))
            {
                uri = uri.Substring("activemq:".Length);
            }
            Uri parsed = new Uri(uri);
            if (parsed.Scheme != "tcp")
            {
                throw new NotSupportedException("Only tcp://host:port broker URIs are supported: " + brokerUri);
            }
            host = parsed.Host;
            port = parsed.Port > 0 ? parsed.Port : DefaultPort;
        }

        /// <summary>Opens the TCP connection to the broker; an unreachable broker throws here.</summary>
        public IConnection CreateConnection()
        {
            return new Connection(host, port);
        }
    }

    internal class Connection : IConnection
    {
        private const int ReplyTimeout = 10000;
        private const string DisconnectReceipt = "disconnect";

        private readonly string host;
        private readonly TcpClient client;
        private readonly NetworkStream output;
        private readonly Stream input;
        private readonly object stateLock = new object();
        private readonly object writeLock = new object();
        private readonly Dictionary<string, MessageConsumer> consumers = new Dictionary<string, MessageConsumer>();
        private readonly ManualResetEvent disconnected = new ManualResetEvent(false);
        private Thread reader;
        private volatile bool connected;
        private bool closed;
        private int lastSubscription;
        private string clientId = "";

        public Connection(string host, int port)
        {
            this.host = host;
            client = new TcpClient(host, port);
            output = client.GetStream();
            input = new BufferedStream(output);
        }

        public string ClientId
        {
            get { return clientId; }
            set
            {
                if (connected)
                {
                    throw new InvalidOperationException("ClientId cannot be changed after Start.");
                }
                clientId = value;
            }
        }

        /// <summary>
        /// Sends CONNECT, waits for CONNECTED (an ERROR reply throws) and starts the thread that
        /// reads the broker's frames.
        /// </summary>
        public void Start()
        {
            lock (stateLock)
            {
                if (closed)
                {
                    throw new InvalidOperationException("The connection is closed.");
                }
                if (connected)
                {
                    return;
                }
                List<string> headers = new List<string> { "accept-version", "1.1,1.2", "host", host, "heart-beat", "0,0" };
                if (!string.IsNullOrEmpty(clientId))
                {
                    headers.Add("client-id");
                    headers.Add(clientId);
                }
                Send("CONNECT", headers.ToArray());

                client.ReceiveTimeout = ReplyTimeout;
                StompFrame reply = StompFrame.Read(input);
                client.ReceiveTimeout = 0;
                if (reply == null)
                {
                    throw new IOException("The broker closed the connection.");
                }
                if (reply.Command == "ERROR")
                {
                    throw new IOException("The broker refused the connection: " + (reply.Header("message") ?? reply.BodyText.Trim()));
                }
                if (reply.Command != "CONNECTED")
                {
                    throw new IOException("Unexpected reply to CONNECT: " + reply.Command);
                }
                connected = true;
                reader = new Thread(ReadFrames) { IsBackground = true, Name = "STOMP reader" };
                reader.Start();
            }
        }

        /// <summary>Ends the connection (here Stop and Close both do; the program calls them together).</summary>
        public void Stop()
        {
            Shutdown();
        }

        public void Close()
        {
            Shutdown();
        }

        public ISession CreateSession()
        {
            return new Session(this);
        }

        /// <summary>Sends SUBSCRIBE (ack auto) for the destination; its MESSAGE frames go to the consumer.</summary>
        internal IMessageConsumer Subscribe(string destination)
        {
            if (!connected)
            {
                throw new InvalidOperationException("The connection is not started.");
            }
            string id = "sub-" + Interlocked.Increment(ref lastSubscription);
            MessageConsumer consumer = new MessageConsumer();
            lock (consumers)
            {
                consumers[id] = consumer;
            }
            Send("SUBSCRIBE", "id", id, "destination", destination, "ack", "auto");
            return consumer;
        }

        private void Shutdown()
        {
            lock (stateLock)
            {
                if (closed)
                {
                    return;
                }
                closed = true;
            }
            if (connected)
            {
                try
                {
                    Send("DISCONNECT", "receipt", DisconnectReceipt);
                    if (Thread.CurrentThread != reader)
                    {
                        disconnected.WaitOne(2000);
                    }
                }
                catch (Exception)
                {
                    // The broker is already gone; closing the socket is all that is left.
                }
            }
            client.Close();
            if (reader != null && Thread.CurrentThread != reader)
            {
                reader.Join(2000);
            }
        }

        private void ReadFrames()
        {
            try
            {
                StompFrame frame;
                while ((frame = StompFrame.Read(input)) != null)
                {
                    if (frame.Command == "MESSAGE")
                    {
                        MessageConsumer consumer;
                        lock (consumers)
                        {
                            consumers.TryGetValue(frame.Header("subscription") ?? "", out consumer);
                        }
                        if (consumer != null)
                        {
                            consumer.Deliver(new TextMessage(frame.BodyText));
                        }
                    }
                    else if (frame.Command == "RECEIPT" && frame.Header("receipt-id") == DisconnectReceipt)
                    {
                        disconnected.Set();
                    }
                    else if (frame.Command == "ERROR")
                    {
                        Trace.TraceWarning("STOMP broker error: " + frame.Header("message"));
                    }
                }
            }
            catch (Exception)
            {
                // The socket was closed by Stop/Close or the broker went away: the reader ends quietly.
            }
            finally
            {
                disconnected.Set();
            }
        }

        private void Send(string command, params string[] headers)
        {
            byte[] frame = StompFrame.Encode(command, headers);
            lock (writeLock)
            {
                output.Write(frame, 0, frame.Length);
                output.Flush();
            }
        }
    }

    internal class Session : ISession
    {
        private readonly Connection connection;

        public Session(Connection connection)
        {
            this.connection = connection;
        }

        public IMessageConsumer CreateConsumer(IDestination destination)
        {
            ActiveMQQueue queue = destination as ActiveMQQueue;
            if (queue == null)
            {
                throw new NotSupportedException("Only ActiveMQQueue destinations are supported.");
            }
            return connection.Subscribe("/queue/" + queue.QueueName);
        }
    }

    internal class MessageConsumer : IMessageConsumer
    {
        private readonly object sync = new object();
        private readonly Queue<IMessage> pending = new Queue<IMessage>();
        private MessageListener listener;

        /// <summary>
        /// Called on the reader thread for each message. Messages that arrive before a listener is
        /// added wait, and go to the first one added.
        /// </summary>
        public event MessageListener Listener
        {
            add
            {
                lock (sync)
                {
                    listener += value;
                    while (listener != null && pending.Count > 0)
                    {
                        Dispatch(pending.Dequeue());
                    }
                }
            }
            remove
            {
                lock (sync)
                {
                    listener -= value;
                }
            }
        }

        internal void Deliver(IMessage message)
        {
            lock (sync)
            {
                if (listener == null)
                {
                    pending.Enqueue(message);
                }
                else
                {
                    Dispatch(message);
                }
            }
        }

        private void Dispatch(IMessage message)
        {
            try
            {
                listener(message);
            }
            catch (Exception ex)
            {
                // A failing listener must not end the reader thread.
                Trace.TraceWarning("Message listener failed: " + ex.Message);
            }
        }
    }

    internal class TextMessage : ITextMessage
    {
        public TextMessage(string text)
        {
            Text = text;
        }

        public string Text { get; private set; }
    }

    /// <summary>One STOMP frame: reading from the broker and encoding the client's frames.</summary>
    internal class StompFrame
    {
        private static readonly Encoding Utf8 = new UTF8Encoding(false);

        private readonly Dictionary<string, string> headers = new Dictionary<string, string>(StringComparer.Ordinal);

        private StompFrame(string command)
        {
            Command = command;
        }

        public string Command { get; private set; }

        public byte[] Body { get; private set; }

        public string BodyText
        {
            get { return Utf8.GetString(Body); }
        }

        public string Header(string name)
        {
            string value;
            return headers.TryGetValue(name, out value) ? value : null;
        }

        /// <summary>Reads the next frame; null when the stream ends between frames.</summary>
        public static StompFrame Read(Stream stream)
        {
            string command;
            do
            {
                command = ReadLine(stream);
                if (command == null)
                {
                    return null;
                }
            } while (command.Length == 0); // end-of-lines between frames

            StompFrame frame = new StompFrame(command);
            // CONNECT and CONNECTED frames escape nothing in their headers.
            bool escaped = command != "CONNECTED";
            string line;
            while ((line = ReadLine(stream)) != null && line.Length != 0)
            {
                int colon = line.IndexOf(':');
                if (colon < 0)
                {
                    continue;
                }
                string name = line.Substring(0, colon);
                string value = line.Substring(colon + 1);
                if (escaped)
                {
                    name = Unescape(name);
                    value = Unescape(value);
                }
                // Of a repeated header only the first counts.
                if (!frame.headers.ContainsKey(name))
                {
                    frame.headers[name] = value;
                }
            }
            if (line == null)
            {
                throw new EndOfStreamException("The stream ended inside a STOMP frame.");
            }

            int length;
            string contentLength = frame.Header("content-length");
            if (contentLength != null
                && int.TryParse(contentLength.Trim(), NumberStyles.None, CultureInfo.InvariantCulture, out length))
            {
                byte[] body = new byte[length];
                int done = 0;
                while (done < length)
                {
                    int n = stream.Read(body, done, length - done);
                    if (n <= 0)
                    {
                        throw new EndOfStreamException("The stream ended inside a STOMP frame.");
                    }
                    done += n;
                }
                if (ReadByte(stream) != 0)
                {
                    throw new IOException("A STOMP frame body was not followed by NUL.");
                }
                frame.Body = body;
            }
            else
            {
                MemoryStream body = new MemoryStream();
                int b;
                while ((b = ReadByte(stream)) != 0)
                {
                    body.WriteByte((byte)b);
                }
                frame.Body = body.ToArray();
            }
            return frame;
        }

        /// <summary>A frame without body; headers are name, value pairs.</summary>
        public static byte[] Encode(string command, string[] headers)
        {
            bool escape = command != "CONNECT";
            StringBuilder text = new StringBuilder(command).Append('\n');
            for (int i = 0; i + 1 < headers.Length; i += 2)
            {
                text.Append(escape ? Escape(headers[i]) : headers[i])
                    .Append(':')
                    .Append(escape ? Escape(headers[i + 1]) : headers[i + 1])
                    .Append('\n');
            }
            text.Append('\n').Append('\0');
            return Utf8.GetBytes(text.ToString());
        }

        private static string Escape(string value)
        {
            return value.Replace("\\", "\\\\").Replace("\r", "\\r").Replace("\n", "\\n").Replace(":", "\\c");
        }

        private static string Unescape(string value)
        {
            if (value.IndexOf('\\') < 0)
            {
                return value;
            }
            StringBuilder text = new StringBuilder(value.Length);
            for (int i = 0; i < value.Length; i++)
            {
                char c = value[i];
                if (c == '\\' && i + 1 < value.Length)
                {
                    char next = value[++i];
                    switch (next)
                    {
                        case 'r': text.Append('\r'); break;
                        case 'n': text.Append('\n'); break;
                        case 'c': text.Append(':'); break;
                        case '\\': text.Append('\\'); break;
                        default: text.Append('\\').Append(next); break;
                    }
                }
                else
                {
                    text.Append(c);
                }
            }
            return text.ToString();
        }

        /// <summary>A line without its LF (or CR LF); null when the stream ends before any byte.</summary>
        private static string ReadLine(Stream stream)
        {
            MemoryStream line = new MemoryStream();
            int b;
            while ((b = stream.ReadByte()) != '\n')
            {
                if (b < 0)
                {
                    if (line.Length == 0)
                    {
                        return null;
                    }
                    throw new EndOfStreamException("The stream ended inside a STOMP frame.");
                }
                line.WriteByte((byte)b);
            }
            byte[] bytes = line.ToArray();
            int count = bytes.Length > 0 && bytes[bytes.Length - 1] == '\r' ? bytes.Length - 1 : bytes.Length;
            return Utf8.GetString(bytes, 0, count);
        }

        private static int ReadByte(Stream stream)
        {
            int b = stream.ReadByte();
            if (b < 0)
            {
                throw new EndOfStreamException("The stream ended inside a STOMP frame.");
            }
            return b;
        }
    }
}
