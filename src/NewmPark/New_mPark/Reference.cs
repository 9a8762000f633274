namespace New_mPark
{
    using System;
    using System.ComponentModel;
    using System.Diagnostics;
    using System.Web.Services;
    using System.Web.Services.Protocols;
    using System.Xml.Serialization;
    
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="ParkingIntegrationWSServiceSoap", Namespace="http://ws.mparking.telnenex.com/")]
    public class ParkingIntegrationWSService : System.Web.Services.Protocols.SoapHttpClientProtocol {
        
        private System.Threading.SendOrPostCallback getVirtualPermitByPlateNumberOperationCompleted;

        public ParkingIntegrationWSService() {
            string urlSetting = System.Configuration.ConfigurationManager.AppSettings["New_mPark.ParkingIntegrationWS"];
            if ((urlSetting != null)) {
                this.Url = urlSetting;
            }
            else {
                this.Url = "http://devpc.example/mParkSimulator/ParkingIntegrationWS.asmx";
            }
        }

        public event getVirtualPermitByPlateNumberCompletedEventHandler getVirtualPermitByPlateNumberCompleted;

        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://ws.mparking.telnenex.com/getVirtualPermitByPlateNumber", RequestNamespace="http://ws.mparking.telnenex.com/", ResponseNamespace="http://ws.mparking.telnenex.com/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public virtualPermitObject[] getVirtualPermitByPlateNumber(string PlateNumber) {
            object[] results = this.Invoke("getVirtualPermitByPlateNumber", new object[] {
                        PlateNumber});
            return ((virtualPermitObject[])(results[0]));
        }

        public System.IAsyncResult BegingetVirtualPermitByPlateNumber(string PlateNumber, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("getVirtualPermitByPlateNumber", new object[] {
                        PlateNumber}, callback, asyncState);
        }
        
        public virtualPermitObject[] EndgetVirtualPermitByPlateNumber(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((virtualPermitObject[])(results[0]));
        }

        public void getVirtualPermitByPlateNumberAsync(string PlateNumber) {
            this.getVirtualPermitByPlateNumberAsync(PlateNumber, null);
        }

        public void getVirtualPermitByPlateNumberAsync(string PlateNumber, object userState) {
            if ((this.getVirtualPermitByPlateNumberOperationCompleted == null)) {
                this.getVirtualPermitByPlateNumberOperationCompleted = new System.Threading.SendOrPostCallback(this.OngetVirtualPermitByPlateNumberOperationCompleted);
            }
            this.InvokeAsync("getVirtualPermitByPlateNumber", new object[] {
                        PlateNumber}, this.getVirtualPermitByPlateNumberOperationCompleted, userState);
        }
        
        private void OngetVirtualPermitByPlateNumberOperationCompleted(object arg) {
            if ((this.getVirtualPermitByPlateNumberCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.getVirtualPermitByPlateNumberCompleted(this, new getVirtualPermitByPlateNumberCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
            }
        }
        
        public new void CancelAsync(object userState) {
            base.CancelAsync(userState);
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://ws.mparking.telnenex.com/")]
    public class virtualPermitObject {
        
        private int amountChargedField;
        
        private bool amountChargedFieldSpecified;
        
        private string createdOnField;
        
        private int durationField;
        
        private bool durationFieldSpecified;
        
        private string expiryTimeField;
        
        private string plateColorField;
        
        private string plateNumberField;
        
        private string plateSourceField;
        
        private string plateTypeField;
        
        private string startTimeField;
        
        private string statusField;
        
        private string tariffField;
        
        private long vpIdField;
        
        private bool vpIdFieldSpecified;
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public int amountCharged {
            get {
                return this.amountChargedField;
            }
            set {
                this.amountChargedField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool amountChargedSpecified {
            get {
                return this.amountChargedFieldSpecified;
            }
            set {
                this.amountChargedFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string createdOn {
            get {
                return this.createdOnField;
            }
            set {
                this.createdOnField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public int duration {
            get {
                return this.durationField;
            }
            set {
                this.durationField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool durationSpecified {
            get {
                return this.durationFieldSpecified;
            }
            set {
                this.durationFieldSpecified = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string expiryTime {
            get {
                return this.expiryTimeField;
            }
            set {
                this.expiryTimeField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string plateColor {
            get {
                return this.plateColorField;
            }
            set {
                this.plateColorField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string plateNumber {
            get {
                return this.plateNumberField;
            }
            set {
                this.plateNumberField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string plateSource {
            get {
                return this.plateSourceField;
            }
            set {
                this.plateSourceField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string plateType {
            get {
                return this.plateTypeField;
            }
            set {
                this.plateTypeField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string startTime {
            get {
                return this.startTimeField;
            }
            set {
                this.startTimeField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string status {
            get {
                return this.statusField;
            }
            set {
                this.statusField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public string tariff {
            get {
                return this.tariffField;
            }
            set {
                this.tariffField = value;
            }
        }
        
        [System.Xml.Serialization.XmlElementAttribute(Form=System.Xml.Schema.XmlSchemaForm.Unqualified)]
        public long vpId {
            get {
                return this.vpIdField;
            }
            set {
                this.vpIdField = value;
            }
        }
        
        [System.Xml.Serialization.XmlIgnoreAttribute()]
        public bool vpIdSpecified {
            get {
                return this.vpIdFieldSpecified;
            }
            set {
                this.vpIdFieldSpecified = value;
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    public delegate void getVirtualPermitByPlateNumberCompletedEventHandler(object sender, getVirtualPermitByPlateNumberCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class getVirtualPermitByPlateNumberCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        
        private object[] results;
        
        internal getVirtualPermitByPlateNumberCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        public virtualPermitObject[] Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((virtualPermitObject[])(this.results[0]));
            }
        }
    }
}
