namespace Galtarix.AscentCapture.BatchNotification.KfsNotificationService {
    using System.ServiceModel;
    
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    [System.ServiceModel.MessageContractAttribute(WrapperName="sendNotificationRequest", WrapperNamespace="http://notification.wsc.kfs.galtarix.com", IsWrapped=true)]
    public class sendNotificationRequest {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://notification.wsc.kfs.galtarix.com", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(IsNullable=true)]
        public NotificationRequest request;
        
        public sendNotificationRequest() {
        }
        
        public sendNotificationRequest(NotificationRequest request) {
            this.request = request;
        }
    }
    
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(NotificationRequest))]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://notification.wsc.kfs.galtarix.com")]
    public partial class WscRequest {
        
        private string apiKeyField;
        
        [System.Xml.Serialization.XmlElementAttribute(IsNullable=true, Order=0)]
        public string apiKey {
            get { return this.apiKeyField; }
            set { this.apiKeyField = value; }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://notification.wsc.kfs.galtarix.com")]
    public partial class NotificationRequest : WscRequest {
        
        private Notification[] notificationsField;
        
        [System.Xml.Serialization.XmlElementAttribute("notifications", IsNullable=true, Order=0)]
        public Notification[] notifications {
            get { return this.notificationsField; }
            set { this.notificationsField = value; }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://notification.wsc.kfs.galtarix.com")]
    public partial class Notification {
        
        private long notificationIDField;
        
        private bool notificationIDFieldSpecified;
        
        private string notificationReasonField;
        
        private NotificationField[] fieldsField;
        
        [System.Xml.Serialization.XmlElementAttribute(Order=0)]
        public long notificationID {
            get { return this.notificationIDField; }
            set { this.notificationIDField = value; }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool notificationIDSpecified {
            get { return this.notificationIDFieldSpecified; }
            set { this.notificationIDFieldSpecified = value; }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(IsNullable=true, Order=1)]
        public string notificationReason {
            get { return this.notificationReasonField; }
            set { this.notificationReasonField = value; }
        }
        
        [System.Xml.Serialization.XmlElementAttribute("fields", IsNullable=true, Order=2)]
        public NotificationField[] fields {
            get { return this.fieldsField; }
            set { this.fieldsField = value; }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://notification.wsc.kfs.galtarix.com")]
    public partial class NotificationField {
        
        private string nameField;
        
        private string valueField;
        
        [System.Xml.Serialization.XmlElementAttribute(IsNullable=true, Order=0)]
        public string name {
            get { return this.nameField; }
            set { this.nameField = value; }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(IsNullable=true, Order=1)]
        public string value {
            get { return this.valueField; }
            set { this.valueField = value; }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.42")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://notification.wsc.kfs.galtarix.com")]
    public partial class NotificationResponse {
    }
}
