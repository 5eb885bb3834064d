/*
 * Acts as a SOAP client for the CheckPO web method, built on SoapHttpClientProtocol, and calls it
 * either synchronously or through a Begin/End pair. Both paths send the PO as the only argument
 * and unpack the same two-slot result array into a boolean and an out string.
 */
namespace BTCheckAvailabilityProxy.localhost {
    using System.Diagnostics;
    using System.Xml.Serialization;
    using System;
    using System.Web.Services.Protocols;
    using System.ComponentModel;
    using System.Web.Services;
    
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Web.Services.WebServiceBindingAttribute(Name="CheckAvailabilitySoap", Namespace="http://tempuri.org/")]
    public class CheckAvailability : System.Web.Services.Protocols.SoapHttpClientProtocol {
        
        public CheckAvailability() {
            // This is a fixed default endpoint; callers may set Url after construction to reach
            // another server.
            this.Url = "http://localhost/POcheckavailability/CheckAvailability.asmx";
        }
        
        [System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/CheckPO", RequestNamespace="http://tempuri.org/", ResponseNamespace="http://tempuri.org/", Use=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)]
        public bool CheckPO(string PO, out string processedPO) {
            object[] results = this.Invoke("CheckPO", new object[] {
                        PO});
            // Slot 0 holds the method's return value and slot 1 holds the out parameter, following
            // the wrapped response order.
            processedPO = ((string)(results[1]));
            return ((bool)(results[0]));
        }
        
        public System.IAsyncResult BeginCheckPO(string PO, System.AsyncCallback callback, object asyncState) {
            return this.BeginInvoke("CheckPO", new object[] {
                        PO}, callback, asyncState);
        }
        
        /// <summary>
        /// Needs the IAsyncResult that BeginCheckPO returned, and unpacks the results the same way
        /// CheckPO does.
        /// </summary>
        public bool EndCheckPO(System.IAsyncResult asyncResult, out string processedPO) {
            object[] results = this.EndInvoke(asyncResult);
            processedPO = ((string)(results[1]));
            return ((bool)(results[0]));
        }
    }
}
