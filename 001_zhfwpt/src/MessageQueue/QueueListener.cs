/*
 * Receives text messages from an ActiveMQ broker and hands them to a queue supplied by the caller.
 * The constructor picks the broker address and creates the connection. Start then sets the client
 * id, starts the connection and attaches OnMessage to a point-to-point queue named after that id.
 * Stop stops and closes the connection. Every failure is logged rather than thrown, so callers get
 * no exception from any of these methods.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using Apache.NMS;
using Apache.NMS.ActiveMQ;
using Apache.NMS.ActiveMQ.Commands;
using AppConfig;
using log4net;

namespace MessageQueue
{
    class QueueListener
    {
        private IConnectionFactory connectionFactory;     //连接工厂
        private IConnection connection;                   //连接

        private string brokerUri;
        private string clientID;

        private Queue<string> receiveMessage;

        private static readonly ILog log = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        public QueueListener(Queue<string> msgQueue)
        {
            brokerUri = "activemq:tcp://localhost:61616";
            clientID = "";
            try
            {
                receiveMessage = msgQueue;

                // A blank or whitespace-only BrokerUri keeps the localhost default; a null
                // BrokerUri throws here and lands in the catch.
                if (AppSettings.BrokerUri.Trim().Length != 0) {
                    brokerUri = AppSettings.BrokerUri;
                }
                clientID = AppSettings.ClientId;
                connectionFactory = new ConnectionFactory(brokerUri); //创建连接工厂，brokerUri是连接地址
                connection = connectionFactory.CreateConnection();//根据连接工厂创建连接。
            }
            catch (Exception ex) {
                // After a failure here connection stays null, so Start and Stop later throw inside
                // their own try blocks and only log.
                log.Error("连接服务器失败。" + ex.Message);
            }
               
        }

        //开始监听
        public void Start() {            
            try
            {
                connection.ClientId = clientID; //每个connection要有个唯一的ClientID
                //开始监听
                connection.Start();
                ISession session = connection.CreateSession();//建立会话。会话用于消息等操作。
                IMessageConsumer consumer = session.CreateConsumer(new ActiveMQQueue(clientID));        //点对点方式（p2p），队列名为clientID
                consumer.Listener += new MessageListener(OnMessage);//设置监听。消息监听器

            }
            catch (Exception ex) {
                log.Error(ex.Message);
            }

            

        }

        
        //停止监听
        public void Stop() {
            try
            {
                //关闭服务
                connection.Stop();//停止连接
                connection.Close();//关闭连接
            }
            catch (Exception ex)
            {
                log.Error(ex.Message);
            }
            

        }

        //获取监听返回的消息
        private void OnMessage(IMessage message)
        {
            // Using as yields null for a non-text message; reading Text then throws, and the catch
            // logs it without enqueueing anything.
            ITextMessage textMessage = message as ITextMessage;
            try
            {                

                // The queue object passed to the constructor is the lock, so any code reading that
                // queue must lock the same instance.
                lock (receiveMessage)
                {
                    receiveMessage.Enqueue(textMessage.Text);
                }
                log.Info(Resources2.LocalStrings.GetString(1170) + textMessage.Text);
            }
            catch (Exception ex) {
                log.Error("接收服务器主动消息失败。消息：" + ex.Message);
            }            

        }
    }

}
