using System;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading.Tasks;
using MarsFramework.Exceptions;
using Obvifen.RENVATEC.Entities.Core;
using Obvifen.RENVATEC.Entities.Participant;
using Obvifen.RENVATEC.Entities.PointsBank;
using Xunit;

namespace Fusion.Tests
{
    /// <summary>
    /// The Fusion bank replacement on 127.0.0.1:58080, a listener of the tests' own on 58081 that
    /// answers Reply and keeps the last body, and one on 58083 that never answers.
    /// </summary>
    public sealed class Listeners : IDisposable
    {
        private readonly FusionBankServer bank = new FusionBankServer(58080, FusionBankServer.DefaultAccountsFile, "X-Fusion-Key=fusion-header-secret");
        private readonly HttpListener own = new HttpListener();
        private readonly TcpListener silent = new TcpListener(IPAddress.Loopback, 58083);
        public string Reply, LastBody;

        public Listeners()
        {
            bank.Start();
            silent.Start();
            own.Prefixes.Add("http://127.0.0.1:58081/");
            own.Start();
            Task.Run(() =>
            {
                while (own.IsListening)
                {
                    var context = own.GetContext();
                    LastBody = new StreamReader(context.Request.InputStream).ReadToEnd();
                    byte[] bytes = Encoding.UTF8.GetBytes(Reply);
                    context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                    context.Response.Close();
                }
            });
        }

        public void Dispose()
        {
            bank.Dispose();
            own.Close();
            silent.Stop();
        }
    }

    public class PointsBankTests : IClassFixture<Listeners>
    {
        private readonly Listeners listeners;

        public PointsBankTests(Listeners listeners)
        {
            this.listeners = listeners;
        }

        static T Call<T>(string operation, string client, object request) => (T)PointsBankHost.Call(operation, client, request);

        static ParticipantIdentity Id(string account) => new ParticipantIdentity { accountIdentifier = account };

        static AccountInfoSearchResult AccountInfo(string client, string account) => Call<AccountInfoSearchResult>("AccountInfo", client, Id(account));

        static long Balance(string account) => long.Parse(Call<PointBalanceSearchResult>("PointBalance", "Bank", Id(account)).participant.pointBalance.pointBalance);

        static RedeemPointsSearchResult Redeem(string client, string account, string order, string points, params Item[] items) =>
            Call<RedeemPointsSearchResult>("RedeemPoints", client, new RedeemPointsSearchOptions
            {
                participantIdentity = Id(account),
                redemptionDetails = new RedemptionDetails
                {
                    orderInformation = new OrderInformation { currentOrderId = order },
                    redemptionInformation = new RedemptionInformation { pointAmount = points, invoiceId = "INV-" + order },
                    items = new Collection<Item>(items),
                },
            });

        static ReturnInformation Returned(string points, string transaction) =>
            new ReturnInformation { pointAmount = points, invoiceId = "RET-1", originalTransactionReferenceCode = transaction };

        static ReturnPointsSearchResult Return(string account, string order, ReturnInformation returned) =>
            Call<ReturnPointsSearchResult>("ReturnPoints", "Bank", new ReturnPointsSearchOptions
            {
                participantIdentity = Id(account),
                returnDetails = new ReturnDetails { returnOrderInformation = new OrderInformation { originalOrderId = "1", currentOrderId = order }, returnInformation = returned },
            });

        static void AssertStatus(string errorField, ServiceStatus status, string bankMessage = null)
        {
            Assert.Equal(errorField.Split('|')[0], status.StatusCode.ToString());
            Assert.Equal(errorField.Split('|')[2], status.StatusMessage);
            if (bankMessage != null)
                Assert.Equal(new[] { bankMessage }, status.DetailedMessage);
        }

