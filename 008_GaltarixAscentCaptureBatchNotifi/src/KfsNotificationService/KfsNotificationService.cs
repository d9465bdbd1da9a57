namespace Galtarix.AscentCapture.BatchNotification.KfsNotificationService {
    using System.ServiceModel;
    
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    [System.ServiceModel.MessageContractAttribute(WrapperName="sendNotificationResponse", WrapperNamespace="http://notification.wsc.kfs.galtarix.com", IsWrapped=true)]
    public class sendNotificationResponse {
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://notification.wsc.kfs.galtarix.com", Order=0)]
        [System.Xml.Serialization.XmlElementAttribute(IsNullable=true)]
        public NotificationResponse @return;
        
        public sendNotificationResponse() {
        }
        
        public sendNotificationResponse(NotificationResponse @return) {
            this.@return = @return;
        }
    }

    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "3.0.0.0")]
    public class NotificationServicePortTypeClient : System.ServiceModel.ClientBase<NotificationServicePortType>, NotificationServicePortType {
        
        public NotificationServicePortTypeClient() {
        }
        
        public NotificationServicePortTypeClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public NotificationServicePortTypeClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public NotificationServicePortTypeClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public NotificationServicePortTypeClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }

        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        sendNotificationResponse NotificationServicePortType.sendNotification(sendNotificationRequest request) {
            return base.Channel.sendNotification(request);
        }
        
        public NotificationResponse sendNotification(NotificationRequest request) {
            sendNotificationRequest inValue = new sendNotificationRequest();
            inValue.request = request;
            sendNotificationResponse retVal = ((NotificationServicePortType)(this)).sendNotification(inValue);
            return retVal.@return;
        }
    }
}
