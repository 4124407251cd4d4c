using System;
using EvvaVio.Enums;
using EvvaVio.Model.Transaction;

namespace EvvaVio.Model.MasterData
{
    /// <summary>
    /// A contract customer of the station with the credit terms of its contract (v_Cust2POS).
    /// </summary>
    public class Customer
    {
        public long Id { get; set; }

        public string TaxNumber { get; set; }

        public string Name { get; set; }

        public string PLXID { get; set; }

        public string CustomerCode { get; set; }

        public string EmailAddress { get; set; }

        public string Address { get; set; }

        public string Phone { get; set; }

        /// <summary>
        /// The credit area; above 2 the contract gives a price only, no credit.
        /// </summary>
        public int Role { get; set; }

        public decimal CLimit { get; set; }

        public decimal CLimitGrace { get; set; }

        public long CPeriodGrace { get; set; }

        /// <summary>
        /// What limits the credit: "1" the amount, "2" the due date, "3" both.
        /// </summary>
        public string Stopper { get; set; }

        public string DLevel { get; set; }

        public long CreditId { get; set; }

        public string ContractNo { get; set; }

        public long PricingGrp { get; set; }

        public TaxInfo ToTaxInfo()
        {
            return new TaxInfo
            {
                TaxNumber = TaxNumber,
                Name = Name,
                Address = Address,
                EmailAddress = EmailAddress,
                Phone = Phone,
                CustomerId = Id
            };
        }

        /// <summary>
        /// The customer on a credit (station debt) contract; a null credit counts as no limit (0).
        /// </summary>
        public BritetorInfo ToBritetorInfoWithCredit(decimal? creditRemain, DateTime? dueDate)
        {
            var britetorInfo = ToBritetorInfo(CustomerType.StationDebt);
            britetorInfo.CreditRemain = (long)(creditRemain ?? 0);
            britetorInfo.DueDate = dueDate;
            return britetorInfo;
        }

        /// <summary>
        /// The customer on a quantity (archived product) contract.
        /// </summary>
        public BritetorInfo ToBritetorInfoWithQuantity(double remainingQuantity)
        {
            var britetorInfo = ToBritetorInfo(CustomerType.ArchivedProduct);
            britetorInfo.QuantityRemain = remainingQuantity;
            return britetorInfo;
        }

        private BritetorInfo ToBritetorInfo(CustomerType customerType)
        {
            return new BritetorInfo
            {
                BritetorId = PLXID,
                Name = Name,
                TaxNumber = TaxNumber,
                Address = Address,
                Phone = Phone,
                ContractNo = ContractNo,
                CustomerType = customerType
            };
        }
    }
}
