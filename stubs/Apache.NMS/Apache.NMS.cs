// Stand-in for the Apache NMS ActiveMQ client (not served by NuGet here), speaking STOMP: the
// Apache.NMS interfaces, holding only the members the program's QueueListener calls.
namespace Apache.NMS
{
    public delegate void MessageListener(IMessage message);

    public interface IMessage
    {
    }

    public interface ITextMessage : IMessage
    {
        string Text { get; }
    }

    /// <summary>A place messages are sent to and consumed from (here only ActiveMQQueue).</summary>
    public interface IDestination
    {
    }

    public interface IConnectionFactory
    {
        IConnection CreateConnection();
    }

    public interface IConnection
    {
        string ClientId { get; set; }
        void Start();
        void Stop();
        void Close();
        ISession CreateSession();
    }

    public interface ISession
    {
        IMessageConsumer CreateConsumer(IDestination destination);
    }

    public interface IMessageConsumer
    {
        event MessageListener Listener;
    }
}
