using System;
using Fusion;
using MarsFramework;
using MarsFramework.Entities;
using MarsFramework.Exceptions;
using MarsFramework.Interfaces;
using Obvifen.RENVATEC.Entities.Core;
using Obvifen.RENVATEC.Entities.Performance;
using Obvifen.RENVATEC.Entities.PointsBank;
using Xunit;

namespace Fusion.Tests
{
    public class PointsBankTests
    {
        static int Code(string errorField) => int.Parse(errorField.Split('|')[0]);

        static ImplementationDataObject Data(string client, object methodData) => new ImplementationDataObject
        {
            MethodData = methodData,
            appData = new ApplicationData { ClientIdentifier = client },
            iEvent = new RENVATECEvent { EventID = Guid.NewGuid(), TransactionID = Guid.NewGuid(), ClientName = client },
        };

        [Fact]
        public void P7_UnsupportedOperations_AnswerNotImplemented_WithoutCallingTheBank()
        {
            IPointsBankImpl bank = new FusionPointBankService();
            var data = Data("Down", new ReversePointsSearchOptions());
            foreach (var status in new[] { bank.ReversePoints(data).status, bank.IssuePoints(data).status, bank.TransactionHistory(data).status,
                bank.HoldPoints(data).status, bank.ServiceStatusCheck(data).status, bank.AccountBalances(data).status, bank.TransactionHistoryExtended(data).status })
            {
                Assert.Equal(Code(ErrorFields.NOT_IMPLEMENTED), status.StatusCode);
                Assert.Equal("Not implemented", status.StatusMessage);
            }
        }
    }
}
