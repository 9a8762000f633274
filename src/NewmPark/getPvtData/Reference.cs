namespace getPvtData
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
    [System.Web.Services.WebServiceBindingAttribute(Name="HHgetPVTDataSoap", Namespace="http://gticket.welsanex.ie/")]
    public class HHgetPVTData : System.Web.Services.Protocols.SoapHttpClientProtocol {
        
        private System.Threading.SendOrPostCallback HHgetPVTsByRegOperationCompleted;

        public HHgetPVTData() {
            string urlSetting = System.Configuration.ConfigurationManager.AppSettings["getPvtData.HHgetPvtData"];
            if ((urlSetting != null)) {
                this.Url = urlSetting;
            }
            else {
                this.Url = "http://localhost/HandheldQueryWS/HHgetPvtData.asmx";
            }
        }

        public event HHgetPVTsByRegCompletedEventHandler HHgetPVTsByRegCompleted;

        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://gticket.welsanex.ie/HHgetPVTsByReg", RequestNamespace="http://gticket.welsanex.ie/", ResponseNamespace="http://gticket.welsanex.ie/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("HHGetPVTsResponse", IsNullable=true)]
        public HHGetPVTsResponse HHgetPVTsByReg([System.Xml.Serialization.XmlElementAttribute(IsNullable=true)] HHGetPVTsRequest HHGetPVTsRequest) {
            object[] results = this.Invoke("HHgetPVTsByReg", new object[] {
                        HHGetPVTsRequest});
            return ((HHGetPVTsResponse)(results[0]));
        }

        public System.IAsyncResult BeginHHgetPVTsByReg(HHGetPVTsRequest HHGetPVTsRequest, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("HHgetPVTsByReg", new object[] {
                        HHGetPVTsRequest}, callback, asyncState);
        }
        
        public HHGetPVTsResponse EndHHgetPVTsByReg(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((HHGetPVTsResponse)(results[0]));
        }

        public void HHgetPVTsByRegAsync(HHGetPVTsRequest HHGetPVTsRequest) {
            this.HHgetPVTsByRegAsync(HHGetPVTsRequest, null);
        }

        public void HHgetPVTsByRegAsync(HHGetPVTsRequest HHGetPVTsRequest, object userState) {
            if ((this.HHgetPVTsByRegOperationCompleted == null)) {
                this.HHgetPVTsByRegOperationCompleted = new System.Threading.SendOrPostCallback(this.OnHHgetPVTsByRegOperationCompleted);
            }
            this.InvokeAsync("HHgetPVTsByReg", new object[] {
                        HHGetPVTsRequest}, this.HHgetPVTsByRegOperationCompleted, userState);
        }
        
        private void OnHHgetPVTsByRegOperationCompleted(object arg) {
            if ((this.HHgetPVTsByRegCompleted != null)) {
                System.Web.Services.Protocols.InvokeCompletedEventArgs invokeArgs = ((System.Web.Services.Protocols.InvokeCompletedEventArgs)(arg));
                this.HHgetPVTsByRegCompleted(this, new HHgetPVTsByRegCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState));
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
    public class HHGetPVTsRequest {
        
        private string plateNumberField;
        
        private int vehicleCountryIDField;
        
        private int vehicleCategoryIDField;
        
        private int vehicleTypeIDField;
        
        private bool includeClosedField;
        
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
        
        public bool includeClosed {
            get {
                return this.includeClosedField;
            }
            set {
                this.includeClosedField = value;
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
    public class HHPVT {
        
        private string pvtNumberField;
        
        private System.DateTime issueDateField;
        
        private string stageField;
        
        private int stageIDField;
        
        private string vehicleCountryField;
        
        private string vehicleCategoryField;
        
        private string vehicleTypeField;
        
        private string plateNumberField;
        
        private string locationField;
        
        private decimal amountField;
        
        private bool canBePaidField;
        
        public string pvtNumber {
            get {
                return this.pvtNumberField;
            }
            set {
                this.pvtNumberField = value;
            }
        }
        
        public System.DateTime issueDate {
            get {
                return this.issueDateField;
            }
            set {
                this.issueDateField = value;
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
        
        public string vehicleCountry {
            get {
                return this.vehicleCountryField;
            }
            set {
                this.vehicleCountryField = value;
            }
        }
        
        public string vehicleCategory {
            get {
                return this.vehicleCategoryField;
            }
            set {
                this.vehicleCategoryField = value;
            }
        }
        
        public string vehicleType {
            get {
                return this.vehicleTypeField;
            }
            set {
                this.vehicleTypeField = value;
            }
        }
        
        public string plateNumber {
            get {
                return this.plateNumberField;
            }
            set {
                this.plateNumberField = value;
            }
        }
        
        public string location {
            get {
                return this.locationField;
            }
            set {
                this.locationField = value;
            }
        }
        
        public decimal amount {
            get {
                return this.amountField;
            }
            set {
                this.amountField = value;
            }
        }
        
        public bool canBePaid {
            get {
                return this.canBePaidField;
            }
            set {
                this.canBePaidField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://gticket.welsanex.ie/")]
    public class HHGetPVTsResponse {
        
        private string response_codeField;
        
        private string response_levelField;
        
        private string response_messageField;
        
        private HHPVT[] pVTsField;
        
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
        
        [System.Xml.Serialization.XmlArrayItemAttribute("pvt")]
        public HHPVT[] PVTs {
            get {
                return this.pVTsField;
            }
            set {
                this.pVTsField = value;
            }
        }
    }

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    public delegate void HHgetPVTsByRegCompletedEventHandler(object sender, HHgetPVTsByRegCompletedEventArgs e);

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    public partial class HHgetPVTsByRegCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        
        private object[] results;
        
        internal HHgetPVTsByRegCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        public HHGetPVTsResponse Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((HHGetPVTsResponse)(this.results[0]));
            }
        }
    }
}