        [Fact]
        public void AccountInfo_GivesBalanceDollarValueNameAddressAndThreePhones()
        {
            var result = AccountInfo("Bank", "1002");

            AssertStatus(ErrorFields.SUCCESS, result.status);
            Assert.Equal("1002", result.participant.participantIdentity.accountIdentifier);
            Assert.Equal("300", result.participant.pointBalance.pointBalance);
            Assert.Equal("0.02", result.participant.pointBalance.pointCurrency);
            Assert.False(result.participant.participantConfigurations.allowRedemption);
            var contact = result.participant.contactInformation.contactInformation;
            Assert.Equal("Alan M Turing", contact.contactName.firstName + " " + contact.contactName.middleInitial + " " + contact.contactName.lastName);
            Assert.Equal("1 Bletchley Lane|Milton Keynes|BKM|MK3 6EB|GB", string.Join("|", contact.addresses.Select(a => a.addressLine1 + a.addressLine2 + "|" + a.city + "|" + a.stateProvince + "|" + a.postalCode + "|" + a.countryCode)));
            Assert.Equal(new[] { "DaytimePhone +44 1908 100200", "Night +44 1908 100300", "Mobile +44 7700 100202" },
                contact.contactNumbers.Select(n => n.phoneType + " " + n.phoneNumber));

            listeners.Reply = "{\"Participant\":{\"FirstName\":\"Grace\",\"City\":\"Arlington\"}}";
            result = AccountInfo("Codes", "1003");
            AssertStatus(ErrorFields.SUCCESS, result.status);
            Assert.Null(result.participant.pointBalance);
            Assert.Equal("Grace Arlington", result.participant.contactInformation.contactInformation.contactName.firstName + " " + result.participant.contactInformation.contactInformation.addresses.Single().city);
        }

        [Fact]
        public void PointBalance_GivesTheAccountOnly()
        {
            var result = Call<PointBalanceSearchResult>("PointBalance", "Bank", Id("1002"));

            AssertStatus(ErrorFields.SUCCESS, result.status);
            Assert.Equal("300", result.participant.pointBalance.pointBalance);
            Assert.Null(result.participant.contactInformation);
        }

        [Fact]
        public void Demographics_GivesTheParticipantUnderTheBanksAccountNumber()
        {
            var result = Call<DemographicsSearchResult>("Demographics", "Bank", Id("001001"));

            AssertStatus(ErrorFields.SUCCESS, result.status);
            Assert.Equal("1001", result.participant.participantIdentity.accountIdentifier);
            Assert.Null(result.participant.pointBalance);
            var contact = result.participant.contactInformation.contactInformation;
            Assert.Equal("Ada B Lovelace", contact.contactName.firstName + " " + contact.contactName.middleInitial + " " + contact.contactName.lastName);
            Assert.Equal("London", contact.addresses.Single().city);
            Assert.Equal("+44 7700 100101", contact.contactNumbers.Single(n => n.phoneType == PhoneType.Mobile).phoneNumber);
        }

        [Fact]
        public void RedeemPoints_TakesThePoints_AndGivesTheBanksTransaction()
        {
            long before = Balance("1001");
            var result = Redeem("Bank", "1001", "11", "120");

            AssertStatus(ErrorFields.SUCCESS, result.status);
            Assert.Equal(before - 120, Balance("1001"));
            Assert.True(long.Parse(result.transactionInformation.transactionReferenceCode) > 0);
        }

        [Fact]
        public void ReturnPoints_GivesTheRedeemedPointsBack()
        {
            long before = Balance("1001");
            string redeemed = Redeem("Bank", "1001", "12", "70").transactionInformation.transactionReferenceCode;

            var result = Return("1001", "13", Returned("70", redeemed));

            AssertStatus(ErrorFields.SUCCESS, result.status);
            Assert.NotEqual(redeemed, result.transactionInformation.transactionReferenceCode);
            Assert.Equal(before, Balance("1001"));
        }

        [Fact]
        public void CancelPoints_GivesTheRedeemedPointsBack()
        {
            long before = Balance("1001");
            string redeemed = Redeem("Bank", "1001", "14", "30").transactionInformation.transactionReferenceCode;

            var result = Call<CancelPointsSearchResult>("CancelPoints", "Bank", new CancelPointsSearchOptions
            {
                participantIdentity = Id("1001"),
                cancelDetails = new CancelDetails { cancelOrderInformation = new OrderInformation { originalOrderId = "14", currentOrderId = "15" }, cancelInformation = Returned("30", redeemed) },
            });

            AssertStatus(ErrorFields.SUCCESS, result.status);
            Assert.Equal(before, Balance("1001"));
        }

        [Fact]
        public void UnsupportedOperations_AnswerNotImplemented_WithoutCallingTheBank()
        {
            foreach (string operation in new[] { "ReversePoints", "IssuePoints", "TransactionHistory", "HoldPoints", "ServiceStatusCheck", "AccountBalances", "TransactionHistoryExtended" })
            {
                object request = Activator.CreateInstance(PointsBankHost.RequestTypes[operation]);
                AssertStatus(ErrorFields.NOT_IMPLEMENTED, Call<SearchResult>(operation, "Down", request).status);
            }
        }

