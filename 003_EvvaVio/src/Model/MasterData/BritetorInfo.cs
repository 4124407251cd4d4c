using System;
using BusinessIntegrations;
using EvvaVio.Enums;
using EvvaVio.Model.Responses;
using EvvaVio.Model.Transaction;

namespace EvvaVio.Model.MasterData
{
    /// <summary>
    /// A loyalty (Britetor) customer: the Britetor ID service's reply, completed with the station's
    /// own contract data (price, contract, credit or quantity left, quota, app order).
    /// </summary>
    public class BritetorInfo
    {
        public string BritetorId { get; set; }

        /// <summary>
        /// The Britetor ID service's status; "1" when found.
        /// </summary>
        public string StatusCode { get; set; }

        public string Message { get; set; }

        public string Name { get; set; }

        public string OrgName { get; set; }

        public string Phone { get; set; }

        public string OrgPhone { get; set; }

        public string Cccd { get; set; }

        public string TaxNumber { get; set; }

        public string Address { get; set; }

        public string Level { get; set; }

        /// <summary>
        /// Starts with "0" when the account takes no points.
        /// </summary>
        public string BalanceStatus { get; set; }

        public CustomerType CustomerType { get; set; }

        public double Price { get; set; }

        public long PriceId { get; set; }

        public string ContractNo { get; set; }

        public long CreditRemain { get; set; }

        /// <summary>
        /// The date by which the contract's debt must be paid; null when the contract has none.
        /// </summary>
        public DateTime? DueDate { get; set; }

        /// <summary>
        /// The litres left on a quantity contract.
        /// </summary>
        public double QuantityRemain { get; set; }

        public CustQuota CustQuota { get; set; }

        public object DriverQuota { get; set; }

        public APP_BRITETOR.BritetorOrderFuel OrderFuel { get; set; }

        public TaxInfo ToTaxInfo()
        {
            return new TaxInfo
            {
                TaxNumber = TaxNumber,
                Name = Name,
                OrgName = OrgName,
                Address = Address,
                Phone = Phone,
                OrgPhone = OrgPhone
            };
        }
    }
}
