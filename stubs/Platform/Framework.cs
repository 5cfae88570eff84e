// Stand-in for the points platform's framework (the MarsFramework namespaces), which loads the
// points bank adapter and can't be had here. It holds only what the adapter uses.
using System;
using System.Configuration;
using System.IO;
using System.Security.Cryptography;
using MarsFramework.Entities;
using Obvifen.RENVATEC.Entities.Core;
using Obvifen.RENVATEC.Entities.Performance;
using Obvifen.RENVATEC.Entities.Performance.Interfaces;
using Obvifen.RENVATEC.Entities.PointsBank;

namespace MarsFramework.Interfaces
{
    /// <summary>The platform's entry points into a points bank adapter.</summary>
    public interface IPointsBankImpl
    {
        AccountInfoSearchResult AccountInfo(ImplementationDataObject data);
        PointBalanceSearchResult PointBalance(ImplementationDataObject data);
        DemographicsSearchResult Demographics(ImplementationDataObject data);
        RedeemPointsSearchResult RedeemPoints(ImplementationDataObject data);
        ReturnPointsSearchResult ReturnPoints(ImplementationDataObject data);
        CancelPointsSearchResult CancelPoints(ImplementationDataObject data);
        ReversePointsSearchResult ReversePoints(ImplementationDataObject data);
        TransactionSearchResult TransactionHistory(ImplementationDataObject data);
        ServiceStausSearchResult ServiceStatusCheck(ImplementationDataObject data);
        HoldPointsSearchResult HoldPoints(ImplementationDataObject data);
        IssuePointsSearchResult IssuePoints(ImplementationDataObject data);
        AccountBalancesSearchResult AccountBalances(ImplementationDataObject data);
        TransactionExtendedSearchResult TransactionHistoryExtended(ImplementationDataObject data);
    }
}

namespace MarsFramework
{
    /// <summary>One call from the platform: the operation's request, the client and the parent event.</summary>
    public class ImplementationDataObject
    {
        public object MethodData { get; set; }
        public ApplicationData appData { get; set; }
        public IEvent iEvent { get; set; }
    }
}

namespace MarsFramework.Entities
{
    public class ApplicationData
    {
        public string ClientIdentifier { get; set; }
    }
}

namespace MarsFramework.Exceptions
{
    /// <summary>Platform statuses, each "code|detail template|status message".</summary>
    public static class ErrorFields
    {
        public const string SUCCESS = "100|{ExternalServiceCallName} request processed|Success";
        public const string PROCESS_FAILURE = "101|{ExternalServiceCallName} failed with error {ErrorCode}: {ErrorDescription}|Process failure";
        public const string BANK_IDENTIFIER_ERROR = "102|No points bank is configured for the client|Bank identifier error";
        public const string PARTICIPANT_ERROR = "103|The participant could not be identified|Participant error";
        public const string TIMEOUT = "104|The points bank did not answer in time|Timeout";
        public const string SUBSYTEM_EXCEPTION = "105|The points bank call failed|Subsystem exception";
        public const string PAYMENT_POINTS_ERROR = "106|The points could not be paid|Payment points error";
        public const string INVALID_TRANSACTIONID = "107|The transaction is not known|Invalid transaction id";
        public const string FAILOVER_SUCCESS = "108|The request was served by failover|Failover success";
        public const string INVALID_ORDER_NUMBER = "109|The order number is not valid|Invalid order number";
        public const string UNKNOWN_ERROR = "110|The points bank reported an unknown error|Unknown error";
        public const string NOT_IMPLEMENTED = "111|The points bank does not support this operation|Not implemented";
    }
}

namespace MarsFramework.Helpers
{
    /// <summary>
    /// Stand-in for the platform's event service: each call writes one line to standard error, so
    /// standard output stays free for a host's result.
    /// </summary>
    public static class EventServiceHelper
    {
        private static readonly string[] ServiceCodes = { "Fusion.AccountInfo", "Fusion.PointBalance", "Fusion.ParticipantInfo", "Fusion.RedeemPoints", "Fusion.ReturnPoints" };

        public static void MakeLogEntry(string title, IEvent evt, Exception ex, string source, Severity severity)
        {
            MakeLogEntry(title, evt, source, ex.GetType().Name + ": " + ex.Message, severity);
        }

        public static void MakeLogEntry(string title, IEvent evt, string source, object message, Severity severity)
        {
            var status = (message as SearchResult)?.status;
            string text = status != null ? status.StatusCode + " " + status.StatusMessage : Convert.ToString(message);
            Console.Error.WriteLine("[log] {0} | event {1} transaction {2} | {3} | {4} | {5}", title, evt?.EventID, evt?.TransactionID, source, severity, text);
        }

        public static void CreateEvent(RENVATECEvent evt)
        {
            Console.Error.WriteLine("[event] service {0} | event {1} parent {2} transaction {3} | {4} | {5}", evt.ServiceID, evt.EventID, evt.ParentEvent?.EventID, evt.TransactionID, evt.ClientName, evt.Mode);
        }

        /// <summary>The number of a known service code, 0 for an unknown one.</summary>
        public static int GetServiceIdFromServiceCode(string serviceCode)
        {
            return Array.IndexOf(ServiceCodes, serviceCode) + 1;
        }
    }
}

namespace MarsFramework.Cryptography
{
    public static class AESEncryptionDecryption
    {
        /// <summary>
        /// Decrypts AES (CBC, PKCS7) cipher text to a UTF-8 string with the key and IV of the
        /// host's appSettings AesKey and AesIV (Base64).
        /// </summary>
        public static string DecryptStringFromBytes_Aes(byte[] cipherText)
        {
            using (Aes aes = Aes.Create())
            {
                aes.Key = Convert.FromBase64String(ConfigurationManager.AppSettings["AesKey"]);
                aes.IV = Convert.FromBase64String(ConfigurationManager.AppSettings["AesIV"]);
                using (var stream = new CryptoStream(new MemoryStream(cipherText), aes.CreateDecryptor(), CryptoStreamMode.Read))
                using (var reader = new StreamReader(stream))
                {
                    return reader.ReadToEnd();
                }
            }
        }
    }
}
