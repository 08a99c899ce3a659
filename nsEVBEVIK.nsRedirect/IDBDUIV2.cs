/*
 * Declares the redirect contract: public product-list queries, XML request processing and
 * connection reset, plus an internal extension adding per-product login, log and communication
 * file access and a simpler XML send.
 */
namespace nsEVBEVIK.nsRedirect {

    public interface IDBDUIV2 {

        string GetTEProductList();

        string GetBTProductList();

        string GetKAProductList();

        string GetProductList(string AProductType);

        int ProcessXML(string AProductGUID, string ARequest, string ARequestData, out string AResponse, out string AResponseData);

        void ResetActiveConnections();
    }

    public interface IDBDUIV2Internal : IDBDUIV2 {

        bool SetLoginInformation(string AProductGUID, string AUserName, string AUserPwd);

        bool GetCurrentLoginUserName(string AProductGUID, out string AUserName);

        string GetLogFile(string AProductGUID);

        string GetCommFile(string AProductGUID);

        int SendXML(string AProductGUID, string ARequest, out string AResponse);
    }
}
