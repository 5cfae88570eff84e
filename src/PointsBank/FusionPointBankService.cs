/*
 * Adapts the platform's points-bank interface to an HTTP JSON points bank. It supports account
 * info, point balance, participant demographics, redeem, return and cancel, and answers
 * NOT_IMPLEMENTED for the other seven operations. Each ImplementationDataObject entry unwraps its
 * payload and calls a typed method, which sets the per-call fields, validates input while loading
 * a base URL from AppSettings, builds a bank request and passes it to a Process step. The Process
 * step calls an InvokeFusionFor* method that appends the account and action path to the URL, sends
 * the request through CallFusion and parses the reply with JavaScriptSerializer. Outcomes are
 * ServiceStatus values built by PopulateStatus from pipe-delimited ErrorFields strings, and bank
 * business errors are mapped by GetMarsStatusFromFusionResponse. Each HTTP call opens a child
 * provider event under the caller's event and closes it as Complete or Error.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Web.Script.Serialization;
using MarsFramework.Entities;
using MarsFramework.Exceptions;
using MarsFramework.Interfaces;
using Obvifen.RENVATEC.Entities.Core;
using Obvifen.RENVATEC.Entities.Participant;
using Obvifen.RENVATEC.Entities.PointsBank;
using Obvifen.RENVATEC.Entities.Performance;
using Obvifen.RENVATEC.Entities.Performance.Interfaces;
using MarsFramework;
using MarsFramework.Helpers;
using System.Configuration;
using Newtonsoft.Json;
using System.Security.Cryptography;
using MarsFramework.Cryptography;
namespace Fusion
{
    /// <summary>
    /// This is the points bank adapter. Each public call sets per-call fields (marsEvent,
    /// clientIdentifier, uri, providerEvent) before using them, so one instance must serve one call
    /// at a time. It derives from MarshalByRefObject, so it can be called across application
    /// domains by reference.
    /// </summary>
    [Serializable()]
    public class FusionPointBankService : MarshalByRefObject, IPointsBankImpl, IDisposable
    {
        /// <summary>
        /// Parent event for the current call, assigned first by each typed public method.
        /// Validation failures, the NOT_IMPLEMENTED operations and the ImplementationDataObject
        /// catch blocks all log against it. InitializeProviderEvent uses it both as the parent and
        /// as the source of ClientName for the child event.
        /// </summary>
        private IEvent marsEvent;
        /// <summary>
        /// Child event for the HTTP exchange in progress. InitializeProviderEvent replaces it at
        /// the start of every CallFusion. CallFusion and the InvokeFusionFor* catch blocks close it
        /// through UpdateProviderEvent, and the request, response and error log entries attach to
        /// it rather than to marsEvent.
        /// </summary>
        private IEvent providerEvent;
        /// <summary>
        /// One JavaScriptSerializer is shared by all calls on this instance. It reads response
        /// bodies using its default property-name matching.
        /// </summary>
        private JavaScriptSerializer serializer = new JavaScriptSerializer();
        /// <summary>
        /// The uri field holds the base URL loaded by the current Validate step, and the Invoke
        /// step extends it in place. Each call therefore needs a fresh validation before its HTTP
        /// request.
        /// </summary>
        private string uri;
        /// <summary>
        /// Client key copied from ApplicationData on each call. getURI prefixes it to the setting
        /// name, and CallFusion uses it for the optional header settings and in its log titles.
        /// With client "ACME", the keys read are "ACME:OrderServiceUri", "ACME:HeaderKey" and
        /// "ACME:HeaderKeyValue".
        /// </summary>
        private string clientIdentifier;
        /// <summary>
        /// Guards Dispose(bool) so its body runs once. A second Dispose, or the finalizer after an
        /// explicit Dispose, finds the flag already true.
        /// </summary>
        private bool disposed;

        /// <summary>
        /// Entry point used by the platform. MethodData is cast with "as", so a wrong payload type
        /// arrives as null and is reported as PARTICIPANT_ERROR by validation rather than as a cast
        /// error. Any exception thrown below becomes a PROCESS_FAILURE status instead of
        /// propagating.
        /// </summary>
        public AccountInfoSearchResult AccountInfo(ImplementationDataObject data)
        {
            AccountInfoSearchResult accountInfoResponse = null;

            try
            {
                // A null data argument throws NullReferenceException when MethodData is read,
                // inside the try, so it also ends as PROCESS_FAILURE. appData and iEvent are
                // passed on without checks, and a null appData fails inside the typed method.
                accountInfoResponse = AccountInfo(data.MethodData as ParticipantIdentity, data.appData, data.iEvent);
            }
            catch (Exception ex)
            {
                // Assignment happens only when the inner call returns, so the response is always
                // null inside this catch, and a fresh result is built.
                if (accountInfoResponse == null)
                {
                    accountInfoResponse = new AccountInfoSearchResult();
                }
                // The keys are substituted into the detail template of PROCESS_FAILURE, and
                // ErrorCode is the numeric first part of that same string. With a hypothetical
                // "7|{ExternalServiceCallName} error {ErrorCode}|Failed", the detail reads "Fusion
                // error 7" and the status code is 7.
                var parameters = new Dictionary<string, string>()
                {
                    {"ExternalServiceCallName","Fusion"},
                    {"ErrorCode",GetStatusCodeFromErrorMessage(ErrorFields.PROCESS_FAILURE).ToString()},
                    {"ErrorDescription","ProcessingError"}
                };
                // Because detail is requested, DetailedMessage holds the substituted template and
                // StatusMessage holds the third part of PROCESS_FAILURE. If that string had fewer
                // than three parts, PopulateStatus would throw here, and the exception would leave
                // this catch block.
                accountInfoResponse.status = PopulateStatus(ErrorFields.PROCESS_FAILURE, parameters, true);
                // The log uses marsEvent as the inner call last set it. If the failure happened
                // before that assignment, an earlier call's event is used.
                EventServiceHelper.MakeLogEntry("ProcessingError", marsEvent, ex, System.AppDomain.CurrentDomain.FriendlyName, Severity.Error);
                return accountInfoResponse;
            }
            // On the normal path the typed result is returned unchanged, so validation failures,
            // bank errors and transport failures keep their own status codes. PROCESS_FAILURE is
            // produced only for exceptions.
            return accountInfoResponse;
        }

        /// <summary>
        /// Wraps the typed PointBalance overload. A MethodData of another type arrives as null and
        /// is reported by validation. Validation checks the client setting first, so an
        /// unconfigured client reports BANK_IDENTIFIER_ERROR rather than PARTICIPANT_ERROR.
        /// </summary>
        public PointBalanceSearchResult PointBalance(ImplementationDataObject data)
        {
            PointBalanceSearchResult pointBalanceResponse = null;

            try
            {
                pointBalanceResponse = PointBalance(data.MethodData as ParticipantIdentity, data.appData, data.iEvent);
            }
            catch (Exception ex)
            {
                if (pointBalanceResponse == null)
                {
                    pointBalanceResponse = new PointBalanceSearchResult();
                }
                var parameters = new Dictionary<string, string>()
                {
                    {"ExternalServiceCallName","Fusion"},
                    {"ErrorCode",GetStatusCodeFromErrorMessage(ErrorFields.PROCESS_FAILURE).ToString()},
                    {"ErrorDescription","ProcessingError"}
                };
                pointBalanceResponse.status = PopulateStatus(ErrorFields.PROCESS_FAILURE, parameters, true);
                // The error is logged under marsEvent, not providerEvent. Failures raised before
                // any HTTP call, such as Convert.ToInt64 while the request is built, therefore
                // still attach to the caller's event.
                EventServiceHelper.MakeLogEntry("ProcessingError", marsEvent, ex, System.AppDomain.CurrentDomain.FriendlyName, Severity.Error);
                return pointBalanceResponse;
            }
            return pointBalanceResponse;
        }
        /// <summary>
        /// Wraps the typed Demographics overload. Exceptions raised there come back as
        /// PROCESS_FAILURE with the exception logged, for example a non-numeric account identifier,
        /// or a null middle initial in the bank's reply.
        /// </summary>
        public DemographicsSearchResult Demographics(ImplementationDataObject data)
        {
            DemographicsSearchResult demographicsResponse = null;

            try
            {
                demographicsResponse = Demographics(data.MethodData as ParticipantIdentity, data.appData, data.iEvent);
            }
            catch (Exception ex)
            {
                if (demographicsResponse == null)
                {
                    demographicsResponse = new DemographicsSearchResult();
                }
                var parameters = new Dictionary<string, string>()
                {
                    {"ExternalServiceCallName","Fusion"},
                    {"ErrorCode",GetStatusCodeFromErrorMessage(ErrorFields.PROCESS_FAILURE).ToString()},
                    {"ErrorDescription","ProcessingError"}
                };
                demographicsResponse.status = PopulateStatus(ErrorFields.PROCESS_FAILURE, parameters, true);
                EventServiceHelper.MakeLogEntry("ProcessingError", marsEvent, ex, System.AppDomain.CurrentDomain.FriendlyName, Severity.Error);
                return demographicsResponse;
            }
            return demographicsResponse;
        }

        /// <summary>
        /// Wraps the typed RedeemPoints overload. Failures during the HTTP exchange or
        /// deserialization are caught inside InvokeFusionForRedeemPoints and come back as TIMEOUT
        /// or SUBSYTEM_EXCEPTION. This catch therefore sees mainly request-building errors, such as
        /// an order id that does not fit an Int32.
        /// </summary>
        public RedeemPointsSearchResult RedeemPoints(ImplementationDataObject data)
        {
            RedeemPointsSearchResult redeemPointsResponse = null;

            try
            {
                redeemPointsResponse = RedeemPoints(data.MethodData as RedeemPointsSearchOptions, data.appData, data.iEvent);
            }
            catch (Exception ex)
            {
                if (redeemPointsResponse == null)
                {
                    redeemPointsResponse = new RedeemPointsSearchResult();
                }
                var parameters = new Dictionary<string, string>()
                {
                    {"ExternalServiceCallName","Fusion"},
                    {"ErrorCode",GetStatusCodeFromErrorMessage(ErrorFields.PROCESS_FAILURE).ToString()},
                    {"ErrorDescription","ProcessingError"}
                };
                redeemPointsResponse.status = PopulateStatus(ErrorFields.PROCESS_FAILURE, parameters, true);
                EventServiceHelper.MakeLogEntry("ProcessingError", marsEvent, ex, System.AppDomain.CurrentDomain.FriendlyName, Severity.Error);
                return redeemPointsResponse;
            }
            return redeemPointsResponse;
        }

        /// <summary>
        /// Wraps the typed ReturnPoints overload. Conversion failures in BuildReturnPointsRequest
        /// reach this catch and are reported as PROCESS_FAILURE with no transaction information;
        /// for example, an originalTransactionReferenceCode of "ABC" makes Convert.ToInt64 throw.
        /// </summary>
        public ReturnPointsSearchResult ReturnPoints(ImplementationDataObject data)
        {
            ReturnPointsSearchResult returnPointsResponse = null;

            try
            {
                returnPointsResponse = ReturnPoints(data.MethodData as ReturnPointsSearchOptions, data.appData, data.iEvent);
            }
            catch (Exception ex)
            {

                // Unlike the other wrappers, return and cancel always start a new result here,
                // because no partial result can reach this catch.
                returnPointsResponse = new ReturnPointsSearchResult();
                var parameters = new Dictionary<string, string>()
                {
                    {"ExternalServiceCallName","Fusion"},
                    {"ErrorCode",GetStatusCodeFromErrorMessage(ErrorFields.PROCESS_FAILURE).ToString()},
                    {"ErrorDescription","ProcessingError"}
                };
                returnPointsResponse.status = PopulateStatus(ErrorFields.PROCESS_FAILURE, parameters, true);
                EventServiceHelper.MakeLogEntry("ProcessingError", marsEvent, ex, System.AppDomain.CurrentDomain.FriendlyName, Severity.Error);
                return returnPointsResponse;
            }
            return returnPointsResponse;
        }

        /// <summary>
        /// Wraps the typed CancelPoints overload, whose request goes to the same return endpoint.
        /// Its exceptions are reported as PROCESS_FAILURE with the same parameter values as for
        /// ReturnPoints.
        /// </summary>
        public CancelPointsSearchResult CancelPoints(ImplementationDataObject data)
        {
            CancelPointsSearchResult cancelPointsResponse = null;

            try
            {
                cancelPointsResponse = CancelPoints(data.MethodData as CancelPointsSearchOptions, data.appData, data.iEvent);
            }
            catch (Exception ex)
            {

                cancelPointsResponse = new CancelPointsSearchResult();
                var parameters = new Dictionary<string, string>()
                {
                    {"ExternalServiceCallName","Fusion"},
                    {"ErrorCode",GetStatusCodeFromErrorMessage(ErrorFields.PROCESS_FAILURE).ToString()},
                    {"ErrorDescription","ProcessingError"}
                };
                cancelPointsResponse.status = PopulateStatus(ErrorFields.PROCESS_FAILURE, parameters, true);
                EventServiceHelper.MakeLogEntry("ProcessingError", marsEvent, ex, System.AppDomain.CurrentDomain.FriendlyName, Severity.Error);
                return cancelPointsResponse;
            }
            return cancelPointsResponse;
        }
        /// <summary>
        /// Wraps ReversePoints, which makes no HTTP call and only builds a NOT_IMPLEMENTED status
        /// and a log entry. This catch is reached only when data is null, or when constructing the
        /// result, building that status or logging throws, for example if NOT_IMPLEMENTED has fewer
        /// than three pipe-separated parts.
        /// </summary>
        public ReversePointsSearchResult ReversePoints(ImplementationDataObject data)
        {
            ReversePointsSearchResult reversePointsResponse = null;

            try
            {
                reversePointsResponse = ReversePoints(data.MethodData as ReversePointsSearchOptions, data.appData, data.iEvent);
            }
            catch (Exception ex)
            {
                if (reversePointsResponse == null)
                {
                    reversePointsResponse = new ReversePointsSearchResult();
                }
                var parameters = new Dictionary<string, string>()
                {
                    {"ExternalServiceCallName","Fusion"},
                    {"ErrorCode",GetStatusCodeFromErrorMessage(ErrorFields.PROCESS_FAILURE).ToString()},
                    {"ErrorDescription","ProcessingError"}
                };
                reversePointsResponse.status = PopulateStatus(ErrorFields.PROCESS_FAILURE, parameters, true);
                EventServiceHelper.MakeLogEntry("ProcessingError", marsEvent, ex, System.AppDomain.CurrentDomain.FriendlyName, Severity.Error);
                return reversePointsResponse;
            }
            return reversePointsResponse;
        }

        /// <summary>
        /// Wraps TransactionHistory. Setting marsEvent is the inner call's first statement, so a
        /// later failure is logged under the current caller's event.
        /// </summary>
        public TransactionSearchResult TransactionHistory(ImplementationDataObject data)
        {
            TransactionSearchResult transactionHistoryResponse = null;

            try
            {
                transactionHistoryResponse = TransactionHistory(data.MethodData as TransactionSearchOptions, data.appData, data.iEvent);
            }
            catch (Exception ex)
            {
                if (transactionHistoryResponse == null)
                {
                    transactionHistoryResponse = new TransactionSearchResult();
                }
                var parameters = new Dictionary<string, string>()
                {
                    {"ExternalServiceCallName","Fusion"},
                    {"ErrorCode",GetStatusCodeFromErrorMessage(ErrorFields.PROCESS_FAILURE).ToString()},
                    {"ErrorDescription","ProcessingError"}
                };
                transactionHistoryResponse.status = PopulateStatus(ErrorFields.PROCESS_FAILURE, parameters, true);
                EventServiceHelper.MakeLogEntry("ProcessingError", marsEvent, ex, System.AppDomain.CurrentDomain.FriendlyName, Severity.Error);
                return transactionHistoryResponse;
            }
            return transactionHistoryResponse;
        }
        /// <summary>
        /// Wraps ServiceStatusCheck. The inner method reads none of its arguments, so any
        /// MethodData yields the same NOT_IMPLEMENTED status, including a wrong type that casts to
        /// null.
        /// </summary>
        public ServiceStausSearchResult ServiceStatusCheck(ImplementationDataObject data)
        {
            ServiceStausSearchResult serviceStatusCheckResponse = null;

            try
            {
                serviceStatusCheckResponse = ServiceStatusCheck(data.MethodData as ServiceStatusCheckSearchOptions, data.appData, data.iEvent);
            }
            catch (Exception ex)
            {
                if (serviceStatusCheckResponse == null)
                {
                    serviceStatusCheckResponse = new ServiceStausSearchResult();
                }
                var parameters = new Dictionary<string, string>()
                {
                    {"ExternalServiceCallName","Fusion"},
                    {"ErrorCode",GetStatusCodeFromErrorMessage(ErrorFields.PROCESS_FAILURE).ToString()},
                    {"ErrorDescription","ProcessingError"}
                };
                serviceStatusCheckResponse.status = PopulateStatus(ErrorFields.PROCESS_FAILURE, parameters, true);
                EventServiceHelper.MakeLogEntry("ProcessingError", marsEvent, ex, System.AppDomain.CurrentDomain.FriendlyName, Severity.Error);
                return serviceStatusCheckResponse;
            }
            return serviceStatusCheckResponse;
        }

        /// <summary>
        /// Wraps HoldPoints. As with the other NOT_IMPLEMENTED operations, the typed call only sets
        /// marsEvent, builds the status and logs the result. A PROCESS_FAILURE here can come only
        /// from a null data or from those steps throwing.
        /// </summary>
        public HoldPointsSearchResult HoldPoints(ImplementationDataObject data)
        {
            HoldPointsSearchResult holdPointsResponse = null;

            try
            {
                holdPointsResponse = HoldPoints(data.MethodData as HoldPointsSearchOptions, data.appData, data.iEvent);
            }
            catch (Exception ex)
            {
                if (holdPointsResponse == null)
                {
                    holdPointsResponse = new HoldPointsSearchResult();
                }
                var parameters = new Dictionary<string, string>()
                {
                    {"ExternalServiceCallName","Fusion"},
                    {"ErrorCode",GetStatusCodeFromErrorMessage(ErrorFields.PROCESS_FAILURE).ToString()},
                    {"ErrorDescription","ProcessingError"}
                };
                holdPointsResponse.status = PopulateStatus(ErrorFields.PROCESS_FAILURE, parameters, true);
                EventServiceHelper.MakeLogEntry("ProcessingError", marsEvent, ex, System.AppDomain.CurrentDomain.FriendlyName, Severity.Error);
                return holdPointsResponse;
            }
            return holdPointsResponse;
        }
        /// <summary>
        /// Wraps IssuePoints. The typed method reads no input, so a null MethodData does not
        /// produce PARTICIPANT_ERROR as it does for the implemented operations; the status is
        /// NOT_IMPLEMENTED regardless.
        /// </summary>
        public IssuePointsSearchResult IssuePoints(ImplementationDataObject data)
        {
            IssuePointsSearchResult issuePointsResponse = null;

            try
            {
                issuePointsResponse = IssuePoints(data.MethodData as IssuePointsSearchOptions, data.appData, data.iEvent);
            }
            catch (Exception ex)
            {
                if (issuePointsResponse == null)
                {
                    issuePointsResponse = new IssuePointsSearchResult();
                }
                var parameters = new Dictionary<string, string>()
                {
                    {"ExternalServiceCallName","Fusion"},
                    {"ErrorCode",GetStatusCodeFromErrorMessage(ErrorFields.PROCESS_FAILURE).ToString()},
                    {"ErrorDescription","ProcessingError"}
                };
                issuePointsResponse.status = PopulateStatus(ErrorFields.PROCESS_FAILURE, parameters, true);
                EventServiceHelper.MakeLogEntry("ProcessingError", marsEvent, ex, System.AppDomain.CurrentDomain.FriendlyName, Severity.Error);
                return issuePointsResponse;
            }
            return issuePointsResponse;
        }
        /// <summary>
        /// Wraps AccountBalances. It takes a ParticipantIdentity like AccountInfo, but unlike
        /// AccountInfo and PointBalance it reads no setting and sends no request.
        /// </summary>
        public AccountBalancesSearchResult AccountBalances(ImplementationDataObject data)
        {
            AccountBalancesSearchResult accountBalancesResponse = null;

            try
            {
                accountBalancesResponse = AccountBalances(data.MethodData as ParticipantIdentity, data.appData, data.iEvent);
            }
            catch (Exception ex)
            {
                if (accountBalancesResponse == null)
                {
                    accountBalancesResponse = new AccountBalancesSearchResult();
                }
                var parameters = new Dictionary<string, string>()
                {
                    {"ExternalServiceCallName","Fusion"},
                    {"ErrorCode",GetStatusCodeFromErrorMessage(ErrorFields.PROCESS_FAILURE).ToString()},
                    {"ErrorDescription","ProcessingError"}
                };
                accountBalancesResponse.status = PopulateStatus(ErrorFields.PROCESS_FAILURE, parameters, true);
                EventServiceHelper.MakeLogEntry("ProcessingError", marsEvent, ex, System.AppDomain.CurrentDomain.FriendlyName, Severity.Error);
                return accountBalancesResponse;
            }
            return accountBalancesResponse;
        }

        /// <summary>
        /// Wraps TransactionHistoryExtended, the last NOT_IMPLEMENTED operation reached through
        /// ImplementationDataObject. Its PROCESS_FAILURE result carries the same parameter values
        /// as every other wrapper, with ExternalServiceCallName set to Fusion.
        /// </summary>
        public TransactionExtendedSearchResult TransactionHistoryExtended(ImplementationDataObject data)
        {
            TransactionExtendedSearchResult transactionHistoryExtendedResponse = null;

            try
            {
                transactionHistoryExtendedResponse = TransactionHistoryExtended(data.MethodData as TransactionExtendedSearchOptions, data.appData, data.iEvent);
            }
            catch (Exception ex)
            {
                if (transactionHistoryExtendedResponse == null)
                {
                    transactionHistoryExtendedResponse = new TransactionExtendedSearchResult();
                }
                var parameters = new Dictionary<string, string>()
                {
                    {"ExternalServiceCallName","Fusion"},
                    {"ErrorCode",GetStatusCodeFromErrorMessage(ErrorFields.PROCESS_FAILURE).ToString()},
                    {"ErrorDescription","ProcessingError"}
                };
                transactionHistoryExtendedResponse.status = PopulateStatus(ErrorFields.PROCESS_FAILURE, parameters, true);
                EventServiceHelper.MakeLogEntry("ProcessingError", marsEvent, ex, System.AppDomain.CurrentDomain.FriendlyName, Severity.Error);
                return transactionHistoryExtendedResponse;
            }
            return transactionHistoryExtendedResponse;
        }

        /// <summary>
        /// This fetches account, balance and contact data for one participant. The order is fixed:
        /// marsEvent and clientIdentifier must be set before validation, because validation loads
        /// the uri field that the invoke step appends to. The instance keeps per-call state in
        /// fields, so concurrent calls on one instance would overwrite each other's uri and events.
        /// </summary>
        public AccountInfoSearchResult AccountInfo(ParticipantIdentity participantIdentity, ApplicationData appData, IEvent iEvent)
        {
            AccountInfoSearchResult response = null;
            Account fusionAccountInfoRequest = null;
            ServiceStatus serviceCallStatus = null;
            try
            {
                this.marsEvent = iEvent;
                // The initial result echoes the caller's identity. It is returned only when
                // validation fails, because on success ProcessAccountInfoResponse builds a fresh
                // result from the bank's reply.
                response = InitializeAccountInfoResponse(participantIdentity);
                // A null appData throws NullReferenceException here, and the
                // ImplementationDataObject wrapper then reports it as PROCESS_FAILURE.
                this.clientIdentifier = appData.ClientIdentifier;
                serviceCallStatus = ValidateAccountInfoRequest(participantIdentity);
                // Success is judged by the numeric code alone. Validation built its status from
                // ErrorFields.SUCCESS, and that status is compared with the leading number of the
                // same string, so the detail and status message texts play no part in the
                // decision.
                if (serviceCallStatus.StatusCode == GetStatusCodeFromErrorMessage(ErrorFields.SUCCESS))
                {
                    // Runs only after validation succeeded, so the identifier is non-blank here.
                    // Whether it is a valid number is decided by Convert.ToInt64 inside the build
                    // step.
                    fusionAccountInfoRequest = BuildAccountInfoRequest(participantIdentity, appData);
                    // The initialized response is replaced, so on this path any identity in the
                    // result is the one the bank sends back, not the caller's object.
                    response = ProcessAccountInfoResponse(fusionAccountInfoRequest);
                }
                else
                {
                    response.status = serviceCallStatus;
                }
            }
            catch
            {
                // The exception propagates unchanged to the ImplementationDataObject entry, which
                // turns it into PROCESS_FAILURE. Callers that use this overload directly receive
                // the exception instead.
                throw;
            }
            finally
            {
                fusionAccountInfoRequest = null;
                serviceCallStatus = null;
            }
            return response;
        }
        /// <summary>
        /// With a null identity, the participant object is still created and only its identity
        /// stays unset, so a validation-failure result never has a null participant.
        /// </summary>
        private AccountInfoSearchResult InitializeAccountInfoResponse(ParticipantIdentity participantIdentity)
        {
            AccountInfoSearchResult response = null;
            try
            {
                response = new AccountInfoSearchResult();
                response.participant = new Obvifen.RENVATEC.Entities.PointsBank.Participant();
                if (participantIdentity != null)
                {
                    response.participant.participantIdentity = participantIdentity;
                }
            }
            catch
            {
                throw;
            }
            return response;
        }
        /// <summary>
        /// A missing client configuration is checked before the participant, so an unknown client
        /// reports BANK_IDENTIFIER_ERROR even when the identity is also missing. This method also
        /// sets the uri field as a side effect.
        /// </summary>
        private ServiceStatus ValidateAccountInfoRequest(ParticipantIdentity participantIdentity)
        {
            ServiceStatus serviceCallStatus = null;
            try
            {
                this.uri = getURI(clientIdentifier, "AccountInfoServiceUri");
                // Because uri is a field, this assignment also discards any URL left by the
                // previous call, including the account number and path that the previous Invoke
                // step appended.
                if (string.IsNullOrEmpty(uri))
                {
                    serviceCallStatus = this.PopulateStatus(ErrorFields.BANK_IDENTIFIER_ERROR, new Dictionary<string, string>(), true);
                    // On this path nothing is sent to the bank and no provider event is created,
                    // so the entry goes under marsEvent. The caller receives the status with its
                    // detail template and no bank message.
                    MarsFramework.Helpers.EventServiceHelper.MakeLogEntry("AccountInfo - Invalid ClientIdentifier ", marsEvent, System.AppDomain.CurrentDomain.FriendlyName, "Invalid ClientIdentifier", Obvifen.RENVATEC.Entities.Performance.Severity.Error);
                    return serviceCallStatus;
                }
                else if (participantIdentity == null || string.IsNullOrWhiteSpace(participantIdentity.accountIdentifier))
                {
                    serviceCallStatus = this.PopulateStatus(ErrorFields.PARTICIPANT_ERROR, new Dictionary<string, string>(), true);
                    MarsFramework.Helpers.EventServiceHelper.MakeLogEntry("AccountInfo - Missing AccountIdentifier(s)", marsEvent, System.AppDomain.CurrentDomain.FriendlyName, "Missing AccountIdentifier(s)", Obvifen.RENVATEC.Entities.Performance.Severity.Error);
                    return serviceCallStatus;
                }
                else
                {
                    // A null parameter dictionary is passed, so the SUCCESS template's
                    // placeholders stay in place, but its braces are kept.
                    serviceCallStatus = this.PopulateStatus(ErrorFields.SUCCESS, null, true);
                }
            }
            catch
            {
                throw;
            }
            return serviceCallStatus;
        }
        /// <summary>
        /// Produces the request for the GET. Only AccountNumber is filled, and the invoke step uses
        /// it to build the URL rather than sending it as a body.
        /// </summary>
        private Account BuildAccountInfoRequest(ParticipantIdentity participantIdentity, ApplicationData appData)
        {
            Account fusionAccountInfoRequest = null;
            try
            {
                fusionAccountInfoRequest = new Account();
                // Convert.ToInt64 allows surrounding spaces, a leading sign and leading zeros. For
                // example, " 00123 " becomes 123 and "-5" becomes -5, and the bank is then asked
                // for that number.
                if (participantIdentity != null)
                {
                    // Convert.ToInt64 throws FormatException for non-numeric identifiers and
                    // OverflowException for values beyond the long range. Validation only checks
                    // for blank, so these exceptions reach the outer wrapper as PROCESS_FAILURE.
                    fusionAccountInfoRequest.AccountNumber = Convert.ToInt64(participantIdentity.accountIdentifier);
                }
            }
            catch
            {
                throw;
            }
            return fusionAccountInfoRequest;
        }


        /// <summary>
        /// Starts from a fresh result instead of the initialized one. On a bank error or transport
        /// failure, the caller therefore gets only a status, with no participant and no echo of the
        /// requested identity.
        /// </summary>
        private AccountInfoSearchResult ProcessAccountInfoResponse(Account fusionAccountInfoRequest)
        {
            ServiceStatus serviceCallStatus = null;
            Fusion.AccountInfoResponse fusionAccountInfoResponse = null;
            AccountInfoSearchResult response = new AccountInfoSearchResult();
            try
            {
                // The bank can report failure in two ways: transport failure through
                // serviceCallStatus, or a business error through the Error flag in the body. Only
                // when both indicate success is the account mapped.
                fusionAccountInfoResponse = InvokeFusionForAccountInfo(fusionAccountInfoRequest, out serviceCallStatus);
                if (serviceCallStatus.StatusCode == GetStatusCodeFromErrorMessage(ErrorFields.SUCCESS))
                {
                    if (fusionAccountInfoResponse != null)
                    {
                        // Error is a boolean in the reply. When it is false, ErrorCode and
                        // ErrorMessage are not read at all.
                        if (fusionAccountInfoResponse.Error)
                        {
                            // ErrorMessage.ToString() requires a non-null message whenever Error
                            // is true. A null message throws, and the outer AccountInfo wrapper
                            // turns that into PROCESS_FAILURE.
                            response.status = GetMarsStatusFromFusionResponse(fusionAccountInfoResponse.ErrorCode.ToString(), fusionAccountInfoResponse.ErrorMessage.ToString());
                        }
                        else
                        {
                            // Account and Participant are optional in the body. When either is
                            // missing, its part of the result stays unset, and the call still
                            // reports SUCCESS.
                            if (fusionAccountInfoResponse.Account != null)
                            {
                                response.participant = new Obvifen.RENVATEC.Entities.PointsBank.Participant();
                                response.participant.participantIdentity = new Obvifen.RENVATEC.Entities.PointsBank.ParticipantIdentity();
                                // The identifier is the bank's account number turned back into
                                // text. For example, a request made with " 42" comes back as "42".
                                response.participant.participantIdentity.accountIdentifier = fusionAccountInfoResponse.Account.AccountNumber.ToString();
                                response.participant.pointBalance = new Obvifen.RENVATEC.Entities.PointsBank.ParticipantPointBalance();
                                // PointBalance is copied with ToString. If it is a decimal or
                                // floating-point value, its text follows that type's default
                                // formatting for the current culture.
                                response.participant.pointBalance.pointBalance = fusionAccountInfoResponse.Account.PointBalance.ToString();
                                // pointCurrency receives the account's point dollar value as text,
                                // not a currency code.
                                response.participant.pointBalance.pointCurrency = fusionAccountInfoResponse.Account.PointDollarValue.ToString();
                                response.participant.participantConfigurations = new Obvifen.RENVATEC.Entities.PointsBank.ParticipantConfigurations();
                                // Copied without conversion, so the platform's allowRedemption
                                // mirrors the bank's AllowRedeem exactly.
                                response.participant.participantConfigurations.allowRedemption = fusionAccountInfoResponse.Account.AllowRedeem;
                            }
                            // When Account is null but Participant is present,
                            // response.participant is created here for the contact data.
                            if (fusionAccountInfoResponse.Participant != null)
                            {
                                if (response.participant == null)
                                {
                                    response.participant = new Obvifen.RENVATEC.Entities.PointsBank.Participant();
                                }
                                response.participant.contactInformation = new Obvifen.RENVATEC.Entities.Participant.IndividualInformation();
                                response.participant.contactInformation.contactInformation = new Obvifen.RENVATEC.Entities.Participant.ParticipantDemographics();
                                response.participant.contactInformation.contactInformation.contactName = new Obvifen.RENVATEC.Entities.Participant.ContactName();
                                // Name parts are copied as received, including null or empty
                                // values; no trimming or validation happens here.
                                response.participant.contactInformation.contactInformation.contactName.firstName = fusionAccountInfoResponse.Participant.FirstName;
                                response.participant.contactInformation.contactInformation.contactName.lastName = fusionAccountInfoResponse.Participant.LastName;
                                response.participant.contactInformation.contactInformation.contactName.middleInitial = fusionAccountInfoResponse.Participant.MiddleInitial;
                                // Exactly one address and three phone entries are always produced:
                                // daytime, night and mobile. Entries are added even when the bank
                                // leaves a number empty.
                                response.participant.contactInformation.contactInformation.addresses = new Collection<Address>();
                                Address address = new Address();
                                address.addressLine1 = fusionAccountInfoResponse.Participant.AddressLine1;
                                address.addressLine2 = fusionAccountInfoResponse.Participant.AddressLine2;
                                address.city = fusionAccountInfoResponse.Participant.City;
                                address.countryCode = fusionAccountInfoResponse.Participant.CountryCode;
                                address.postalCode = fusionAccountInfoResponse.Participant.PostalCode;
                                address.stateProvince = fusionAccountInfoResponse.Participant.StateProvince;
                                // Only one address is produced, built from the single set of
                                // address fields on the bank's participant.
                                response.participant.contactInformation.contactInformation.addresses.Add(address);

                                response.participant.contactInformation.contactInformation.contactNumbers = new Collection<ContactNumber>();
                                ContactNumber contactNumber1 = new ContactNumber();
                                contactNumber1.phoneNumber = fusionAccountInfoResponse.Participant.DayPhoneNumber;
                                contactNumber1.phoneType = Obvifen.RENVATEC.Entities.Participant.PhoneType.DaytimePhone;
                                response.participant.contactInformation.contactInformation.contactNumbers.Add(contactNumber1);
                                ContactNumber contactNumber2 = new ContactNumber();
                                contactNumber2.phoneNumber = fusionAccountInfoResponse.Participant.NightPhoneNumber;
                                contactNumber2.phoneType = Obvifen.RENVATEC.Entities.Participant.PhoneType.Night;
                                response.participant.contactInformation.contactInformation.contactNumbers.Add(contactNumber2);
                                ContactNumber contactNumber3 = new ContactNumber();
                                contactNumber3.phoneNumber = fusionAccountInfoResponse.Participant.MobilePhoneNumber;
                                contactNumber3.phoneType = Obvifen.RENVATEC.Entities.Participant.PhoneType.Mobile;
                                response.participant.contactInformation.contactInformation.contactNumbers.Add(contactNumber3);

                            }

                            // An empty dictionary is passed, so no replacement runs and the
                            // SUCCESS detail template is added with its braces intact. This status
                            // is set only on the no-error path, after all mapping succeeded.
                            response.status = this.PopulateStatus(ErrorFields.SUCCESS, new Dictionary<string, string>(), true);
                        }
                    }
                }
                else
                {
                    // Transport and parse failures pass through as Invoke built them, for example
                    // TIMEOUT when the configured TimeOut elapsed before the response arrived.
                    response.status = serviceCallStatus;
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                serviceCallStatus = null;
                fusionAccountInfoResponse = null;
            }
            return response;
        }
        /// <summary>
        /// Exceptions from extending the URL, sending and parsing are caught here and become a null
        /// response plus a status, so ProcessAccountInfoResponse decides only from the status. Only
        /// a failure inside these catch blocks themselves escapes.
        /// </summary>
        private Fusion.AccountInfoResponse InvokeFusionForAccountInfo(Account fusionAccountInfoRequest, out ServiceStatus serviceCallStatus)
        {
            Fusion.AccountInfoResponse fusionAccountInfoResponse = null;
            // Assigning the out parameter first satisfies the C# rule that it be set on every
            // path. Each later branch overwrites it.
            serviceCallStatus = new ServiceStatus();
            var responseString = string.Empty;
            try
            {
                // The account number is appended with no separator, so the setting must end with
                // the path separator. Base ".../accounts/" and account 123 give
                // ".../accounts/123", while ".../accounts" would give ".../accounts123".
                uri = uri + fusionAccountInfoRequest.AccountNumber;
                // An empty body string tells CallFusion to write nothing, so this is a plain GET.
                // The action name becomes the event code "Fusion.AccountInfo".
                responseString = CallFusion(uri, "AccountInfo", "GET", "");
                // A response body that deserializes to null, for example an empty string, is a
                // SUBSYTEM_EXCEPTION, as a body that can't be read at all is.
                fusionAccountInfoResponse = serializer.Deserialize<Fusion.AccountInfoResponse>(responseString);
                serviceCallStatus = PopulateStatus(fusionAccountInfoResponse != null ? ErrorFields.SUCCESS : ErrorFields.SUBSYTEM_EXCEPTION, new Dictionary<string, string>(), true);
            }
            catch (WebException webex)
            {
                // Timeouts map to TIMEOUT, and every other WebException maps to
                // SUBSYTEM_EXCEPTION, including HTTP error statuses such as 404 or 500. The
                // provider event is closed as Error before the log entry that references it.
                UpdateProviderEvent(Mode.Error);
                // WebExceptionStatus.Timeout is raised when the HttpWebRequest.Timeout set in
                // CallFusion elapses. Connect failures and name-resolution failures have other
                // statuses and land in SUBSYTEM_EXCEPTION.
                if (webex != null && webex.Status == WebExceptionStatus.Timeout)
                {
                    serviceCallStatus = PopulateStatus(ErrorFields.TIMEOUT, new Dictionary<string, string>(), true);
                }
                else
                {
                    serviceCallStatus = PopulateStatus(ErrorFields.SUBSYTEM_EXCEPTION, new Dictionary<string, string>(), true);
                }
                EventServiceHelper.MakeLogEntry("ProcessingError", providerEvent, webex, System.AppDomain.CurrentDomain.FriendlyName, Severity.Error);
            }
            catch (Exception ex)
            {
                // If InitializeProviderEvent itself failed, providerEvent may still be unset or
                // belong to an earlier call when it is updated here.
                UpdateProviderEvent(Mode.Error);
                // Deserialization failures land here and are reported as SUBSYTEM_EXCEPTION, the
                // same code as most network errors. An example is an HTML page returned with
                // status 200.
                serviceCallStatus = PopulateStatus(ErrorFields.SUBSYTEM_EXCEPTION, new Dictionary<string, string>(), true);
                EventServiceHelper.MakeLogEntry("ProcessingError", providerEvent, ex, System.AppDomain.CurrentDomain.FriendlyName, Severity.Error);
            }
            // Null is returned on every failure path, and also when the body parsed to null.
            return fusionAccountInfoResponse;
        }

        /// <summary>
        /// Flow matches AccountInfo, reading the AccountInfoServiceUri setting but calling the
        /// balance endpoint.
        /// </summary>
        public PointBalanceSearchResult PointBalance(ParticipantIdentity participantIdentity, ApplicationData appData, IEvent iEvent)
        {
            PointBalanceSearchResult response = null;
            Account fusionAccountInfoRequest = null;
            ServiceStatus serviceCallStatus = null;
            try
            {
                this.marsEvent = iEvent;
                response = InitializePointBalanceResponse(participantIdentity);
                this.clientIdentifier = appData.ClientIdentifier;
                // Validation reads AccountInfoServiceUri. A client configured for AccountInfo is
                // therefore also configured for PointBalance, and removing that one setting
                // disables both operations.
                serviceCallStatus = ValidatePointBalanceRequest(participantIdentity);
                if (serviceCallStatus.StatusCode == GetStatusCodeFromErrorMessage(ErrorFields.SUCCESS))
                {
                    fusionAccountInfoRequest = BuildPointBalanceRequest(participantIdentity, appData);
                    // On this path the result comes entirely from the bank's reply, and the object
                    // initialized a few steps earlier is discarded.
                    response = ProcessPointBalanceResponse(fusionAccountInfoRequest);
                }
                else
                {
                    // Validation failures keep the initialized result, so the caller's identity
                    // object comes back alongside BANK_IDENTIFIER_ERROR or PARTICIPANT_ERROR.
                    response.status = serviceCallStatus;
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                fusionAccountInfoRequest = null;
                serviceCallStatus = null;
            }
            return response;
        }
        /// <summary>
        /// Same shape as InitializeAccountInfoResponse: a result with a non-null participant that
        /// echoes the identity when one was given.
        /// </summary>
        private PointBalanceSearchResult InitializePointBalanceResponse(ParticipantIdentity participantIdentity)
        {
            PointBalanceSearchResult response = null;
            try
            {
                response = new PointBalanceSearchResult();
                response.participant = new Obvifen.RENVATEC.Entities.PointsBank.Participant();
                if (participantIdentity != null)
                {
                    response.participant.participantIdentity = participantIdentity;
                }
            }
            catch
            {
                throw;
            }
            return response;
        }
        /// <summary>
        /// Same checks, in the same order, as ValidateAccountInfoRequest. Only the log titles
        /// differ: they start with "PointBalance", which distinguishes the two operations in the
        /// log.
        /// </summary>
        private ServiceStatus ValidatePointBalanceRequest(ParticipantIdentity participantIdentity)
        {
            ServiceStatus serviceCallStatus = null;
            try
            {
                // The same uri field is overwritten, so a balance call that follows an
                // account-info call on one instance starts again from the configured base.
                this.uri = getURI(clientIdentifier, "AccountInfoServiceUri");
                if (string.IsNullOrEmpty(uri))
                {
                    serviceCallStatus = this.PopulateStatus(ErrorFields.BANK_IDENTIFIER_ERROR, new Dictionary<string, string>(), true);
                    MarsFramework.Helpers.EventServiceHelper.MakeLogEntry("PointBalance - Invalid ClientIdentifier ", marsEvent, System.AppDomain.CurrentDomain.FriendlyName, "Invalid ClientIdentifier", Obvifen.RENVATEC.Entities.Performance.Severity.Error);
                    return serviceCallStatus;
                }
                else if (participantIdentity == null || string.IsNullOrWhiteSpace(participantIdentity.accountIdentifier))
                {
                    serviceCallStatus = this.PopulateStatus(ErrorFields.PARTICIPANT_ERROR, new Dictionary<string, string>(), true);
                    MarsFramework.Helpers.EventServiceHelper.MakeLogEntry("PointBalance - Missing AccountIdentifier(s)", marsEvent, System.AppDomain.CurrentDomain.FriendlyName, "Missing AccountIdentifier(s)", Obvifen.RENVATEC.Entities.Performance.Severity.Error);
                    return serviceCallStatus;
                }
                else
                {
                    serviceCallStatus = this.PopulateStatus(ErrorFields.SUCCESS, null, true);
                }
            }
            catch
            {
                throw;
            }
            return serviceCallStatus;
        }
        /// <summary>
        /// Identical to BuildAccountInfoRequest. The account number ends up in the URL path, and
        /// the invoke step appends "/balance" after it.
        /// </summary>
        private Account BuildPointBalanceRequest(ParticipantIdentity participantIdentity, ApplicationData appData)
        {
            Account fusionAccountInfoRequest = null;
            try
            {
                fusionAccountInfoRequest = new Account();
                if (participantIdentity != null)
                {
                    fusionAccountInfoRequest.AccountNumber = Convert.ToInt64(participantIdentity.accountIdentifier);
                }
            }
            catch
            {
                throw;
            }
            return fusionAccountInfoRequest;
        }


        /// <summary>
        /// This has the same flow as ProcessAccountInfoResponse, but only the Account block is
        /// mapped. Contact data is not requested from this endpoint.
        /// </summary>
        private PointBalanceSearchResult ProcessPointBalanceResponse(Account fusionAccountInfoRequest)
        {
            ServiceStatus serviceCallStatus = null;
            Fusion.PointBalanceResponse fusionPointBalanceResponse = null;
            PointBalanceSearchResult response = new PointBalanceSearchResult();
            try
            {
                fusionPointBalanceResponse = InvokeFusionForPointBalance(fusionAccountInfoRequest, out serviceCallStatus);
                // Only a success code leads to mapping. TIMEOUT and SUBSYTEM_EXCEPTION from the
                // invoke step are copied to the result unchanged in the else branch.
                if (serviceCallStatus.StatusCode == GetStatusCodeFromErrorMessage(ErrorFields.SUCCESS))
                {
                    if (fusionPointBalanceResponse != null)
                    {
                        if (fusionPointBalanceResponse.Error)
                        {
                            response.status = GetMarsStatusFromFusionResponse(fusionPointBalanceResponse.ErrorCode.ToString(), fusionPointBalanceResponse.ErrorMessage.ToString());
                        }
                        else
                        {
                            // Without an Account block, the call still reports SUCCESS and no
                            // participant is assigned, so a success result may carry no balance.
                            if (fusionPointBalanceResponse.Account != null)
                            {
                                response.participant = new Obvifen.RENVATEC.Entities.PointsBank.Participant();
                                response.participant.participantIdentity = new Obvifen.RENVATEC.Entities.PointsBank.ParticipantIdentity();
                                response.participant.participantIdentity.accountIdentifier = fusionPointBalanceResponse.Account.AccountNumber.ToString();
                                response.participant.pointBalance = new Obvifen.RENVATEC.Entities.PointsBank.ParticipantPointBalance();
                                response.participant.pointBalance.pointBalance = fusionPointBalanceResponse.Account.PointBalance.ToString();
                                response.participant.pointBalance.pointCurrency = fusionPointBalanceResponse.Account.PointDollarValue.ToString();
                                response.participant.participantConfigurations = new Obvifen.RENVATEC.Entities.PointsBank.ParticipantConfigurations();
                                response.participant.participantConfigurations.allowRedemption = fusionPointBalanceResponse.Account.AllowRedeem;
                            }

                            // The SUCCESS status is built only after every field above was copied.
                            // An exception during mapping leaves no status and propagates to the
                            // caller.
                            response.status = this.PopulateStatus(ErrorFields.SUCCESS, new Dictionary<string, string>(), true);
                        }
                    }
                }
                else
                {
                    response.status = serviceCallStatus;
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                serviceCallStatus = null;
                fusionPointBalanceResponse = null;
            }
            return response;
        }
        /// <summary>
        /// Builds the balance URL, sends a GET and parses the reply as PointBalanceResponse. Its
        /// exception handling matches InvokeFusionForAccountInfo: it returns null with TIMEOUT or
        /// SUBSYTEM_EXCEPTION.
        /// </summary>
        private Fusion.PointBalanceResponse InvokeFusionForPointBalance(Account fusionAccountInfoRequest, out ServiceStatus serviceCallStatus)
        {
            Fusion.PointBalanceResponse fusionPointBalanceResponse = null;
            serviceCallStatus = new ServiceStatus();
            var responseString = string.Empty;
            try
            {
                // The balance endpoint appends "/balance" after the account number. For example,
                // base ".../accounts/" and account 123 give ".../accounts/123/balance".
                // PointBalance uses the same AccountInfoServiceUri setting as AccountInfo.
                uri = uri + fusionAccountInfoRequest.AccountNumber + "/balance";
                // The action name gives the provider event code "Fusion.PointBalance" and the log
                // titles "Sending PointBalanceRequest to Fusion: <client>" and "Received
                // PointBalanceResponse from Fusion: <client>".
                responseString = CallFusion(uri, "PointBalance", "GET", "");
                fusionPointBalanceResponse = serializer.Deserialize<Fusion.PointBalanceResponse>(responseString);
                serviceCallStatus = PopulateStatus(fusionPointBalanceResponse != null ? ErrorFields.SUCCESS : ErrorFields.SUBSYTEM_EXCEPTION, new Dictionary<string, string>(), true);
            }
            catch (WebException webex)
            {
                UpdateProviderEvent(Mode.Error);
                // Timeouts are told apart from other web errors by WebException.Status, not by any
                // HTTP status code.
                if (webex != null && webex.Status == WebExceptionStatus.Timeout)
                {
                    serviceCallStatus = PopulateStatus(ErrorFields.TIMEOUT, new Dictionary<string, string>(), true);
                }
                else
                {
                    serviceCallStatus = PopulateStatus(ErrorFields.SUBSYTEM_EXCEPTION, new Dictionary<string, string>(), true);
                }
                EventServiceHelper.MakeLogEntry("ProcessingError", providerEvent, webex, System.AppDomain.CurrentDomain.FriendlyName, Severity.Error);
            }
            catch (Exception ex)
            {
                UpdateProviderEvent(Mode.Error);
                serviceCallStatus = PopulateStatus(ErrorFields.SUBSYTEM_EXCEPTION, new Dictionary<string, string>(), true);
                EventServiceHelper.MakeLogEntry("ProcessingError", providerEvent, ex, System.AppDomain.CurrentDomain.FriendlyName, Severity.Error);
            }
            return fusionPointBalanceResponse;
        }

        /// <summary>
        /// Flow matches AccountInfo, but it reads the ParticipantInfoServiceUri setting and maps
        /// only contact data.
        /// </summary>
        public DemographicsSearchResult Demographics(ParticipantIdentity participantIdentity, ApplicationData appData, IEvent iEvent)
        {
            DemographicsSearchResult response = null;
            Account fusionAccountInfoRequest = null;
            ServiceStatus serviceCallStatus = null;
            try
            {
                this.marsEvent = iEvent;
                response = InitializeDemoResponse(participantIdentity);
                this.clientIdentifier = appData.ClientIdentifier;
                // Validation reads ParticipantInfoServiceUri, a separate setting from
                // AccountInfoServiceUri. A client can therefore be configured for demographics
                // without the account endpoints, and the other way round.
                serviceCallStatus = ValidateDemoRequest(participantIdentity);
                if (serviceCallStatus.StatusCode == GetStatusCodeFromErrorMessage(ErrorFields.SUCCESS))
                {
                    fusionAccountInfoRequest = BuildDemoRequest(participantIdentity, appData);
                    // The bank's participant reply replaces the initialized result. On success,
                    // the identity in the result is the bank's account number as text.
                    response = ProcessDemoResponse(fusionAccountInfoRequest);
                }
                else
                {
                    response.status = serviceCallStatus;
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                fusionAccountInfoRequest = null;
                serviceCallStatus = null;
            }
            return response;
        }
        /// <summary>
        /// Same shape as the other initializers: a participant is always created, with the caller's
        /// identity attached when one is given.
        /// </summary>
        private DemographicsSearchResult InitializeDemoResponse(ParticipantIdentity participantIdentity)
        {
            DemographicsSearchResult response = null;
            try
            {
                response = new DemographicsSearchResult();
                response.participant = new Obvifen.RENVATEC.Entities.PointsBank.Participant();
                if (participantIdentity != null)
                {
                    response.participant.participantIdentity = participantIdentity;
                }
            }
            catch
            {
                throw;
            }
            return response;
        }
        /// <summary>
        /// Same checks and order as the other account validations, but it reads
        /// ParticipantInfoServiceUri. The log titles say "ParticipantInfo", matching the action
        /// name CallFusion records for this operation.
        /// </summary>
        private ServiceStatus ValidateDemoRequest(ParticipantIdentity participantIdentity)
        {
            ServiceStatus serviceCallStatus = null;
            try
            {
                this.uri = getURI(clientIdentifier, "ParticipantInfoServiceUri");
                if (string.IsNullOrEmpty(uri))
                {
                    serviceCallStatus = this.PopulateStatus(ErrorFields.BANK_IDENTIFIER_ERROR, new Dictionary<string, string>(), true);
                    MarsFramework.Helpers.EventServiceHelper.MakeLogEntry("ParticipantInfo - Invalid ClientIdentifier ", marsEvent, System.AppDomain.CurrentDomain.FriendlyName, "Invalid ClientIdentifier", Obvifen.RENVATEC.Entities.Performance.Severity.Error);
                    return serviceCallStatus;
                }
                else if (participantIdentity == null || string.IsNullOrWhiteSpace(participantIdentity.accountIdentifier))
                {
                    serviceCallStatus = this.PopulateStatus(ErrorFields.PARTICIPANT_ERROR, new Dictionary<string, string>(), true);
                    MarsFramework.Helpers.EventServiceHelper.MakeLogEntry("ParticipantInfo - Missing AccountIdentifier(s)", marsEvent, System.AppDomain.CurrentDomain.FriendlyName, "Missing AccountIdentifier(s)", Obvifen.RENVATEC.Entities.Performance.Severity.Error);
                    return serviceCallStatus;
                }
                else
                {
                    serviceCallStatus = this.PopulateStatus(ErrorFields.SUCCESS, null, true);
                }
            }
            catch
            {
                throw;
            }
            return serviceCallStatus;
        }
        /// <summary>
        /// Only the account number is taken. The invoke step appends it directly to the
        /// ParticipantInfoServiceUri base.
        /// </summary>
        private Account BuildDemoRequest(ParticipantIdentity participantIdentity, ApplicationData appData)
        {
            Account fusionAccountInfoRequest = null;
            try
            {
                fusionAccountInfoRequest = new Account();
                if (participantIdentity != null)
                {
                    fusionAccountInfoRequest.AccountNumber = Convert.ToInt64(participantIdentity.accountIdentifier);
                }
            }
            catch
            {
                throw;
            }
            return fusionAccountInfoRequest;
        }


        /// <summary>
        /// Maps only the Participant block of the reply into identity and contact data. Unlike
        /// ProcessAccountInfoResponse, the result gets no point balance or configuration.
        /// </summary>
        private DemographicsSearchResult ProcessDemoResponse(Account fusionAccountInfoRequest)
        {
            ServiceStatus serviceCallStatus = null;
            Fusion.ParticipantInfoResponse fusionParticipantInfoResponse = null;
            DemographicsSearchResult response = new DemographicsSearchResult();
            try
            {
                fusionParticipantInfoResponse = InvokeFusionForDemo(fusionAccountInfoRequest, out serviceCallStatus);
                if (serviceCallStatus.StatusCode == GetStatusCodeFromErrorMessage(ErrorFields.SUCCESS))
                {
                    if (fusionParticipantInfoResponse != null)
                    {
                        if (fusionParticipantInfoResponse.Error)
                        {
                            response.status = GetMarsStatusFromFusionResponse(fusionParticipantInfoResponse.ErrorCode.ToString(), fusionParticipantInfoResponse.ErrorMessage.ToString());
                        }
                        else
                        {
                            // Without a Participant block, the reply still reports SUCCESS and no
                            // participant is assigned.
                            if (fusionParticipantInfoResponse.Participant != null)
                            {
                                response.participant = new Obvifen.RENVATEC.Entities.PointsBank.Participant();
                                response.participant.participantIdentity = new Obvifen.RENVATEC.Entities.PointsBank.ParticipantIdentity();
                                // The account identifier returned is the bank's number for the
                                // participant, not the caller's original text. For example,
                                // "00123" comes back as "123".
                                response.participant.participantIdentity.accountIdentifier = fusionParticipantInfoResponse.Participant.AccountNumber.ToString();
                               
                                response.participant.contactInformation = new Obvifen.RENVATEC.Entities.Participant.IndividualInformation();
                                response.participant.contactInformation.contactInformation = new Obvifen.RENVATEC.Entities.Participant.ParticipantDemographics();
                                response.participant.contactInformation.contactInformation.contactName = new Obvifen.RENVATEC.Entities.Participant.ContactName();
                                response.participant.contactInformation.contactInformation.contactName.firstName = fusionParticipantInfoResponse.Participant.FirstName;
                                response.participant.contactInformation.contactInformation.contactName.lastName = fusionParticipantInfoResponse.Participant.LastName;
                                // MiddleInitial is converted with ToString here, unlike in the
                                // account-info mapping. A null initial would throw.
                                response.participant.contactInformation.contactInformation.contactName.middleInitial = fusionParticipantInfoResponse.Participant.MiddleInitial.ToString();
                                response.participant.contactInformation.contactInformation.addresses = new Collection<Address>();
                                Address address = new Address();
                                address.addressLine1 = fusionParticipantInfoResponse.Participant.AddressLine1;
                                address.addressLine2 = fusionParticipantInfoResponse.Participant.AddressLine2;
                                address.city = fusionParticipantInfoResponse.Participant.City;
                                address.countryCode = fusionParticipantInfoResponse.Participant.CountryCode;
                                address.postalCode = fusionParticipantInfoResponse.Participant.PostalCode;
                                address.stateProvince = fusionParticipantInfoResponse.Participant.StateProvince;
                                // The address collection always holds exactly this one entry.
                                response.participant.contactInformation.contactInformation.addresses.Add(address);

                                // Three phone entries are added in the order daytime, night,
                                // mobile. Each is added even when the bank's number is null or
                                // empty, so the collection always has three entries.
                                response.participant.contactInformation.contactInformation.contactNumbers = new Collection<ContactNumber>();
                                ContactNumber contactNumber1 = new ContactNumber();
                                contactNumber1.phoneNumber = fusionParticipantInfoResponse.Participant.DayPhoneNumber;
                                contactNumber1.phoneType = Obvifen.RENVATEC.Entities.Participant.PhoneType.DaytimePhone;
                                response.participant.contactInformation.contactInformation.contactNumbers.Add(contactNumber1);
                                ContactNumber contactNumber2 = new ContactNumber();
                                contactNumber2.phoneNumber = fusionParticipantInfoResponse.Participant.NightPhoneNumber;
                                contactNumber2.phoneType = Obvifen.RENVATEC.Entities.Participant.PhoneType.Night;
                                response.participant.contactInformation.contactInformation.contactNumbers.Add(contactNumber2);
                                ContactNumber contactNumber3 = new ContactNumber();
                                contactNumber3.phoneNumber = fusionParticipantInfoResponse.Participant.MobilePhoneNumber;
                                contactNumber3.phoneType = Obvifen.RENVATEC.Entities.Participant.PhoneType.Mobile;
                                response.participant.contactInformation.contactInformation.contactNumbers.Add(contactNumber3);

                            }

                            response.status = this.PopulateStatus(ErrorFields.SUCCESS, new Dictionary<string, string>(), true);
                        }
                    }
                }
                else
                {
                    response.status = serviceCallStatus;
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                serviceCallStatus = null;
                fusionParticipantInfoResponse = null;
            }
            return response;
        }
        /// <summary>
        /// Builds the participant URL, sends a GET and parses the reply as ParticipantInfoResponse.
        /// Failures yield a null reply with TIMEOUT or SUBSYTEM_EXCEPTION, and the provider event
        /// code is "Fusion.ParticipantInfo".
        /// </summary>
        private Fusion.ParticipantInfoResponse InvokeFusionForDemo(Account fusionAccountInfoRequest, out ServiceStatus serviceCallStatus)
        {
            Fusion.ParticipantInfoResponse fusionParticipantInfoResponse = null;
            serviceCallStatus = new ServiceStatus();
            var responseString = string.Empty;
            try
            {
                // ParticipantInfo reads the ParticipantInfoServiceUri setting and appends only the
                // account number.
                uri = uri + fusionAccountInfoRequest.AccountNumber;
                responseString = CallFusion(uri, "ParticipantInfo", "GET", "");
                fusionParticipantInfoResponse = serializer.Deserialize<Fusion.ParticipantInfoResponse>(responseString);
                serviceCallStatus = PopulateStatus(fusionParticipantInfoResponse != null ? ErrorFields.SUCCESS : ErrorFields.SUBSYTEM_EXCEPTION, new Dictionary<string, string>(), true);
            }
            catch (WebException webex)
            {
                UpdateProviderEvent(Mode.Error);
                if (webex != null && webex.Status == WebExceptionStatus.Timeout)
                {
                    serviceCallStatus = PopulateStatus(ErrorFields.TIMEOUT, new Dictionary<string, string>(), true);
                }
                else
                {
                    serviceCallStatus = PopulateStatus(ErrorFields.SUBSYTEM_EXCEPTION, new Dictionary<string, string>(), true);
                }
                EventServiceHelper.MakeLogEntry("ProcessingError", providerEvent, webex, System.AppDomain.CurrentDomain.FriendlyName, Severity.Error);
            }
            catch (Exception ex)
            {
                UpdateProviderEvent(Mode.Error);
                serviceCallStatus = PopulateStatus(ErrorFields.SUBSYTEM_EXCEPTION, new Dictionary<string, string>(), true);
                EventServiceHelper.MakeLogEntry("ProcessingError", providerEvent, ex, System.AppDomain.CurrentDomain.FriendlyName, Severity.Error);
            }
            return fusionParticipantInfoResponse;
        }
        /// <summary>
        /// This redeems points for an order. Validation requires a configured OrderServiceUri and
        /// an account identifier. Order, amount and item fields are optional, and missing ones are
        /// sent as defaults.
        /// </summary>
        public RedeemPointsSearchResult RedeemPoints(RedeemPointsSearchOptions searchOptions, ApplicationData appData, IEvent iEvent)
        {
            RedeemPointsSearchResult response = null;
            RedeemPointsRequest fusionRedeemPointsRequest = null;
            ServiceStatus serviceCallStatus = null;
            // Starts at 0 and is set by the build step from the validated identifier. It is kept
            // outside the request object and used only to form the URL.
            long accountNumber = 0;
            try
            {
                marsEvent = iEvent;
                response = InitializeRedeemPointsResponse();
                clientIdentifier = appData.ClientIdentifier;
                serviceCallStatus = ValidateRedeemPointsRequest(searchOptions);
                if (serviceCallStatus.StatusCode == GetStatusCodeFromErrorMessage(ErrorFields.SUCCESS))
                {
                    // accountNumber is passed by ref because the request body does not carry it.
                    // The invoke step needs it for the URL path.
                    fusionRedeemPointsRequest = BuildRedeemPointsRequest(searchOptions, appData, ref accountNumber);
                    // Build must run before Process, because Process needs both the request body
                    // and the account number that Build filled. A failure in Build throws before
                    // any HTTP call, so nothing is redeemed.
                    response = ProcessRedeemPointsResponse(fusionRedeemPointsRequest, accountNumber);
                }
                else
                {
                    // When validation fails, the result carries only the status, with no
                    // transaction information.
                    response.status = serviceCallStatus;
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                fusionRedeemPointsRequest = null;
                serviceCallStatus = null;
            }
            return response;
        }
        /// <summary>
        /// Creates an empty result; the caller sets its status when validation fails.
        /// </summary>
        private RedeemPointsSearchResult InitializeRedeemPointsResponse()
        {
            RedeemPointsSearchResult response = null;
            try
            {
                response = new RedeemPointsSearchResult();
            }
            catch
            {
                throw;
            }
            return response;
        }
        /// <summary>
        /// Only the client setting and the account identifier are checked. An empty order id or
        /// point amount is caught only by the conversions in the build step.
        /// </summary>
        private ServiceStatus ValidateRedeemPointsRequest(RedeemPointsSearchOptions searchOptions)
        {
            ServiceStatus serviceCallStatus = null;
            try
            {
                // Redeem reads OrderServiceUri, the same setting that return and cancel use.
                this.uri = getURI(clientIdentifier, "OrderServiceUri");
                if (string.IsNullOrEmpty(uri))
                {
                    serviceCallStatus = this.PopulateStatus(ErrorFields.BANK_IDENTIFIER_ERROR, new Dictionary<string, string>(), true);
                    MarsFramework.Helpers.EventServiceHelper.MakeLogEntry("RedeemPoints - Invalid ClientIdentifier ", marsEvent, System.AppDomain.CurrentDomain.FriendlyName, "Invalid ClientIdentifier", Obvifen.RENVATEC.Entities.Performance.Severity.Error);
                    return serviceCallStatus;
                }
                else if (searchOptions == null || searchOptions.participantIdentity == null || string.IsNullOrWhiteSpace(searchOptions.participantIdentity.accountIdentifier))
                {
                    serviceCallStatus = this.PopulateStatus(ErrorFields.PARTICIPANT_ERROR, new Dictionary<string, string>(), true);
                    MarsFramework.Helpers.EventServiceHelper.MakeLogEntry("RedeemPoints - Missing AccountIdentifier(s)", marsEvent, System.AppDomain.CurrentDomain.FriendlyName, "Missing AccountIdentifier(s)", Obvifen.RENVATEC.Entities.Performance.Severity.Error);
                    return serviceCallStatus;
                }
                else
                {
                    serviceCallStatus = this.PopulateStatus(ErrorFields.SUCCESS, null, true);
                }
            }
            catch
            {
                throw;
            }
            return serviceCallStatus;
        }

        private RedeemPointsRequest BuildRedeemPointsRequest(RedeemPointsSearchOptions searchOptions, ApplicationData appData, ref long accountNumber)
        {
            RedeemPointsRequest fusionRedeemPointsRequest = null;
            try
            {
                // searchOptions is dereferenced before its null check below. Validation has
                // already rejected a null searchOptions, so this method relies on being called
                // only after ValidateRedeemPointsRequest succeeds.
                if (searchOptions.participantIdentity != null)
                {
                    // The same Convert.ToInt64 rules as in the account operations apply:
                    // surrounding spaces and leading zeros are accepted, and non-numeric text
                    // throws before any request object exists.
                    accountNumber = Convert.ToInt64(searchOptions.participantIdentity.accountIdentifier);
                }
                if (searchOptions != null)
                {
                    // The request object is created even when redemptionDetails is null, so a
                    // redemption with no details still posts a body serialized from an otherwise
                    // untouched request.
                    fusionRedeemPointsRequest = new RedeemPointsRequest();
                    if (searchOptions.redemptionDetails != null)
                    {
                        if (searchOptions.redemptionDetails.orderInformation != null)
                        {
                            // Order numbers and point amounts must fit in Int32. Values beyond
                            // about 2.1 billion throw OverflowException, and empty strings throw
                            // FormatException.
                            fusionRedeemPointsRequest.OrderNumber = Convert.ToInt32(searchOptions.redemptionDetails.orderInformation.currentOrderId);
                        }
                        if (searchOptions.redemptionDetails.redemptionInformation != null)
                        {
                            // The point amount is converted with Convert.ToInt32. A null string
                            // gives 0, and a decimal-formatted string such as "10.5" throws.
                            fusionRedeemPointsRequest.PointRedemptionAmount = Convert.ToInt32(searchOptions.redemptionDetails.redemptionInformation.pointAmount);
                            // The invoice id is copied as text without conversion, so any value is
                            // sent as given, including null.
                            fusionRedeemPointsRequest.InvoiceNumber = searchOptions.redemptionDetails.redemptionInformation.invoiceId;
                        }
                        // An empty items list is treated like a missing one: OrderItems stays
                        // unset instead of becoming a zero-length array.
                        if (searchOptions.redemptionDetails.items != null && searchOptions.redemptionDetails.items.Count > 0)
                        {
                            // counter indexes the array sized from items.Count, so the list must
                            // not change during this loop.
                            int counter = 0;
                            fusionRedeemPointsRequest.OrderItems = new OrderItem[searchOptions.redemptionDetails.items.Count];
                            foreach (Item item in searchOptions.redemptionDetails.items)
                            {
                                OrderItem fusionOrderItem = new OrderItem();
                                // An item without item information is still sent, with line number
                                // and quantity left at 0. int.Parse throws on null or non-numeric
                                // text.
                                if (item.itemInformation != null)
                                {
                                    fusionOrderItem.OrderLineNumber = int.Parse(item.itemInformation.orderItemLineNumber);
                                    fusionOrderItem.Quantity = int.Parse(item.itemInformation.quantity);
                                }
                                if (item.catalogInformation != null)
                                {
                                    // Catalog number and description are copied as text. An item
                                    // with neither information block is still sent, as an empty
                                    // OrderItem.
                                    fusionOrderItem.CatalogItemNumber = item.catalogInformation.catalogItemNumber;
                                    fusionOrderItem.CatalogItemDescription = item.catalogInformation.catalogItemDescription;
                                }
                                // Items keep their input order; for example, a list of three items
                                // fills OrderItems[0] to OrderItems[2].
                                fusionRedeemPointsRequest.OrderItems[counter] = fusionOrderItem;
                                counter++;
                            }
                        }
                    }
                }
            }
            catch
            {
                throw;
            }
            return fusionRedeemPointsRequest;
        }

        /// <summary>
        /// Returns a fresh result. Transaction information is set only when the bank accepted the
        /// redemption, and every other outcome carries just a status.
        /// </summary>
        private RedeemPointsSearchResult ProcessRedeemPointsResponse(RedeemPointsRequest fusionRedeemPointsRequest, long accountNumber)
        {
            ServiceStatus serviceCallStatus = null;
            RedeemPointsResponse redeemPointsResponse = null;
            RedeemPointsSearchResult response = new RedeemPointsSearchResult();
            try
            {
                // The URL, the body and the provider event are all handled inside the invoke step.
                // This method sees only the parsed reply and its status.
                redeemPointsResponse = InvokeFusionForRedeemPoints(fusionRedeemPointsRequest, accountNumber, out serviceCallStatus);
                if (serviceCallStatus.StatusCode == GetStatusCodeFromErrorMessage(ErrorFields.SUCCESS))
                {
                    if (redeemPointsResponse != null)
                    {
                        // A refusal from the bank comes back with Error set to true, and
                        // GetMarsStatusFromFusionResponse maps its numeric code. For example, code
                        // 2 becomes PAYMENT_POINTS_ERROR, with the bank's message as detail.
                        if (redeemPointsResponse.Error)
                        {
                            response.status = GetMarsStatusFromFusionResponse(redeemPointsResponse.ErrorCode.ToString(), redeemPointsResponse.ErrorMessage.ToString());
                        }
                        else
                        {
                            // The bank's transaction number is returned to the caller as the
                            // reference. Return and cancel later send it back as
                            // OriginalTransactionNumber.
                            response.transactionInformation = new TransactionInformation();
                            response.transactionInformation.transactionReferenceCode = redeemPointsResponse.TransactionNumber;
                            response.status = this.PopulateStatus(ErrorFields.SUCCESS, new Dictionary<string, string>(), true);
                        }
                    }
                }
                else
                {
                    response.status = serviceCallStatus;
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                serviceCallStatus = null;
                redeemPointsResponse = null;
            }
            return response;
        }
        /// <summary>
        /// Returns the parsed redemption reply or null. Transport, serialization and parse failures
        /// are turned into TIMEOUT or SUBSYTEM_EXCEPTION after the provider event is marked Error.
        /// </summary>
        private RedeemPointsResponse InvokeFusionForRedeemPoints(RedeemPointsRequest fusionRequest, long accountNumber, out ServiceStatus serviceCallStatus)
        {
            RedeemPointsResponse fusionResponse = null;
            serviceCallStatus = new ServiceStatus();
            var responseString = string.Empty;
            var requestString = string.Empty;
            try
            {
                // Redeem posts to "<OrderServiceUri><account>/redeem". The account number comes
                // from the ref parameter that the Build step filled, not from the request body.
                uri = uri + accountNumber.ToString() + "/redeem";
                // The request body is serialized with Json.NET, while responses are read with
                // JavaScriptSerializer. Property names must match the bank's JSON under both
                // serializers' default rules.
                requestString = JsonConvert.SerializeObject(fusionRequest);
                // A POST with a non-empty body. CallFusion writes it with a Content-Length equal
                // to its UTF-8 byte count.
                responseString = CallFusion(uri, "RedeemPoints", "POST", requestString);
                fusionResponse = serializer.Deserialize<RedeemPointsResponse>(responseString);
                serviceCallStatus = PopulateStatus(fusionResponse != null ? ErrorFields.SUCCESS : ErrorFields.SUBSYTEM_EXCEPTION, new Dictionary<string, string>(), true);

            }
            catch (WebException webex)
            {
                UpdateProviderEvent(Mode.Error);
                if (webex != null && webex.Status == WebExceptionStatus.Timeout)
                {
                    serviceCallStatus = PopulateStatus(ErrorFields.TIMEOUT, new Dictionary<string, string>(), true);
                }
                else
                {
                    serviceCallStatus = PopulateStatus(ErrorFields.SUBSYTEM_EXCEPTION, new Dictionary<string, string>(), true);
                }
                EventServiceHelper.MakeLogEntry("ProcessingError", providerEvent, webex, System.AppDomain.CurrentDomain.FriendlyName, Severity.Error);
            }
            catch (Exception ex)
            {
                UpdateProviderEvent(Mode.Error);
                serviceCallStatus = PopulateStatus(ErrorFields.SUBSYTEM_EXCEPTION, new Dictionary<string, string>(), true);
                EventServiceHelper.MakeLogEntry("ProcessingError", providerEvent, ex, System.AppDomain.CurrentDomain.FriendlyName, Severity.Error);
            }
            return fusionResponse;
        }

        /// <summary>
        /// This returns points for an order. The original order and transaction identify the
        /// redemption being reversed.
        /// </summary>
        public ReturnPointsSearchResult ReturnPoints(ReturnPointsSearchOptions searchOptions, ApplicationData appData, IEvent iEvent)
        {
            ReturnPointsSearchResult response = null;
            ReturnPointsRequest fusionReturnPointsRequest = null;
            ServiceStatus serviceCallStatus = null;
            long accountNumber = 0;
            try
            {
                marsEvent = iEvent;
                response = InitializeReturnPointsResponse();
                clientIdentifier = appData.ClientIdentifier;
                // Return validation uses the same rules as redeem: first a configured
                // OrderServiceUri, then a non-blank account identifier.
                serviceCallStatus = ValidateReturnPointsRequest(searchOptions);
                if (serviceCallStatus.StatusCode == GetStatusCodeFromErrorMessage(ErrorFields.SUCCESS))
                {
                    // Build fills both accountNumber and the request. A conversion error in any
                    // order, amount or transaction field throws here, before any HTTP call.
                    fusionReturnPointsRequest = BuildReturnPointsRequest(searchOptions, appData, ref accountNumber);
                    // The result is filled through ref so that the validation-failure path and the
                    // success path share one object.
                    ProcessReturnPointsResponse(fusionReturnPointsRequest, ref response, accountNumber);
                }
                else
                {
                    response.status = serviceCallStatus;
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                fusionReturnPointsRequest = null;
                serviceCallStatus = null;
            }
            return response;
        }
        private ReturnPointsSearchResult InitializeReturnPointsResponse()
        {
            ReturnPointsSearchResult response = null;
            try
            {
                response = new ReturnPointsSearchResult();
            }
            catch
            {
                throw;
            }
            return response;
        }
        /// <summary>
        /// Same checks as ValidateRedeemPointsRequest; the log titles start with "ReturnPoints".
        /// </summary>
        private ServiceStatus ValidateReturnPointsRequest(ReturnPointsSearchOptions searchOptions)
        {
            ServiceStatus serviceCallStatus = null;
            try
            {
                this.uri = getURI(clientIdentifier, "OrderServiceUri");
                if (string.IsNullOrEmpty(uri))
                {
                    serviceCallStatus = this.PopulateStatus(ErrorFields.BANK_IDENTIFIER_ERROR, new Dictionary<string, string>(), true);
                    MarsFramework.Helpers.EventServiceHelper.MakeLogEntry("ReturnPoints - Invalid ClientIdentifier ", marsEvent, System.AppDomain.CurrentDomain.FriendlyName, "Invalid ClientIdentifier", Obvifen.RENVATEC.Entities.Performance.Severity.Error);
                    return serviceCallStatus;
                }
                else if (searchOptions == null || searchOptions.participantIdentity == null || string.IsNullOrWhiteSpace(searchOptions.participantIdentity.accountIdentifier))
                {
                    serviceCallStatus = this.PopulateStatus(ErrorFields.PARTICIPANT_ERROR, new Dictionary<string, string>(), true);
                    MarsFramework.Helpers.EventServiceHelper.MakeLogEntry("ReturnPoints - Missing AccountIdentifier(s)", marsEvent, System.AppDomain.CurrentDomain.FriendlyName, "Missing AccountIdentifier(s)", Obvifen.RENVATEC.Entities.Performance.Severity.Error);
                    return serviceCallStatus;
                }
                else
                {
                    serviceCallStatus = this.PopulateStatus(ErrorFields.SUCCESS, null, true);
                }
            }
            catch
            {
                throw;
            }
            return serviceCallStatus;
        }

        private ReturnPointsRequest BuildReturnPointsRequest(ReturnPointsSearchOptions searchOptions, ApplicationData appData, ref long accountNumber)
        {
            ReturnPointsRequest fusionReturnPointsRequest = null;
            try
            {
                if (searchOptions.participantIdentity != null)
                {
                    accountNumber = Convert.ToInt64(searchOptions.participantIdentity.accountIdentifier);
                }
                if (searchOptions != null)
                {
                    fusionReturnPointsRequest = new ReturnPointsRequest();
                    // Without returnDetails, the request is posted with none of the order, amount
                    // or transaction fields set here.
                    if (searchOptions.returnDetails != null)
                    {
                        if (searchOptions.returnDetails.returnOrderInformation != null)
                        {
                            // Both order ids go through Convert.ToInt32. For example, "1001" and
                            // "1002" become 1001 and 1002, while a value above 2147483647 throws
                            // OverflowException.
                            fusionReturnPointsRequest.OriginalOrderNumber = Convert.ToInt32(searchOptions.returnDetails.returnOrderInformation.originalOrderId);
                            fusionReturnPointsRequest.OrderNumber = Convert.ToInt32(searchOptions.returnDetails.returnOrderInformation.currentOrderId);
                        }
                        if (searchOptions.returnDetails.returnInformation != null)
                        {
                            fusionReturnPointsRequest.PointReturnAmount = Convert.ToInt32(searchOptions.returnDetails.returnInformation.pointAmount);
                            fusionReturnPointsRequest.InvoiceNumber = searchOptions.returnDetails.returnInformation.invoiceId;
                            // The original transaction reference must be numeric and fit in Int64.
                            // A null value converts to 0.
                            fusionReturnPointsRequest.OriginalTransactionNumber = Convert.ToInt64(searchOptions.returnDetails.returnInformation.originalTransactionReferenceCode);
                        }
                        // Items map exactly as in the redeem build: input order is kept and no
                        // entry is skipped.
                        if (searchOptions.returnDetails.items != null && searchOptions.returnDetails.items.Count > 0)
                        {
                            int counter = 0;
                            fusionReturnPointsRequest.OrderItems = new OrderItem[searchOptions.returnDetails.items.Count];
                            foreach (Item item in searchOptions.returnDetails.items)
                            {
                                OrderItem fusionOrderItem = new OrderItem();
                                if (item.itemInformation != null)
                                {
                                    fusionOrderItem.OrderLineNumber = int.Parse(item.itemInformation.orderItemLineNumber);
                                    fusionOrderItem.Quantity = int.Parse(item.itemInformation.quantity);
                                }
                                if (item.catalogInformation != null)
                                {
                                    fusionOrderItem.CatalogItemNumber = item.catalogInformation.catalogItemNumber;
                                    fusionOrderItem.CatalogItemDescription = item.catalogInformation.catalogItemDescription;
                                }
                                fusionReturnPointsRequest.OrderItems[counter] = fusionOrderItem;
                                counter++;
                            }
                        }
                    }
                }
            }
            catch
            {
                throw;
            }
            return fusionReturnPointsRequest;
        }

        /// <summary>
        /// This writes the status and transaction data into the caller's result object.
        /// </summary>
        private void ProcessReturnPointsResponse(ReturnPointsRequest pReturnPointsRequest, ref ReturnPointsSearchResult returnPointResponse, long accountNumber)
        {
            ServiceStatus serviceCallStatus = null;
            try
            {
                // Return shares the invoke step with cancel, so both reach the "/return" endpoint
                // and record the provider event as "Fusion.ReturnPoints".
                ReturnPointsResponse fusionReturnPointResponse = InvokeFusionForReturnPoints(pReturnPointsRequest, accountNumber, out serviceCallStatus);
                if (serviceCallStatus.StatusCode == GetStatusCodeFromErrorMessage(ErrorFields.SUCCESS))
                {
                    if (fusionReturnPointResponse != null)
                    {
                        if (fusionReturnPointResponse.Error)
                        {
                            // On a bank error, the caller's result gets only the mapped status,
                            // and transactionInformation is left as it was.
                            returnPointResponse.status = GetMarsStatusFromFusionResponse(fusionReturnPointResponse.ErrorCode.ToString(), fusionReturnPointResponse.ErrorMessage.ToString());
                        }
                        else
                        {
                            returnPointResponse.transactionInformation = new TransactionInformation();
                            // The bank's new transaction number is handed back as the reference
                            // for this return.
                            returnPointResponse.transactionInformation.transactionReferenceCode = fusionReturnPointResponse.TransactionNumber;
                            returnPointResponse.status = this.PopulateStatus(ErrorFields.SUCCESS, new Dictionary<string, string>(), true);
                        }
                    }
                }
                else
                {
                    returnPointResponse.status = serviceCallStatus;
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                serviceCallStatus = null;
            }
        }
        /// <summary>
        /// Serializes the return request with Json.NET, posts it and parses the reply. Return and
        /// cancel both come through here, with the same exception mapping as the other invoke
        /// steps.
        /// </summary>
        private ReturnPointsResponse InvokeFusionForReturnPoints(ReturnPointsRequest fusionRequest, long accountNumber, out ServiceStatus serviceCallStatus)
        {
            ReturnPointsResponse fusionResponse = null;
            serviceCallStatus = new ServiceStatus();
            var responseString = string.Empty;
            var requestString = string.Empty;
            try
            {
                // Return and cancel both post to "<OrderServiceUri><account>/return". A cancel is
                // sent as a ReturnPointsRequest through this same method.
                uri = uri + accountNumber.ToString() + "/return";
                requestString = JsonConvert.SerializeObject(fusionRequest);
                // Cancels also pass through here, so the provider event code and log titles say
                // ReturnPoints for both operations, and the logs alone do not show which one was
                // requested.
                responseString = CallFusion(uri, "ReturnPoints", "POST", requestString);
                fusionResponse = serializer.Deserialize<ReturnPointsResponse>(responseString);
                serviceCallStatus = PopulateStatus(fusionResponse != null ? ErrorFields.SUCCESS : ErrorFields.SUBSYTEM_EXCEPTION, new Dictionary<string, string>(), true);

            }
            catch (WebException webex)
            {
                UpdateProviderEvent(Mode.Error);
                if (webex != null && webex.Status == WebExceptionStatus.Timeout)
                {
                    serviceCallStatus = PopulateStatus(ErrorFields.TIMEOUT, new Dictionary<string, string>(), true);
                }
                else
                {
                    serviceCallStatus = PopulateStatus(ErrorFields.SUBSYTEM_EXCEPTION, new Dictionary<string, string>(), true);
                }
                EventServiceHelper.MakeLogEntry("ProcessingError", providerEvent, webex, System.AppDomain.CurrentDomain.FriendlyName, Severity.Error);
            }
            catch (Exception ex)
            {
                UpdateProviderEvent(Mode.Error);
                serviceCallStatus = PopulateStatus(ErrorFields.SUBSYTEM_EXCEPTION, new Dictionary<string, string>(), true);
                EventServiceHelper.MakeLogEntry("ProcessingError", providerEvent, ex, System.AppDomain.CurrentDomain.FriendlyName, Severity.Error);
            }
            return fusionResponse;
        }

        /// <summary>
        /// A cancel uses the same OrderServiceUri, request shape and "/return" endpoint as a
        /// return. Only the source fields differ.
        /// </summary>
        public CancelPointsSearchResult CancelPoints(CancelPointsSearchOptions searchOptions, ApplicationData appData, IEvent iEvent)
        {
            CancelPointsSearchResult response = null;
            // Cancel has no request type of its own. BuildCancelPointsRequest copies its fields
            // into a ReturnPointsRequest.
            ReturnPointsRequest fusionReturnPointsRequest = null;
            ServiceStatus serviceCallStatus = null;
            long accountNumber = 0;
            try
            {
                marsEvent = iEvent;
                response = InitializeCancelPointsResponse();
                clientIdentifier = appData.ClientIdentifier;
                // Cancel validation applies the same rules: it reads OrderServiceUri and requires
                // a non-blank account identifier.
                serviceCallStatus = ValidateCancelPointsRequest(searchOptions);
                if (serviceCallStatus.StatusCode == GetStatusCodeFromErrorMessage(ErrorFields.SUCCESS))
                {
                    // Build must come before the call below, because it supplies both the body and
                    // the account number used in the URL.
                    fusionReturnPointsRequest = BuildCancelPointsRequest(searchOptions, appData, ref accountNumber);
                    ProcessCancelPointsResponse(fusionReturnPointsRequest, ref response, accountNumber);
                }
                else
                {
                    response.status = serviceCallStatus;
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                fusionReturnPointsRequest = null;
                serviceCallStatus = null;
            }
            return response;
        }
        private CancelPointsSearchResult InitializeCancelPointsResponse()
        {
            CancelPointsSearchResult response = null;
            try
            {
                response = new CancelPointsSearchResult();
            }
            catch
            {
                throw;
            }
            return response;
        }
        /// <summary>
        /// Same checks as the return validation; only the log titles differ, starting with
        /// "CancelPoints".
        /// </summary>
        private ServiceStatus ValidateCancelPointsRequest(CancelPointsSearchOptions searchOptions)
        {
            ServiceStatus serviceCallStatus = null;
            try
            {
                this.uri = getURI(clientIdentifier, "OrderServiceUri");
                if (string.IsNullOrEmpty(uri))
                {
                    serviceCallStatus = this.PopulateStatus(ErrorFields.BANK_IDENTIFIER_ERROR, new Dictionary<string, string>(), true);
                    MarsFramework.Helpers.EventServiceHelper.MakeLogEntry("CancelPoints - Invalid ClientIdentifier ", marsEvent, System.AppDomain.CurrentDomain.FriendlyName, "Invalid ClientIdentifier", Obvifen.RENVATEC.Entities.Performance.Severity.Error);
                    return serviceCallStatus;
                }
                else if (searchOptions == null || searchOptions.participantIdentity == null || string.IsNullOrWhiteSpace(searchOptions.participantIdentity.accountIdentifier))
                {
                    serviceCallStatus = this.PopulateStatus(ErrorFields.PARTICIPANT_ERROR, new Dictionary<string, string>(), true);
                    MarsFramework.Helpers.EventServiceHelper.MakeLogEntry("CancelPoints - Missing AccountIdentifier(s)", marsEvent, System.AppDomain.CurrentDomain.FriendlyName, "Missing AccountIdentifier(s)", Obvifen.RENVATEC.Entities.Performance.Severity.Error);
                    return serviceCallStatus;
                }
                else
                {
                    serviceCallStatus = this.PopulateStatus(ErrorFields.SUCCESS, null, true);
                }
            }
            catch
            {
                throw;
            }
            return serviceCallStatus;
        }

        /// <summary>
        /// Copies cancelDetails into the return request field by field. cancelOrderInformation
        /// gives the order numbers; cancelInformation gives the amount, invoice and original
        /// transaction; and items map as in the return build.
        /// </summary>
        private ReturnPointsRequest BuildCancelPointsRequest(CancelPointsSearchOptions searchOptions, ApplicationData appData, ref long accountNumber)
        {
            ReturnPointsRequest fusionReturnPointsRequest = null;
            try
            {
                if (searchOptions.participantIdentity != null)
                {
                    accountNumber = Convert.ToInt64(searchOptions.participantIdentity.accountIdentifier);
                }
                if (searchOptions != null)
                {
                    fusionReturnPointsRequest = new ReturnPointsRequest();
                    if (searchOptions.cancelDetails != null)
                    {
                        if (searchOptions.cancelDetails.cancelOrderInformation != null)
                        {
                            fusionReturnPointsRequest.OriginalOrderNumber = Convert.ToInt32(searchOptions.cancelDetails.cancelOrderInformation.originalOrderId);
                            fusionReturnPointsRequest.OrderNumber = Convert.ToInt32(searchOptions.cancelDetails.cancelOrderInformation.currentOrderId);
                        }
                        if (searchOptions.cancelDetails.cancelInformation != null)
                        {
                            fusionReturnPointsRequest.PointReturnAmount = Convert.ToInt32(searchOptions.cancelDetails.cancelInformation.pointAmount);
                            fusionReturnPointsRequest.InvoiceNumber = searchOptions.cancelDetails.cancelInformation.invoiceId;
                            // The original transaction reference is converted with
                            // Convert.ToInt64. For example, "123456" becomes 123456, and
                            // non-numeric text throws before anything is sent.
                            fusionReturnPointsRequest.OriginalTransactionNumber = Convert.ToInt64(searchOptions.cancelDetails.cancelInformation.originalTransactionReferenceCode);
                        }
                        // As in the other builds, an empty items list leaves OrderItems unset.
                        if (searchOptions.cancelDetails.items != null && searchOptions.cancelDetails.items.Count > 0)
                        {
                            int counter = 0;
                            fusionReturnPointsRequest.OrderItems = new OrderItem[searchOptions.cancelDetails.items.Count];
                            foreach (Item item in searchOptions.cancelDetails.items)
                            {
                                OrderItem fusionOrderItem = new OrderItem();
                                if (item.itemInformation != null)
                                {
                                    fusionOrderItem.OrderLineNumber = int.Parse(item.itemInformation.orderItemLineNumber);
                                    fusionOrderItem.Quantity = int.Parse(item.itemInformation.quantity);
                                }
                                if (item.catalogInformation != null)
                                {
                                    fusionOrderItem.CatalogItemNumber = item.catalogInformation.catalogItemNumber;
                                    fusionOrderItem.CatalogItemDescription = item.catalogInformation.catalogItemDescription;
                                }
                                fusionReturnPointsRequest.OrderItems[counter] = fusionOrderItem;
                                counter++;
                            }
                        }
                    }
                }
            }
            catch
            {
                throw;
            }
            return fusionReturnPointsRequest;
        }

        /// <summary>
        /// Handles the reply the same way as ProcessReturnPointsResponse, writing into the caller's
        /// CancelPointsSearchResult. Transaction data is set only for a reply the bank accepted;
        /// otherwise the result gets just a status.
        /// </summary>
        private void ProcessCancelPointsResponse(ReturnPointsRequest pReturnPointsRequest, ref CancelPointsSearchResult cancelPointResponse, long accountNumber)
        {
            ServiceStatus serviceCallStatus = null;
            try
            {
                // Cancel reuses InvokeFusionForReturnPoints, so the URL ends in "/return" and the
                // reply type is ReturnPointsResponse.
                ReturnPointsResponse fusionReturnPointResponse = InvokeFusionForReturnPoints(pReturnPointsRequest, accountNumber, out serviceCallStatus);
                if (serviceCallStatus.StatusCode == GetStatusCodeFromErrorMessage(ErrorFields.SUCCESS))
                {
                    if (fusionReturnPointResponse != null)
                    {
                        if (fusionReturnPointResponse.Error)
                        {
                            cancelPointResponse.status = GetMarsStatusFromFusionResponse(fusionReturnPointResponse.ErrorCode.ToString(), fusionReturnPointResponse.ErrorMessage.ToString());
                        }
                        else
                        {
                            cancelPointResponse.transactionInformation = new TransactionInformation();
                            cancelPointResponse.transactionInformation.transactionReferenceCode = fusionReturnPointResponse.TransactionNumber;
                            cancelPointResponse.status = this.PopulateStatus(ErrorFields.SUCCESS, new Dictionary<string, string>(), true);
                        }
                    }
                }
                else
                {
                    cancelPointResponse.status = serviceCallStatus;
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                serviceCallStatus = null;
            }
        }

        /// <summary>
        /// The child event shares the parent's TransactionID, so provider calls group under the
        /// platform request. A null parentEvent throws when TransactionID is read.
        /// </summary>
        private IEvent InitializeEvent(string serviceCode, string clientName, IEvent parentEvent)
        {
            IEvent renvatecEvent = null;
            try
            {
                renvatecEvent = new Obvifen.RENVATEC.Entities.Performance.RENVATECEvent();
                // A parent that is an IEvent but not a RENVATECEvent gives a null ParentEvent
                // here, while TransactionID is still read through the interface.
                renvatecEvent.ParentEvent = parentEvent as RENVATECEvent;
                // Each child event gets a new GUID, so two HTTP calls within one platform request
                // are separate events that share one TransactionID.
                renvatecEvent.EventID = Guid.NewGuid();
                renvatecEvent.TransactionID = parentEvent.TransactionID;
                // EventServiceHelper resolves the service code to an id. The code passed here is
                // "Fusion." followed by the action name.
                renvatecEvent.ServiceID = EventServiceHelper.GetServiceIdFromServiceCode(serviceCode);
                renvatecEvent.ClientName = clientName;
                // The start uses local time, as does the end time set in UpdateProviderEvent, so
                // the two values are comparable.
                renvatecEvent.StartDateTime = DateTime.Now;
                // The mode stays Execute until UpdateProviderEvent sets Complete or Error.
                renvatecEvent.Mode = Mode.Execute;
                return renvatecEvent;
            }
            catch
            {
                throw;
            }
        }
        private void InitializeProviderEvent(IEvent parentEvent, string operationName)
        {
            try
            {
                string serviceIdentifier = "Fusion";
                // The service code is "Fusion.<action>", for example "Fusion.RedeemPoints". It
                // must match a code known to GetServiceIdFromServiceCode.
                providerEvent = InitializeEvent(serviceIdentifier + "." + operationName, marsEvent.ClientName, parentEvent);
                RENVATECEvent evt = providerEvent as RENVATECEvent;
                // Records the event with its start time and Execute mode. UpdateProviderEvent
                // later records the same object again with its end time.
                EventServiceHelper.CreateEvent(evt);
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// CreateEvent is called again with the same event after its end time and mode are set,
        /// recording the final state of that event.
        /// </summary>
        private void UpdateProviderEvent(Mode mode)
        {
            try
            {
                // The end time is set just before recording, so the duration runs from the start
                // time reset in CallFusion to this call. When the mode is Complete, that includes
                // reading the body.
                providerEvent.EndDateTime = DateTime.Now;
                providerEvent.Mode = mode;
                RENVATECEvent evt = providerEvent as RENVATECEvent;
                EventServiceHelper.CreateEvent(evt);
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// This builds a platform ServiceStatus from a pipe-delimited ErrorFields string.
        /// DetailedMessage is always created, even when empty, so callers such as
        /// GetMarsStatusFromFusionResponse can append to it without a null check.
        /// </summary>
        private ServiceStatus PopulateStatus(string errorMessage, Dictionary<string, string> parameters, bool populateDetailedMessage)
        {
            int statusCode;
            string message;
            ServiceStatus status = null;
            try
            {
                status = new ServiceStatus();
                status.DetailedMessage = new Collection<string>();
                // PopulateStatus expects an error string of at least three pipe-separated parts: a
                // numeric code, a detail template and a status message. For example,
                // "42|{ExternalServiceCallName} failed|Error" with ExternalServiceCallName mapped
                // to "Fusion" gives code 42, detail "Fusion failed" and status message "Error".
                // With fewer than three parts, the reads of parts[1] or parts[2] throw
                // IndexOutOfRangeException.
                string[] parts = errorMessage.Split('|');

                // String.Split always returns at least one element; for example, "abc" gives
                // ["abc"]. This block therefore runs for any non-null input, and a null
                // errorMessage has already thrown at Split.
                if (parts.Length > 0)
                {
                    // A non-numeric first part yields status code 0 rather than an exception, so a
                    // malformed ErrorFields entry reports as code 0.
                    status.StatusCode = int.TryParse(parts[0], out statusCode) ? statusCode : 0;
                    if (populateDetailedMessage)
                    {
                        // The detail template is read only when populateDetailedMessage is true,
                        // but parts[2] below is read either way. A two-part string therefore
                        // throws even when no detail is requested.
                        message = parts[1];
                        // With null parameters, the template is added untouched; for example,
                        // "{ExternalServiceCallName} failed" stays as written, braces included.
                        if (parameters != null)
                        {
                            foreach (var item in parameters)
                            {
                                // Each key is replaced as bare text, and then every brace is
                                // stripped. A template written "{ErrorCode}" thus becomes the
                                // plain value. Braces in the template also vanish when the
                                // dictionary is non-empty, and they remain when it is null or
                                // empty.
                                message = message.Replace(item.Key, item.Value);
                                message = message.Replace("{", "");
                                message = message.Replace("}", "");
                            }
                        }
                        // Exactly one detailed message is added here, and only when detail was
                        // requested. GetMarsStatusFromFusionResponse instead adds the bank's
                        // message afterwards.
                        status.DetailedMessage.Add(message);
                    }
                    // StatusMessage is taken from the third part, whether or not a detailed
                    // message was requested.
                    status.StatusMessage = parts[2];
                }
            }
            catch
            {
                throw;
            }
            return status;
        }

        /// <summary>
        /// This overload is the same as the three-argument PopulateStatus, except that it also sets
        /// DisplayMessage after the status is built.
        /// </summary>
        private ServiceStatus PopulateStatus(string errorMessage, Dictionary<string, string> parameters, bool populateDetailedMessage, string displayMessage)
        {
            ServiceStatus status = null;
            try
            {
                status = PopulateStatus(errorMessage, parameters, populateDetailedMessage);
                // DisplayMessage is set after the status is complete, so template substitution
                // never touches it. The three-argument overload never sets it.
                status.DisplayMessage = displayMessage;
            }
            catch
            {
                throw;
            }
            return status;
        }

        /// <summary>
        /// This returns only the numeric first part of a pipe-delimited ErrorFields string. It
        /// returns 0 for null, blank or non-numeric input. Every success check compares
        /// ServiceStatus.StatusCode against this value, so both sides must come from the same
        /// ErrorFields.SUCCESS string.
        /// </summary>
        private long GetStatusCodeFromErrorMessage(string errorMessage)
        {
            long statusCode = 0;
            try
            {
                if (!string.IsNullOrWhiteSpace(errorMessage))
                {
                    string[] parts = errorMessage.Split('|');
                    if (parts.Length > 0)
                    {
                        // TryParse leaves 0 on failure, so "OK|x|y" gives 0, and " 12|x|y" gives
                        // 12 because leading whitespace is allowed. PopulateStatus uses
                        // int.TryParse instead, so a code such as "3000000000" gives 0 there but
                        // 3000000000 here, and the two do not compare equal.
                        long.TryParse(parts[0], out statusCode);
                    }
                }
            }
            catch
            {
                throw;
            }
            return statusCode;
        }
        /// <summary>
        /// This sends one HTTP request to the points bank and returns the raw response body. Every
        /// call runs InitializeProviderEvent first, so providerEvent is always replaced before it
        /// is logged or updated. Network and HTTP errors surface as exceptions to the
        /// InvokeFusionFor* callers, which map them to status codes.
        /// </summary>
        private string CallFusion(string uri, string action, string method, string json)
        {
            HttpWebRequest httpWebRequestActivity = null;
            string resString = string.Empty;
            int timeOut = 100000;

            // The timeout comes from the TimeOut app setting in milliseconds. When the setting is
            // absent, timeOut stays at HttpWebRequest's own default of 100 seconds. A
            // non-numeric value throws FormatException here, outside the try block.
            if (ConfigurationManager.AppSettings["TimeOut"] != null)
            {
                // For example, a setting of "30000" gives a 30-second timeout, and "-1"
                // (Timeout.Infinite) lets the request wait indefinitely.
                timeOut = Convert.ToInt32(ConfigurationManager.AppSettings["TimeOut"]);
            }

            try
            {
                // The provider event must exist before the log entry below and before
                // UpdateProviderEvent, both of which dereference providerEvent. It is created
                // under the parent marsEvent that the public entry point set.
                InitializeProviderEvent(marsEvent, action);

                // The request log records the full URL and JSON body under the provider event.
                EventServiceHelper.MakeLogEntry("Sending " + action + "Request to Fusion: " + clientIdentifier, providerEvent, System.AppDomain.CurrentDomain.FriendlyName, uri + " " + json, Severity.Information);

                // The start time is reset after the request log entry, so the recorded duration
                // covers only the HTTP exchange.
                providerEvent.StartDateTime = DateTime.Now;
                // WebRequest.Create returns an HttpWebRequest for http and https URLs. Another
                // scheme makes this cast throw InvalidCastException, and a malformed URL throws
                // UriFormatException; the invoke step reports both as SUBSYTEM_EXCEPTION.
                httpWebRequestActivity = (HttpWebRequest)WebRequest.Create(uri);
                httpWebRequestActivity.Method = method;
                // The JSON content type is also set on GET requests, even though they carry no
                // body.
                httpWebRequestActivity.ContentType = "application/json";

                // HttpWebRequest.Timeout bounds the wait for the response and for obtaining the
                // request stream. It does not bound reading the body.
                httpWebRequestActivity.Timeout = timeOut;

                // The custom header is added only when both the key name and its value are
                // configured for this client. The value is stored Base64-encoded and encrypted,
                // and it is decrypted for each request.
                if (ConfigurationManager.AppSettings[clientIdentifier + ":HeaderKey"] != null && ConfigurationManager.AppSettings[clientIdentifier + ":HeaderKeyValue"] != null)
                {
                    string headerKey = ConfigurationManager.AppSettings[clientIdentifier + ":HeaderKey"];
                    // Convert.FromBase64String throws FormatException for a malformed setting. The
                    // exception reaches the invoke step's catch and is reported as
                    // SUBSYTEM_EXCEPTION, with no request sent.
                    string headerValue = AESEncryptionDecryption.DecryptStringFromBytes_Aes(Convert.FromBase64String(ConfigurationManager.AppSettings[clientIdentifier + ":HeaderKeyValue"]));
                    // WebHeaderCollection.Add throws ArgumentException for restricted headers such
                    // as Content-Type or Host, so the configured key name must be an ordinary
                    // header.
                    httpWebRequestActivity.Headers.Add(headerKey, headerValue);
                }

                // A body is written only for POST with a non-empty payload. GET calls send only
                // the URL, which must already carry the account number.
                if ((method == "POST") && json != "")
                {
                    UTF8Encoding encoding = new UTF8Encoding();
                    byte[] postByteArray = encoding.GetBytes(json);
                    // ContentLength is the UTF-8 byte count of the JSON. StreamWriter also
                    // defaults to UTF-8 without a byte-order mark, so the bytes written match the
                    // declared length. For example, "{\"a\":\"é\"}" is 10 bytes although it has 9
                    // characters.
                    httpWebRequestActivity.ContentLength = postByteArray.Length;
                    httpWebRequestActivity.Timeout = timeOut;
                    // Disposing the writer flushes it and closes the request stream, which
                    // completes the upload before GetResponse is called.
                    using (StreamWriter writer = new StreamWriter(httpWebRequestActivity.GetRequestStream()))
                    {
                        writer.Write(json);
                    }
                }

                // Disposing the HttpWebResponse releases the connection back to the pool. The body
                // is read fully inside the using block, before disposal.
                using (HttpWebResponse resp = httpWebRequestActivity.GetResponse() as HttpWebResponse)
                {
                    // StreamReader decodes the body as UTF-8 unless the body starts with a
                    // byte-order mark. The charset in the response's Content-Type header is not
                    // consulted.
                    StreamReader _sr = new StreamReader(resp.GetResponseStream());
                    resString = _sr.ReadToEnd();
                }
                // Mode.Complete is recorded only after the whole body has been read. Any failure
                // before this point leaves the event for the catch blocks in the InvokeFusionFor*
                // methods, which mark it Mode.Error.
                UpdateProviderEvent(Mode.Complete);

                // The whole response body is logged as received, before it is deserialized.
                EventServiceHelper.MakeLogEntry("Received " + action + "Response from Fusion: " + clientIdentifier, providerEvent, System.AppDomain.CurrentDomain.FriendlyName, resString, Severity.Information);

            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                httpWebRequestActivity = null;
            }
            // An empty string is returned only when the bank sent an empty body; every failure
            // leaves by exception instead.
            return resString;
        }
        /// <summary>
        /// This maps the bank's numeric error code, passed as a string, to a platform status. The
        /// bank's own message is appended as the detailed message, because the templates are
        /// requested without detail (populateDetailedMessage is false). Codes other than 1, 2, 3, 4
        /// and 6, including 5, fall to UNKNOWN_ERROR.
        /// </summary>
        private ServiceStatus GetMarsStatusFromFusionResponse(string errorCode, string message)
        {
            ServiceStatus serviceStatus = null;
            try
            {
                // The switch compares exact text, so "1" matches while "01" or " 1" fall to
                // UNKNOWN_ERROR. Callers pass ErrorCode.ToString(), which gives plain digits for
                // an integer code.
                switch (errorCode)
                {
                    case "1":
                        // No template detail is requested, so the bank's message is the only
                        // detailed message entry.
                        serviceStatus = this.PopulateStatus(ErrorFields.PARTICIPANT_ERROR, null, false);
                        serviceStatus.DetailedMessage.Add(message);
                        break;
                    case "2":
                        serviceStatus = this.PopulateStatus(ErrorFields.PAYMENT_POINTS_ERROR, null, false);
                        serviceStatus.DetailedMessage.Add(message);
                        break;
                    case "3":
                        serviceStatus = this.PopulateStatus(ErrorFields.INVALID_TRANSACTIONID, null, false);
                        serviceStatus.DetailedMessage.Add(message);
                        break;
                    // Bank code 4 maps to FAILOVER_SUCCESS. Because that status is still produced
                    // on the error path, the response carries no transaction data.
                    case "4":
                        serviceStatus = this.PopulateStatus(ErrorFields.FAILOVER_SUCCESS, null, false);
                        serviceStatus.DetailedMessage.Add(message);
                        break;
                    case "6":
                        serviceStatus = this.PopulateStatus(ErrorFields.INVALID_ORDER_NUMBER, null, false);
                        serviceStatus.DetailedMessage.Add(message);
                        break;
                    default:
                        // The default branch also keeps the bank's message as detail, so unknown
                        // codes still carry the bank's explanation.
                        serviceStatus = this.PopulateStatus(ErrorFields.UNKNOWN_ERROR, null, false);
                        serviceStatus.DetailedMessage.Add(message);
                        break;
                }
            }
            catch
            {
                throw;
            }
            return serviceStatus;
        }

        /// <summary>
        /// The setting key is "&lt;clientIdentifier&gt;:&lt;serviceType&gt;", for example
        /// "ACME:OrderServiceUri". The method returns an empty string for a null or empty client,
        /// and null when the key is absent. Callers test for both with IsNullOrEmpty.
        /// </summary>
        private string getURI(string clientIdentifier, string serviceType)
        {
            string retURI = string.Empty;
            try
            {
                // A null or empty client skips the lookup and returns string.Empty, which
                // validation reports as BANK_IDENTIFIER_ERROR.
                if (!string.IsNullOrEmpty(clientIdentifier))
                {
                    // A missing key yields null rather than an empty string. Both values are
                    // treated as "not configured" by the callers.
                    retURI = ConfigurationManager.AppSettings[clientIdentifier + ":" + serviceType];
                }
            }
            catch
            {
                throw;
            }
            return retURI;
        }

        #region Dispose methods

        /// <summary>
        /// The finalizer and Dispose only set the disposed flag. The class holds no unmanaged
        /// resources, and every HTTP response is disposed inside CallFusion.
        /// </summary>
        ~FusionPointBankService()
        {
            Dispose(false);
        }

        public void Dispose()
        {
            Dispose(true);
            // SuppressFinalize removes the instance from the finalization queue, so the finalizer
            // does not run after an explicit Dispose.
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposeManagedResources)
        {
            // Repeated Dispose calls find the flag already set and do nothing further.
            if (!this.disposed)
            {
                this.disposed = true;
            }
        }
        #endregion

        /// <summary>
        /// ReversePoints is not supported by this bank. It always returns NOT_IMPLEMENTED and logs
        /// the response without any HTTP call. The same applies to IssuePoints, TransactionHistory,
        /// HoldPoints, ServiceStatusCheck, AccountBalances and TransactionHistoryExtended below.
        /// </summary>
        public ReversePointsSearchResult ReversePoints(ReversePointsSearchOptions searchOptions, ApplicationData appData, IEvent iEvent)
        {
            ReversePointsSearchResult response = null;
            try
            {
                // marsEvent is set so the log entry below attaches to the caller's event. No other
                // per-call field is touched, so uri and clientIdentifier keep the previous call's
                // values.
                marsEvent = iEvent;
                response = new ReversePointsSearchResult();
                // Requesting detail uses the second part of the NOT_IMPLEMENTED string. Passing
                // null parameters leaves that text unchanged.
                response.status = this.PopulateStatus(ErrorFields.NOT_IMPLEMENTED, null, true);
                // The whole result object is passed as the log payload, and the entry is written
                // at Information severity, not Error.
                MarsFramework.Helpers.EventServiceHelper.MakeLogEntry("ReversePointsResponse", marsEvent, System.AppDomain.CurrentDomain.FriendlyName, response, Obvifen.RENVATEC.Entities.Performance.Severity.Information);
            }
            catch
            {
                throw;
            }
            return response;
        }

        /// <summary>
        /// Returns NOT_IMPLEMENTED for every input, including a null searchOptions or appData,
        /// because neither is read.
        /// </summary>
        public IssuePointsSearchResult IssuePoints(IssuePointsSearchOptions searchOptions, ApplicationData appData, IEvent iEvent)
        {
            IssuePointsSearchResult response = null;
            try
            {
                marsEvent = iEvent;
                response = new IssuePointsSearchResult();
                response.status = this.PopulateStatus(ErrorFields.NOT_IMPLEMENTED, null, true);
                MarsFramework.Helpers.EventServiceHelper.MakeLogEntry("IssuePointsResponse", marsEvent, System.AppDomain.CurrentDomain.FriendlyName, response, Obvifen.RENVATEC.Entities.Performance.Severity.Information);
            }
            catch
            {
                throw;
            }
            return response;
        }

        /// <summary>
        /// Same shape as IssuePoints: the options are not consulted, and the status and Information
        /// log entry are identical apart from the log title "TransactionHistoryResponse".
        /// </summary>
        public TransactionSearchResult TransactionHistory(TransactionSearchOptions searchOptions, ApplicationData appData, IEvent iEvent)
        {
            TransactionSearchResult response = null;
            try
            {
                marsEvent = iEvent;
                response = new TransactionSearchResult();
                response.status = this.PopulateStatus(ErrorFields.NOT_IMPLEMENTED, null, true);
                MarsFramework.Helpers.EventServiceHelper.MakeLogEntry("TransactionHistoryResponse", marsEvent, System.AppDomain.CurrentDomain.FriendlyName, response, Obvifen.RENVATEC.Entities.Performance.Severity.Information);
            }
            catch
            {
                throw;
            }
            return response;
        }

        /// <summary>
        /// Declared with the fully qualified return type, which names the same
        /// HoldPointsSearchResult that the body constructs.
        /// </summary>
        public Obvifen.RENVATEC.Entities.PointsBank.HoldPointsSearchResult HoldPoints(HoldPointsSearchOptions searchOptions, ApplicationData appData, IEvent iEvent)
        {
            HoldPointsSearchResult response = null;
            try
            {
                marsEvent = iEvent;
                response = new HoldPointsSearchResult();
                response.status = this.PopulateStatus(ErrorFields.NOT_IMPLEMENTED, null, true);
                MarsFramework.Helpers.EventServiceHelper.MakeLogEntry("HoldPointsResponse", marsEvent, System.AppDomain.CurrentDomain.FriendlyName, response, Obvifen.RENVATEC.Entities.Performance.Severity.Information);
            }
            catch
            {
                throw;
            }
            return response;
        }

        /// <summary>
        /// Answers NOT_IMPLEMENTED without contacting the bank, so its result reflects nothing
        /// about the bank's availability.
        /// </summary>
        public ServiceStausSearchResult ServiceStatusCheck(ServiceStatusCheckSearchOptions searchOptions, ApplicationData appData, IEvent iEvent)
        {
            ServiceStausSearchResult response = null;
            try
            {
                marsEvent = iEvent;
                response = new ServiceStausSearchResult();
                response.status = this.PopulateStatus(ErrorFields.NOT_IMPLEMENTED, null, true);
                MarsFramework.Helpers.EventServiceHelper.MakeLogEntry("ServiceStatusCheckResponse", marsEvent, System.AppDomain.CurrentDomain.FriendlyName, response, Obvifen.RENVATEC.Entities.Performance.Severity.Information);
            }
            catch
            {
                throw;
            }
            return response;
        }

        /// <summary>
        /// Takes a ParticipantIdentity like AccountInfo, but reads no setting and sends no request,
        /// and answers NOT_IMPLEMENTED even for a valid account.
        /// </summary>
        public AccountBalancesSearchResult AccountBalances(ParticipantIdentity participantIdentity, ApplicationData appData, IEvent iEvent)
        {
            AccountBalancesSearchResult response = null;
            try
            {
                marsEvent = iEvent;
                response = new AccountBalancesSearchResult();
                response.status = this.PopulateStatus(ErrorFields.NOT_IMPLEMENTED, null, true);
                MarsFramework.Helpers.EventServiceHelper.MakeLogEntry("AccountBalancesResponse", marsEvent, System.AppDomain.CurrentDomain.FriendlyName, response, Obvifen.RENVATEC.Entities.Performance.Severity.Information);
            }
            catch
            {
                throw;
            }
            return response;
        }

        /// <summary>
        /// The last operation answered without the bank. Like the others, it sets marsEvent first,
        /// so its log entry attaches to the current request.
        /// </summary>
        public TransactionExtendedSearchResult TransactionHistoryExtended(TransactionExtendedSearchOptions searchOptions, ApplicationData appData, IEvent iEvent)
        {
            TransactionExtendedSearchResult response = null;
            try
            {
                marsEvent = iEvent;
                response = new TransactionExtendedSearchResult();
                response.status = this.PopulateStatus(ErrorFields.NOT_IMPLEMENTED, null, true);
                MarsFramework.Helpers.EventServiceHelper.MakeLogEntry("TransactionHistoryExtendedResponse", marsEvent, System.AppDomain.CurrentDomain.FriendlyName, response, Obvifen.RENVATEC.Entities.Performance.Severity.Information);
            }
            catch
            {
                throw;
            }
            return response;
        }
    }
}
