// Stand-in for the KFS notification web service (an outside server): a SOAP 1.1 endpoint on the
// loopback that answers sendNotification (action urn:sendNotification, namespace
// http://notification.wsc.kfs.galtarix.com) and keeps the API key and notifications it received.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml;

namespace KfsNotificationServer
{
    /// <summary>One notification as received: the number of its request, API key, ID, reason and fields (name, value) in order.</summary>
    public class ReceivedNotification
    {
        public int Request;
        public string ApiKey;
        public string ID;
        public string Reason;
        public List<KeyValuePair<string, string>> Fields = new List<KeyValuePair<string, string>>();
    }

    public class NotificationServer
    {
        private const string Namespace = "http://notification.wsc.kfs.galtarix.com";
        private readonly HttpListener m_listener = new HttpListener();
        private readonly List<ReceivedNotification> m_received = new List<ReceivedNotification>();
        private readonly object m_lock = new object();
        private int m_requests;

        /// <summary>Called for every notification received, before the request is answered.</summary>
        public event Action<ReceivedNotification> Received;

        public NotificationServer(int port)
        {
            m_listener.Prefixes.Add("http://localhost:" + port + "/");
        }

        /// <summary>Number of sendNotification requests answered.</summary>
        public int Requests { get { lock (m_lock) return m_requests; } }

        /// <summary>The notifications received so far.</summary>
        public List<ReceivedNotification> Notifications
        {
            get { lock (m_lock) return new List<ReceivedNotification>(m_received); }
        }

        public void Start()
        {
            m_listener.Start();
            new Thread(Listen) { IsBackground = true, Name = "KfsNotificationServer" }.Start();
        }

        public void Stop()
        {
            m_listener.Close();
        }

        /// <summary>Waits until at least count requests were answered.</summary>
        public bool WaitForRequests(int count, int millisecondsTimeout)
        {
            lock (m_lock)
            {
                DateTime end = DateTime.UtcNow.AddMilliseconds(millisecondsTimeout);
                while (m_requests < count)
                {
                    TimeSpan left = end - DateTime.UtcNow;
                    if (left <= TimeSpan.Zero || !Monitor.Wait(m_lock, left))
                        return m_requests >= count;
                }
                return true;
            }
        }

        private void Listen()
        {
            while (m_listener.IsListening)
            {
                HttpListenerContext context;
                try { context = m_listener.GetContext(); }
                catch (Exception) { return; }
                try { Answer(context); }
                catch (Exception e) { Console.Error.WriteLine(e.Message); }
            }
        }

        private void Answer(HttpListenerContext context)
        {
            string action = (context.Request.Headers["SOAPAction"] ?? "").Trim('"');
            string body;
            using (StreamReader reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                body = reader.ReadToEnd();

            List<ReceivedNotification> notifications = null;
            string fault = null;
            if (context.Request.HttpMethod != "POST" || action != "urn:sendNotification")
                fault = "Unknown operation " + action;
            else
            {
                try { notifications = Parse(body); }
                catch (XmlException e) { fault = e.Message; }
            }

            if (notifications != null)
            {
                lock (m_lock)
                {
                    m_requests++;
                    foreach (ReceivedNotification n in notifications)
                        n.Request = m_requests;
                    m_received.AddRange(notifications);
                    Monitor.PulseAll(m_lock);
                }
                Action<ReceivedNotification> handler = Received;
                if (handler != null)
                    foreach (ReceivedNotification n in notifications)
                        handler(n);
            }

            string reply = fault == null
                ? "<sendNotificationResponse xmlns=\"" + Namespace + "\"><return /></sendNotificationResponse>"
                : "<soap:Fault><faultcode>soap:Client</faultcode><faultstring>" + System.Security.SecurityElement.Escape(fault) + "</faultstring></soap:Fault>";
            byte[] bytes = Encoding.UTF8.GetBytes(
                "<?xml version=\"1.0\" encoding=\"utf-8\"?><soap:Envelope xmlns:soap=\"http://schemas.xmlsoap.org/soap/envelope/\"><soap:Body>"
                + reply + "</soap:Body></soap:Envelope>");
            context.Response.StatusCode = fault == null ? 200 : 500;
            context.Response.ContentType = "text/xml; charset=utf-8";
            context.Response.ContentLength64 = bytes.Length;
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.Close();
        }

        // The request body: <request><apiKey/><notifications><notificationID/><notificationReason/>
        // <fields><name/><value/></fields>...</notifications>...</request>, matched by local names.
        private static List<ReceivedNotification> Parse(string body)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(body);
            List<ReceivedNotification> result = new List<ReceivedNotification>();
            XmlNodeList keys = doc.GetElementsByTagName("apiKey", Namespace);
            string apiKey = keys.Count > 0 ? keys[0].InnerText : null;
            foreach (XmlElement n in doc.GetElementsByTagName("notifications", Namespace))
            {
                ReceivedNotification received = new ReceivedNotification { ApiKey = apiKey };
                foreach (XmlNode child in n.ChildNodes)
                {
                    if (child.LocalName == "notificationID")
                        received.ID = child.InnerText;
                    else if (child.LocalName == "notificationReason")
                        received.Reason = child.InnerText;
                    else if (child.LocalName == "fields")
                    {
                        string name = null, value = null;
                        foreach (XmlNode f in child.ChildNodes)
                        {
                            if (f.LocalName == "name") name = f.InnerText;
                            else if (f.LocalName == "value") value = f.InnerText;
                        }
                        received.Fields.Add(new KeyValuePair<string, string>(name, value));
                    }
                }
                result.Add(received);
            }
            return result;
        }

        /// <summary>KfsNotificationServer.exe [port]: serves until killed and prints what it receives.</summary>
        public static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 8085;
            NotificationServer server = new NotificationServer(port);
            server.Received += n =>
            {
                StringBuilder line = new StringBuilder();
                line.AppendFormat("apiKey={0} id={1} reason={2}", n.ApiKey, n.ID, n.Reason);
                foreach (KeyValuePair<string, string> f in n.Fields)
                    line.AppendFormat(" {0}={1}", f.Key, f.Value);
                Console.WriteLine(line);
            };
            server.Start();
            Console.WriteLine("KFS notification stand-in listening on http://localhost:" + port + "/");
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
