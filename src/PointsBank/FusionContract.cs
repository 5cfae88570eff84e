namespace Fusion
{
    // The Fusion points bank's JSON contract: requests are written with Json.NET and responses
    // read with JavaScriptSerializer, so the property names are the bank's own.

    public class Account
    {
        public long AccountNumber { get; set; }
        public long PointBalance { get; set; }
        public decimal PointDollarValue { get; set; }
        public bool AllowRedeem { get; set; }
    }

    /// <summary>The participant's name, address and phones as the bank keeps them.</summary>
    public class Participant
    {
        public long AccountNumber { get; set; }
        public string FirstName { get; set; }
        public string MiddleInitial { get; set; }
        public string LastName { get; set; }
        public string AddressLine1 { get; set; }
        public string AddressLine2 { get; set; }
        public string City { get; set; }
        public string StateProvince { get; set; }
        public string PostalCode { get; set; }
        public string CountryCode { get; set; }
        public string DayPhoneNumber { get; set; }
        public string NightPhoneNumber { get; set; }
        public string MobilePhoneNumber { get; set; }
    }

    /// <summary>What every bank response holds: Error is true with an ErrorCode and ErrorMessage when the bank refused.</summary>
    public class FusionResponse
    {
        public bool Error { get; set; }
        public int ErrorCode { get; set; }
        public string ErrorMessage { get; set; }
    }

    public class AccountInfoResponse : FusionResponse
    {
        public Account Account { get; set; }
        public Participant Participant { get; set; }
    }

    public class PointBalanceResponse : FusionResponse
    {
        public Account Account { get; set; }
    }

    public class ParticipantInfoResponse : FusionResponse
    {
        public Participant Participant { get; set; }
    }

    public class OrderItem
    {
        public int OrderLineNumber { get; set; }
        public int Quantity { get; set; }
        public string CatalogItemNumber { get; set; }
        public string CatalogItemDescription { get; set; }
    }

    public class RedeemPointsRequest
    {
        public int OrderNumber { get; set; }
        public int PointRedemptionAmount { get; set; }
        public string InvoiceNumber { get; set; }
        public OrderItem[] OrderItems { get; set; }
    }

    public class RedeemPointsResponse : FusionResponse
    {
        public string TransactionNumber { get; set; }
    }

    public class ReturnPointsRequest
    {
        public int OriginalOrderNumber { get; set; }
        public int OrderNumber { get; set; }
        public int PointReturnAmount { get; set; }
        public string InvoiceNumber { get; set; }
        public long OriginalTransactionNumber { get; set; }
        public OrderItem[] OrderItems { get; set; }
    }

    public class ReturnPointsResponse : FusionResponse
    {
        public string TransactionNumber { get; set; }
    }
}
