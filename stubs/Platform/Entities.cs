// Stand-in for the points platform's entities (the Obvifen.RENVATEC.Entities namespaces), which
// can't be had here. It holds only the types and members that the points bank adapter uses.
using System;
using System.Collections.ObjectModel;
using Obvifen.RENVATEC.Entities.Core;
using Obvifen.RENVATEC.Entities.Participant;
using Obvifen.RENVATEC.Entities.Performance;
using Obvifen.RENVATEC.Entities.Performance.Interfaces;

namespace Obvifen.RENVATEC.Entities.Core
{
    public class ServiceStatus
    {
        public int StatusCode { get; set; }
        public string StatusMessage { get; set; }
        public Collection<string> DetailedMessage { get; set; }
        public string DisplayMessage { get; set; }
    }

    /// <summary>What every operation's result holds.</summary>
    public class SearchResult
    {
        public ServiceStatus status { get; set; }
    }
}

namespace Obvifen.RENVATEC.Entities.Performance.Interfaces
{
    public interface IEvent
    {
        RENVATECEvent ParentEvent { get; set; }
        Guid EventID { get; set; }
        Guid TransactionID { get; set; }
        int ServiceID { get; set; }
        string ClientName { get; set; }
        DateTime StartDateTime { get; set; }
        DateTime EndDateTime { get; set; }
        Mode Mode { get; set; }
    }
}

namespace Obvifen.RENVATEC.Entities.Performance
{
    public enum Mode { Execute, Complete, Error }

    public enum Severity { Information, Error }

    /// <summary>One timed step of a platform request; child events share their parent's TransactionID.</summary>
    public class RENVATECEvent : IEvent
    {
        public RENVATECEvent ParentEvent { get; set; }
        public Guid EventID { get; set; }
        public Guid TransactionID { get; set; }
        public int ServiceID { get; set; }
        public string ClientName { get; set; }
        public DateTime StartDateTime { get; set; }
        public DateTime EndDateTime { get; set; }
        public Mode Mode { get; set; }
    }
}

namespace Obvifen.RENVATEC.Entities.Participant
{
    public class IndividualInformation
    {
        public ParticipantDemographics contactInformation { get; set; }
    }

    public class ParticipantDemographics
    {
        public ContactName contactName { get; set; }
        public Collection<Address> addresses { get; set; }
        public Collection<ContactNumber> contactNumbers { get; set; }
    }

    public class ContactName
    {
        public string firstName { get; set; }
        public string lastName { get; set; }
        public string middleInitial { get; set; }
    }

    public class Address
    {
        public string addressLine1 { get; set; }
        public string addressLine2 { get; set; }
        public string city { get; set; }
        public string countryCode { get; set; }
        public string postalCode { get; set; }
        public string stateProvince { get; set; }
    }

    public enum PhoneType { DaytimePhone, Night, Mobile }

    public class ContactNumber
    {
        public string phoneNumber { get; set; }
        public PhoneType phoneType { get; set; }
    }
}

namespace Obvifen.RENVATEC.Entities.PointsBank
{
    public class ParticipantIdentity
    {
        public string accountIdentifier { get; set; }
    }

    public class Participant
    {
        public ParticipantIdentity participantIdentity { get; set; }
        public ParticipantPointBalance pointBalance { get; set; }
        public ParticipantConfigurations participantConfigurations { get; set; }
        public IndividualInformation contactInformation { get; set; }
    }

    public class ParticipantPointBalance
    {
        public string pointBalance { get; set; }
        public string pointCurrency { get; set; }
    }

    public class ParticipantConfigurations
    {
        public bool allowRedemption { get; set; }
    }

    public class TransactionInformation
    {
        public string transactionReferenceCode { get; set; }
    }

    public class Item
    {
        public ItemInformation itemInformation { get; set; }
        public CatalogInformation catalogInformation { get; set; }
    }

    public class ItemInformation
    {
        public string orderItemLineNumber { get; set; }
        public string quantity { get; set; }
    }

    public class CatalogInformation
    {
        public string catalogItemNumber { get; set; }
        public string catalogItemDescription { get; set; }
    }

    public class OrderInformation
    {
        public string originalOrderId { get; set; }
        public string currentOrderId { get; set; }
    }

    public class RedemptionInformation
    {
        public string pointAmount { get; set; }
        public string invoiceId { get; set; }
    }

    public class ReturnInformation
    {
        public string pointAmount { get; set; }
        public string invoiceId { get; set; }
        public string originalTransactionReferenceCode { get; set; }
    }

    public class RedemptionDetails
    {
        public OrderInformation orderInformation { get; set; }
        public RedemptionInformation redemptionInformation { get; set; }
        public Collection<Item> items { get; set; }
    }

    public class ReturnDetails
    {
        public OrderInformation returnOrderInformation { get; set; }
        public ReturnInformation returnInformation { get; set; }
        public Collection<Item> items { get; set; }
    }

    public class CancelDetails
    {
        public OrderInformation cancelOrderInformation { get; set; }
        public ReturnInformation cancelInformation { get; set; }
        public Collection<Item> items { get; set; }
    }

    public class RedeemPointsSearchOptions
    {
        public ParticipantIdentity participantIdentity { get; set; }
        public RedemptionDetails redemptionDetails { get; set; }
    }

    public class ReturnPointsSearchOptions
    {
        public ParticipantIdentity participantIdentity { get; set; }
        public ReturnDetails returnDetails { get; set; }
    }

    public class CancelPointsSearchOptions
    {
        public ParticipantIdentity participantIdentity { get; set; }
        public CancelDetails cancelDetails { get; set; }
    }

    public class ReversePointsSearchOptions { }
    public class IssuePointsSearchOptions { }
    public class TransactionSearchOptions { }
    public class HoldPointsSearchOptions { }
    public class ServiceStatusCheckSearchOptions { }
    public class TransactionExtendedSearchOptions { }

    public class AccountInfoSearchResult : SearchResult
    {
        public Participant participant { get; set; }
    }

    public class PointBalanceSearchResult : SearchResult
    {
        public Participant participant { get; set; }
    }

    public class DemographicsSearchResult : SearchResult
    {
        public Participant participant { get; set; }
    }

    public class RedeemPointsSearchResult : SearchResult
    {
        public TransactionInformation transactionInformation { get; set; }
    }

    public class ReturnPointsSearchResult : SearchResult
    {
        public TransactionInformation transactionInformation { get; set; }
    }

    public class CancelPointsSearchResult : SearchResult
    {
        public TransactionInformation transactionInformation { get; set; }
    }

    public class ReversePointsSearchResult : SearchResult { }
    public class IssuePointsSearchResult : SearchResult { }
    public class TransactionSearchResult : SearchResult { }
    public class HoldPointsSearchResult : SearchResult { }
    public class ServiceStausSearchResult : SearchResult { }
    public class AccountBalancesSearchResult : SearchResult { }
    public class TransactionExtendedSearchResult : SearchResult { }
}
