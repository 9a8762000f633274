namespace getPermitData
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
    [System.Web.Services.WebServiceBindingAttribute(Name="HHgetPermitDataSoap", Namespace="http://gticket.welsanex.ie/")]
    public class HHgetPermitData : System.Web.Services.Protocols.SoapHttpClientProtocol {
        
        private System.Threading.SendOrPostCallback HHGetPermitByRegOperationCompleted;

        public HHgetPermitData() {
            string urlSetting = System.Configuration.ConfigurationManager.AppSettings["getPermitData.HHgetPermitData"];
            if ((urlSetting != null)) {
                this.Url = urlSetting;
            }
            else {
                this.Url = "http://localhost/TallaLor97/gTicketWebService/HHgetPermitData.asmx";
            }
        }

        public event HHGetPermitByRegCompletedEventHandler HHGetPermitByRegCompleted;

        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://gticket.welsanex.ie/HHGetPermitByReg", RequestNamespace="http://gticket.welsanex.ie/", ResponseNamespace="http://gticket.welsanex.ie/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("HHGetPermitByRegResponse", IsNullable=true)]
        public HHGetPermitByRegResponse HHGetPermitByReg([System.Xml.Serialization.XmlElementAttribute(IsNullable=true)] HHGetPermitByRegRequest HHGetPermitByRegRequest) {
            object[] results = this.Invoke("HHGetPermitByReg", new object[] {
                        HHGetPermitByRegRequest});
            return ((HHGetPermitByRegResponse)(results[0]));
        }

        public System.IAsyncResult BeginHHGetPermitByReg(HHGetPermitByRegRequest HHGetPermitByRegRequest, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("HHGetPermitByReg", new object[] {
                        HHGetPermitByRegRequest}, callback, asyncState);
        }
        
        public HHGetPermitByRegResponse EndHHGetPermitByReg(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((HHGetPermitByRegResponse)(results[0]));
        }

        public void HHGetPermitByRegAsync(HHGetPermitByRegRequest HHGetPermitByRegRequest) {
            this.HHGetPermitByRegAsync(HHGetPermitByRegRequest, null);
        }

        public void HHGetPermitByRegAsync(HHGetPermitByRegRequest HHGetPermitByRegRequest, object userState) {
            if ((this.HHGetPermitByRegOperationCompleted == null)) {
                this.HHGetPermitByRegOperationCompleted = new System.Threading.SendOrPostCallback(this.OnHHGetPermitByRegOperationCompleted);
            }
            this.InvokeAsync("HHGetPermitByReg", new object[] {
                        HHGetPermitByRegRequest}, this.HHGetPermitByRegOperationCompleted, userState);
        }
        
        private void OnHHGetPermitByRegOperationCompleted(object arg) {
            if ((this.HHGetPermitByRegCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.HHGetPermitByRegCompleted(this, new HHGetPermitByRegCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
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
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://gticket.welsanex.ie/")]
    public class HHGetPermitByRegRequest {
        
        private string plateNumberField;
        
        private int vehicleCountryIDField;
        
        private int vehicleCategoryIDField;
        
        private int vehicleTypeIDField;
        
        private string localeField;
        
        private string operationField;
        
        public string plateNumber {
            get {
                return this.plateNumberField;
            }
            set {
                this.plateNumberField = value;
            }
        }
        
        public int vehicleCountryID {
            get {
                return this.vehicleCountryIDField;
            }
            set {
                this.vehicleCountryIDField = value;
            }
        }
        
        public int vehicleCategoryID {
            get {
                return this.vehicleCategoryIDField;
            }
            set {
                this.vehicleCategoryIDField = value;
            }
        }
        
        public int vehicleTypeID {
            get {
                return this.vehicleTypeIDField;
            }
            set {
                this.vehicleTypeIDField = value;
            }
        }
        
        public string locale {
            get {
                return this.localeField;
            }
            set {
                this.localeField = value;
            }
        }
        
        public string operation {
            get {
                return this.operationField;
            }
            set {
                this.operationField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://gticket.welsanex.ie/")]
    public class HHPermit {
        
        private string permitNumberField;
        
        private string permitTypeField;
        
        private System.DateTime dateIssuedField;
        
        private System.DateTime dateValidUntilField;
        
        private string stageField;
        
        private int stageIDField;
        
        private string zoneField;
        
        private decimal renewalFeesField;
        
        private bool renewableField;
        
        private bool processPaymentField;
        
        private string gracePeriodField;
        
        public string permitNumber {
            get {
                return this.permitNumberField;
            }
            set {
                this.permitNumberField = value;
            }
        }
        
        public string permitType {
            get {
                return this.permitTypeField;
            }
            set {
                this.permitTypeField = value;
            }
        }
        
        public System.DateTime dateIssued {
            get {
                return this.dateIssuedField;
            }
            set {
                this.dateIssuedField = value;
            }
        }
        
        public System.DateTime dateValidUntil {
            get {
                return this.dateValidUntilField;
            }
            set {
                this.dateValidUntilField = value;
            }
        }
        
        public string stage {
            get {
                return this.stageField;
            }
            set {
                this.stageField = value;
            }
        }
        
        public int stageID {
            get {
                return this.stageIDField;
            }
            set {
                this.stageIDField = value;
            }
        }
        
        public string zone {
            get {
                return this.zoneField;
            }
            set {
                this.zoneField = value;
            }
        }
        
        public decimal renewalFees {
            get {
                return this.renewalFeesField;
            }
            set {
                this.renewalFeesField = value;
            }
        }
        
        public bool renewable {
            get {
                return this.renewableField;
            }
            set {
                this.renewableField = value;
            }
        }
        
        public bool processPayment {
            get {
                return this.processPaymentField;
            }
            set {
                this.processPaymentField = value;
            }
        }
        
        public string gracePeriod {
            get {
                return this.gracePeriodField;
            }
            set {
                this.gracePeriodField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://gticket.welsanex.ie/")]
    public class HHGetPermitByRegResponse {
        
        private string response_codeField;
        
        private string response_levelField;
        
        private string response_messageField;
        
        private HHPermit[] permitsField;
        
        public string response_code {
            get {
                return this.response_codeField;
            }
            set {
                this.response_codeField = value;
            }
        }
        
        public string response_level {
            get {
                return this.response_levelField;
            }
            set {
                this.response_levelField = value;
            }
        }
        
        public string response_message {
            get {
                return this.response_messageField;
            }
            set {
                this.response_messageField = value;
            }
        }
        
        [System.Xml.Serialization.XmlArrayItemAttribute("permit")]
        public HHPermit[] Permits {
            get {
                return this.permitsField;
            }
            set {
                this.permitsField = value;
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    public delegate void HHGetPermitByRegCompletedEventHandler(object sender, HHGetPermitByRegCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class HHGetPermitByRegCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        
        private object[] results;
        
        internal HHGetPermitByRegCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        public HHGetPermitByRegResponse Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((HHGetPermitByRegResponse)(this.results[0]));
            }
        }
    }
}
