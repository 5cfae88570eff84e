// The start of the points bank adapter: does the platform's part and no more. It creates
// FusionPointBankService and calls one operation through IPointsBankImpl, as the platform does.
//   PointsBankHost.exe <Operation> <ClientIdentifier> [request.json]
using System;
using System.Collections.Generic;
using System.IO;
using MarsFramework;
using MarsFramework.Entities;
using MarsFramework.Interfaces;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Obvifen.RENVATEC.Entities.Performance;
using Obvifen.RENVATEC.Entities.PointsBank;

namespace Fusion
{
    public static class PointsBankHost
    {
        /// <summary>The MethodData type of each operation of IPointsBankImpl.</summary>
        public static readonly Dictionary<string, Type> RequestTypes = new Dictionary<string, Type>
        {
            { "AccountInfo", typeof(ParticipantIdentity) },
            { "PointBalance", typeof(ParticipantIdentity) },
            { "Demographics", typeof(ParticipantIdentity) },
            { "AccountBalances", typeof(ParticipantIdentity) },
            { "RedeemPoints", typeof(RedeemPointsSearchOptions) },
            { "ReturnPoints", typeof(ReturnPointsSearchOptions) },
            { "CancelPoints", typeof(CancelPointsSearchOptions) },
            { "ReversePoints", typeof(ReversePointsSearchOptions) },
            { "IssuePoints", typeof(IssuePointsSearchOptions) },
            { "TransactionHistory", typeof(TransactionSearchOptions) },
            { "HoldPoints", typeof(HoldPointsSearchOptions) },
            { "ServiceStatusCheck", typeof(ServiceStatusCheckSearchOptions) },
            { "TransactionHistoryExtended", typeof(TransactionExtendedSearchOptions) },
        };

        public static int Main(string[] args)
        {
            if (args.Length < 2 || !RequestTypes.ContainsKey(args[0]))
            {
                Console.Error.WriteLine("Usage: PointsBankHost.exe <" + string.Join("|", RequestTypes.Keys) + "> <ClientIdentifier> [request.json]");
                return 2;
            }
            object request = JsonConvert.DeserializeObject(args.Length > 2 ? File.ReadAllText(args[2]) : "{}", RequestTypes[args[0]]);
            Console.WriteLine(JsonConvert.SerializeObject(Call(args[0], args[1], request), Formatting.Indented, new StringEnumConverter()));
            return 0;
        }

        /// <summary>Calls an operation of a new FusionPointBankService for the client, under a new platform request.</summary>
        public static object Call(string operation, string clientIdentifier, object methodData)
        {
            var data = new ImplementationDataObject
            {
                MethodData = methodData,
                appData = new ApplicationData { ClientIdentifier = clientIdentifier },
                iEvent = new RENVATECEvent { EventID = Guid.NewGuid(), TransactionID = Guid.NewGuid(), ClientName = clientIdentifier, StartDateTime = DateTime.Now },
            };
            using (var service = new FusionPointBankService())
            {
                IPointsBankImpl bank = service;
                return typeof(IPointsBankImpl).GetMethod(operation).Invoke(bank, new object[] { data });
            }
        }
    }
}
