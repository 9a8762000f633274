namespace HHQuery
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
    [System.Web.Services.WebServiceBindingAttribute(Name="HHQueryWSSoap", Namespace="http://gticket.welsanex.ie/")]
    public class HHQueryWS : System.Web.Services.Protocols.SoapHttpClientProtocol {

        public HHQueryWS() {
            string urlSetting = System.Configuration.ConfigurationManager.AppSettings["HHQuery.HHQueryWS"];
            if ((urlSetting != null)) {
                this.Url = urlSetting;
            }
            else {
                this.Url = "http://localhost/HandheldQueryWS/HHQueryWS.asmx";
            }
        }

        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://gticket.welsanex.ie/getDataForHandheld", RequestNamespace="http://gticket.welsanex.ie/", ResponseNamespace="http://gticket.welsanex.ie/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("HHQueryWSResponse", IsNullable=true)]
        public HHQueryWSResponse getDataForHandheld([System.Xml.Serialization.XmlElementAttribute(IsNullable=true)] HHQueryWSRequest HHQueryWSRequest) {
            object[] results = this.Invoke("getDataForHandheld", new object[] {
                        HHQueryWSRequest});
            return ((HHQueryWSResponse)(results[0]));
        }

        public System.IAsyncResult BegingetDataForHandheld(HHQueryWSRequest HHQueryWSRequest, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("getDataForHandheld", new object[] {
                        HHQueryWSRequest}, callback, asyncState);
        }
        
        public HHQueryWSResponse EndgetDataForHandheld(System.IAsyncResult asyncResult) {
            object[] results = this.EndInvoke(asyncResult);
            return ((HHQueryWSResponse)(results[0]));
        }

        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://gticket.welsanex.ie/ValidateTicketRangeAllocation", RequestNamespace="http://gticket.welsanex.ie/", ResponseNamespace="http://gticket.welsanex.ie/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        [return: System.Xml.Serialization.XmlElementAttribute("ValidateTicketRangeResponse", IsNullable=true)]
        public ValidateTicketRangeResponse ValidateTicketRangeAllocation([System.Xml.Serialization.XmlElementAttribute(IsNullable=true)] ValidateTicketRangeRequest ValidateTicketRangeRequest) {
            object[] results = this.Invoke("ValidateTicketRangeAllocation", new object[] {
                        ValidateTicketRangeRequest});
            return ((ValidateTicketRangeResponse)(results[0]));
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://gticket.welsanex.ie/")]
    public class HHQueryWSRequest {
        
        private int countryIDField;
        
        private int categoryIDField;
        
        private int typeIDField;
        
        private int locationIDField;
        
        private int attendantIDField;
        
        public int countryID {
            get {
                return this.countryIDField;
            }
            set {
                this.countryIDField = value;
            }
        }
        
        public int categoryID {
            get {
                return this.categoryIDField;
            }
            set {
                this.categoryIDField = value;
            }
        }
        
        public int typeID {
            get {
                return this.typeIDField;
            }
            set {
                this.typeIDField = value;
            }
        }
        
        public int locationID {
            get {
                return this.locationIDField;
            }
            set {
                this.locationIDField = value;
            }
        }
        
        public int attendantID {
            get {
                return this.attendantIDField;
            }
            set {
                this.attendantIDField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://gticket.welsanex.ie/")]
    public class HHQueryWSResponse {
        
        private string statusMessageField;
        
        private string attendantNameField;
        
        private string countryField;
        
        private string categoryField;
        
        private string typeField;
        
        private string permitZoneField;
        
        private string locationNameField;
        
        public string statusMessage {
            get {
                return this.statusMessageField;
            }
            set {
                this.statusMessageField = value;
            }
        }
        
        public string attendantName {
            get {
                return this.attendantNameField;
            }
            set {
                this.attendantNameField = value;
            }
        }
        
        public string country {
            get {
                return this.countryField;
            }
            set {
                this.countryField = value;
            }
        }
        
        public string category {
            get {
                return this.categoryField;
            }
            set {
                this.categoryField = value;
            }
        }
        
        public string type {
            get {
                return this.typeField;
            }
            set {
                this.typeField = value;
            }
        }
        
        public string permitZone {
            get {
                return this.permitZoneField;
            }
            set {
                this.permitZoneField = value;
            }
        }
        
        public string locationName {
            get {
                return this.locationNameField;
            }
            set {
                this.locationNameField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://gticket.welsanex.ie/")]
    public class ValidateTicketRangeRequest {
        
        private string handheldidField;
        
        private string userloginnameField;
        
        private int organisationidField;
        
        public string handheldid {
            get {
                return this.handheldidField;
            }
            set {
                this.handheldidField = value;
            }
        }
        
        public string userloginname {
            get {
                return this.userloginnameField;
            }
            set {
                this.userloginnameField = value;
            }
        }
        
        public int organisationid {
            get {
                return this.organisationidField;
            }
            set {
                this.organisationidField = value;
            }
        }
    }
    
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.3752.0")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://gticket.welsanex.ie/")]
    public class ValidateTicketRangeResponse {
        
        private string validField;
        
        public string valid {
            get {
                return this.validField;
            }
            set {
                this.validField = value;
            }
        }
    }
}
