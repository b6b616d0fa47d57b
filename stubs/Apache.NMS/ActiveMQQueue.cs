// Stand-in for the Apache NMS ActiveMQ client (not served by NuGet here), speaking STOMP: a queue
// destination, subscribed to as the STOMP destination /queue/<name>.
namespace Apache.NMS.ActiveMQ.Commands
{
    public class ActiveMQQueue : IDestination
    {
        public ActiveMQQueue(string name)
        {
            QueueName = name;
        }

        public string QueueName { get; private set; }
    }
}
