namespace ElvaRia.MediaStore.Components.StoreService {
    using System.Web.Services;
    using System.Web.Services.Description;
    using System.Web.Services.Protocols;

    /// <summary>
    /// SOAP client of the MediaStore store services (document/literal).
    /// </summary>
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [WebServiceBinding(Name = "MediaStoreServiceSoap", Namespace = ServiceNamespace)]
    public partial class MediaStoreService : SoapHttpClientProtocol {

        private const string ServiceNamespace = "http://storeservices.elvaria.com.au";

        public MediaStoreService() {
            this.Url = global::ElvaRia.MediaStore.Components.Properties.Settings.Default.ElvaRia_MediaStore_Components_StoreService_MediaStoreService;
        }

        [SoapDocumentMethod(ServiceNamespace + "/GetCustomerInformation2", RequestNamespace = ServiceNamespace, ResponseNamespace = ServiceNamespace, Use = SoapBindingUse.Literal, ParameterStyle = SoapParameterStyle.Wrapped)]
        public BaseResponseModelOfGetCustomerInformationResponseModel GetCustomerInformation2(string appId, string activationKey) {
            object[] results = this.Invoke("GetCustomerInformation2", new object[] { appId, activationKey });
            return (BaseResponseModelOfGetCustomerInformationResponseModel)results[0];
        }
    }

    /// <summary>
    /// Role of a store user (User.Mode, User.Role). The service's member names are not in the tree and
    /// nothing here reads them.
    /// </summary>
    [System.SerializableAttribute()]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace = "http://storeservices.elvaria.com.au")]
    public enum UserRole {
    }
}
