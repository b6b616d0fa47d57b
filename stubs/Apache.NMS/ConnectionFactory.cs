// Stand-in for the Apache NMS ActiveMQ client (not served by NuGet here), speaking STOMP 1.1/1.2
// over TCP to the broker named by an "activemq:tcp://host:port" (or "tcp://host:port") URI.
// Only what the program's QueueListener calls: connect, subscribe to a queue, receive text.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Apache.NMS.ActiveMQ.Commands;

namespace Apache.NMS.ActiveMQ
{
    public class ConnectionFactory : IConnectionFactory
    {
        private readonly Uri uri;

        public ConnectionFactory(string brokerUri)
        {
            uri = new Uri(brokerUri.Replace("activemq:", ""));
        }

        /// <summary>Opens the TCP connection to the broker; an unreachable broker throws here.</summary>
        public IConnection CreateConnection()
        {
            return new Connection(uri.Host, uri.Port);
        }
    }

    /// <summary>The connection, which is also its only session.</summary>
    internal class Connection : IConnection, ISession
    {
        private readonly string host;
        private readonly TcpClient client;
        private readonly Stream input;
        private readonly Dictionary<string, MessageConsumer> consumers = new Dictionary<string, MessageConsumer>();

        public Connection(string host, int port)
        {
            this.host = host;
            client = new TcpClient(host, port);
            input = new BufferedStream(client.GetStream());
        }

        public string ClientId { get; set; }

        /// <summary>
        /// Sends CONNECT, waits for CONNECTED (an ERROR reply throws) and starts the thread that
        /// reads the broker's frames.
        /// </summary>
        public void Start()
        {
            Send("CONNECT\naccept-version:1.1,1.2\nhost:" + host + (string.IsNullOrEmpty(ClientId) ? "" : "\nclient-id:" + ClientId));
            Frame reply = Frame.Read(input);
            if (reply.Command != "CONNECTED")
            {
                string message;
                reply.Headers.TryGetValue("message", out message);
                throw new IOException("The broker refused the connection: " + message);
            }
            new Thread(ReadFrames) { IsBackground = true }.Start();
        }

        /// <summary>Ends the connection (here Stop and Close both do; the program calls them together).</summary>
        public void Stop()
        {
            client.Close();
        }

        public void Close()
        {
            client.Close();
        }

        public ISession CreateSession()
        {
            return this;
        }

        /// <summary>Sends SUBSCRIBE (ack auto) for the queue; its MESSAGE frames go to the consumer.</summary>
        public IMessageConsumer CreateConsumer(IDestination destination)
        {
            string id = "/queue/" + ((ActiveMQQueue)destination).QueueName;
            MessageConsumer consumer = new MessageConsumer();
            lock (consumers)
            {
                consumers[id] = consumer;
            }
            Send("SUBSCRIBE\nid:" + id + "\ndestination:" + id + "\nack:auto");
            return consumer;
        }

        private void ReadFrames()
        {
            try
            {
                while (true)
                {
                    Frame frame = Frame.Read(input);
                    if (frame.Command == "MESSAGE")
                    {
                        MessageConsumer consumer;
                        lock (consumers)
                        {
                            consumer = consumers[frame.Headers["subscription"]];
                        }
                        consumer.Deliver(new TextMessage(Encoding.UTF8.GetString(frame.Body)));
                    }
                }
            }
            catch (Exception)
            {
                // The socket was closed by Stop/Close or the broker went away: the reader ends quietly.
            }
        }

        /// <summary>Sends a frame without body: the command and header lines.</summary>
        private void Send(string frame)
        {
            byte[] bytes = Encoding.UTF8.GetBytes(frame + "\n\n\0");
            client.GetStream().Write(bytes, 0, bytes.Length);
        }
    }

    internal class MessageConsumer : IMessageConsumer
    {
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
                lock (pending)
                {
                    listener += value;
                    while (pending.Count > 0)
                    {
                        listener(pending.Dequeue());
                    }
                }
            }
            remove
            {
                lock (pending)
                {
                    listener -= value;
                }
            }
        }

        internal void Deliver(IMessage message)
        {
            lock (pending)
            {
                if (listener == null)
                {
                    pending.Enqueue(message);
                }
                else
                {
                    listener(message);
                }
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

    /// <summary>One STOMP frame read from the broker.</summary>
    internal class Frame
    {
        public string Command;
        public readonly Dictionary<string, string> Headers = new Dictionary<string, string>();
        public byte[] Body;

        /// <summary>Reads the next frame; the stream's end throws.</summary>
        public static Frame Read(Stream stream)
        {
            Frame frame = new Frame();
            do
            {
                frame.Command = ReadLine(stream);
            } while (frame.Command.Length == 0); // end-of-lines between frames
            for (string line; (line = ReadLine(stream)).Length != 0; )
            {
                int colon = line.IndexOf(':');
                frame.Headers[line.Substring(0, colon)] = line.Substring(colon + 1);
            }
            // The body is content-length bytes when given, else up to the NUL that ends the frame.
            string length;
            MemoryStream body = new MemoryStream();
            if (frame.Headers.TryGetValue("content-length", out length))
            {
                for (int i = int.Parse(length); i > 0; i--)
                {
                    body.WriteByte((byte)ReadByte(stream));
                }
                ReadByte(stream);
            }
            else
            {
                for (int b; (b = ReadByte(stream)) != 0; )
                {
                    body.WriteByte((byte)b);
                }
            }
            frame.Body = body.ToArray();
            return frame;
        }

        /// <summary>A line without its LF (or CR LF).</summary>
        private static string ReadLine(Stream stream)
        {
            MemoryStream line = new MemoryStream();
            for (int b; (b = ReadByte(stream)) != '\n'; )
            {
                line.WriteByte((byte)b);
            }
            return Encoding.UTF8.GetString(line.ToArray()).TrimEnd('\r');
        }

        private static int ReadByte(Stream stream)
        {
            int b = stream.ReadByte();
            if (b < 0)
            {
                throw new EndOfStreamException();
            }
            return b;
        }
    }
}
