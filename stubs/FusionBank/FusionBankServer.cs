// A small working replacement of the Fusion points bank's HTTP server, which can't be had here.
// It serves the URLs that the points bank adapter builds, over accounts read from a data file and
// kept in memory as points move:
//   GET  accounts/{n}            account and participant
//   GET  accounts/{n}/balance    account
//   GET  participants/{n}        participant
//   POST orders/{n}/redeem       RedeemPointsRequest -> TransactionNumber
//   POST orders/{n}/return       ReturnPointsRequest (returns and cancels) -> TransactionNumber
// Its refusals are in the bank's own terms: Error true with ErrorCode 1 (unknown account),
// 2 (redemption not allowed, or too few points), 3 (unknown original transaction) or 6 (order
// number not above 0), and an ErrorMessage.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using Newtonsoft.Json;

namespace Fusion
{
    public sealed class FusionBankServer : IDisposable
    {
        private readonly HttpListener listener = new HttpListener();
        private readonly Dictionary<long, AccountInfoResponse> accounts;
        /// <summary>The account of each redemption, by its transaction number.</summary>
        private readonly Dictionary<long, long> redemptions = new Dictionary<long, long>();
        private readonly string headerName, headerValue;
        private long lastTransaction = 700000;

        /// <param name="header">"Name=Value": requests without that header get 401.</param>
        public FusionBankServer(int port, string accountsFile, string header = null)
        {
            accounts = JsonConvert.DeserializeObject<List<AccountInfoResponse>>(File.ReadAllText(accountsFile))
                .ToDictionary(a => a.Account.AccountNumber);
            foreach (var a in accounts.Values)
            {
                a.Participant.AccountNumber = a.Account.AccountNumber;
            }
            if (header != null)
            {
                headerName = header.Substring(0, header.IndexOf('='));
                headerValue = header.Substring(header.IndexOf('=') + 1);
            }
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
        }

        /// <summary>accounts.json beside the program.</summary>
        public static string DefaultAccountsFile => Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "accounts.json");

        public void Start()
        {
            listener.Start();
            Task.Run(async () =>
            {
                while (listener.IsListening)
                {
                    HttpListenerContext context;
                    try { context = await listener.GetContextAsync(); }
                    catch (Exception) { return; }
                    Serve(context);
                }
            });
        }

        public void Dispose()
        {
            listener.Close();
        }

        private void Serve(HttpListenerContext context)
        {
            var request = context.Request;
            var response = context.Response;
            string[] path = request.Url.AbsolutePath.Trim('/').Split('/');
            string body = new StreamReader(request.InputStream).ReadToEnd();
            object answer = null;
            long number;
            if (headerName != null && request.Headers[headerName] != headerValue)
            {
                response.StatusCode = 401;
            }
            else if (path.Length < 2 || !long.TryParse(path[1], out number))
            {
                response.StatusCode = 404;
            }
            else
            {
                lock (accounts)
                {
                    answer = Answer(request.HttpMethod + " " + path[0] + (path.Length > 2 ? "/" + path[2] : ""), number, body);
                }
                response.StatusCode = answer == null ? 404 : 200;
            }
            if (answer != null)
            {
                byte[] bytes = System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(answer));
                response.ContentType = "application/json";
                response.OutputStream.Write(bytes, 0, bytes.Length);
            }
            response.Close();
        }

        private object Answer(string route, long number, string body)
        {
            AccountInfoResponse found;
            if (!accounts.TryGetValue(number, out found))
            {
                return route.StartsWith("GET ") || route.StartsWith("POST orders/") ? Refusal(1, "Account " + number + " not found") : null;
            }
            Account account = found.Account;
            switch (route)
            {
                case "GET accounts":
                    return new AccountInfoResponse { Account = account, Participant = found.Participant };
                case "GET accounts/balance":
                    return new PointBalanceResponse { Account = account };
                case "GET participants":
                    return new ParticipantInfoResponse { Participant = found.Participant };
                case "POST orders/redeem":
                    var redeem = JsonConvert.DeserializeObject<RedeemPointsRequest>(body);
                    if (redeem.OrderNumber <= 0)
                        return Refusal(6, "Order number " + redeem.OrderNumber + " is not valid");
                    if (!account.AllowRedeem)
                        return Refusal(2, "Account " + number + " may not redeem points");
                    if (account.PointBalance < redeem.PointRedemptionAmount)
                        return Refusal(2, "Account " + number + " has " + account.PointBalance + " points, too few for " + redeem.PointRedemptionAmount);
                    account.PointBalance -= redeem.PointRedemptionAmount;
                    redemptions[++lastTransaction] = number;
                    return new RedeemPointsResponse { TransactionNumber = lastTransaction.ToString() };
                case "POST orders/return":
                    var back = JsonConvert.DeserializeObject<ReturnPointsRequest>(body);
                    if (back.OrderNumber <= 0)
                        return Refusal(6, "Order number " + back.OrderNumber + " is not valid");
                    long redeemedBy;
                    if (!redemptions.TryGetValue(back.OriginalTransactionNumber, out redeemedBy) || redeemedBy != number)
                        return Refusal(3, "Transaction " + back.OriginalTransactionNumber + " is no redemption of account " + number);
                    account.PointBalance += back.PointReturnAmount;
                    return new ReturnPointsResponse { TransactionNumber = (++lastTransaction).ToString() };
            }
            return null;
        }

        private static FusionResponse Refusal(int code, string message)
        {
            return new FusionResponse { Error = true, ErrorCode = code, ErrorMessage = message };
        }
    }
}