        [Fact]
        public void UnknownClient_IsABankIdentifierError_AndABlankAccountAParticipantError()
        {
            AssertStatus(ErrorFields.BANK_IDENTIFIER_ERROR, AccountInfo("Nobody", "1001").status);
            AssertStatus(ErrorFields.PARTICIPANT_ERROR, AccountInfo("Bank", " ").status);
        }

        [Fact]
        public void BankRefusals_MapToTheirStatuses_WithTheBanksMessage()
        {
            AssertStatus(ErrorFields.PARTICIPANT_ERROR, AccountInfo("Bank", "999").status, "Account 999 not found");
            AssertStatus(ErrorFields.PAYMENT_POINTS_ERROR, Redeem("Bank", "1002", "16", "10").status, "Account 1002 may not redeem points");
            AssertStatus(ErrorFields.INVALID_TRANSACTIONID, Return("1001", "17", Returned("10", "42")).status, "Transaction 42 is no redemption of account 1001");
            AssertStatus(ErrorFields.INVALID_ORDER_NUMBER, Redeem("Bank", "1001", "0", "10").status, "Order number 0 is not valid");

            listeners.Reply = "{\"Error\":true,\"ErrorCode\":4,\"ErrorMessage\":\"served by the standby\"}";
            AssertStatus(ErrorFields.FAILOVER_SUCCESS, AccountInfo("Codes", "1001").status, "served by the standby");
            listeners.Reply = "{\"Error\":true,\"ErrorCode\":5,\"ErrorMessage\":\"closed for audit\"}";
            AssertStatus(ErrorFields.UNKNOWN_ERROR, AccountInfo("Codes", "1001").status, "closed for audit");
        }

        [Fact]
        public void RedeemPoints_SendsTheOrderItemsInTheBody()
        {
            listeners.Reply = "{\"TransactionNumber\":\"77\"}";
            var item = new Item
            {
                itemInformation = new ItemInformation { orderItemLineNumber = "2", quantity = "3" },
                catalogInformation = new CatalogInformation { catalogItemNumber = "MUG-01", catalogItemDescription = "Mug" },
            };

            Assert.Equal("77", Redeem("Codes", "1001", "18", "5", item).transactionInformation.transactionReferenceCode);
            Assert.Equal("{\"OrderNumber\":18,\"PointRedemptionAmount\":5,\"InvoiceNumber\":\"INV-18\",\"OrderItems\":[{\"OrderLineNumber\":2,\"Quantity\":3,\"CatalogItemNumber\":\"MUG-01\",\"CatalogItemDescription\":\"Mug\"}]}",
                listeners.LastBody);
        }

        [Fact]
        public void NonNumericAccount_IsAProcessFailure()
        {
            var status = AccountInfo("Bank", "10O1").status;

            AssertStatus(ErrorFields.PROCESS_FAILURE, status, "Fusion failed with error 101: ProcessingError");
        }

        [Fact]
        public void TransportFailures_AreSubsystemExceptions_OrATimeout()
        {
            AssertStatus(ErrorFields.SUBSYTEM_EXCEPTION, AccountInfo("Down", "1001").status);
            AssertStatus(ErrorFields.TIMEOUT, AccountInfo("Slow", "1001").status);
        }

        [Fact]
        public void Header_ReachesTheBankDecrypted_AndWithoutItTheBankRefuses()
        {
            AssertStatus(ErrorFields.SUCCESS, AccountInfo("Bank", "1001").status);
            AssertStatus(ErrorFields.SUBSYTEM_EXCEPTION, AccountInfo("NoHeader", "1001").status);
        }

        [Fact]
        public void ProviderEvent_IsLoggedUnderTheCall_AndClosedCompleteOrError()
        {
            var log = new StringWriter();
            TextWriter error = Console.Error;
            Console.SetError(log);
            try
            {
                AccountInfo("Bank", "1001");
                AccountInfo("Down", "1001");
            }
            finally
            {
                Console.SetError(error);
            }

            string[] lines = log.ToString().Split('\n');
            Assert.Contains(lines, l => l.StartsWith("[log] Sending AccountInfoRequest to Fusion: Bank") && l.Contains("http://127.0.0.1:58080/accounts/1001"));
            Assert.Contains(lines, l => l.StartsWith("[event] service 1 ") && l.Contains("| Bank | Complete"));
            Assert.Contains(lines, l => l.StartsWith("[event] service 1 ") && l.Contains("| Down | Error"));
        }
    }
}
