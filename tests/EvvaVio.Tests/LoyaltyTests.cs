/*
 * Seed starts the Server and points Container.Configuration and MD.SysParams at its loyalty, tax,
 * Portal, ESC and app endpoints. It stores a generated key pair and inserts customers 61 and 62
 * with their contracts, price, discounts and debt. A static flag keeps Seed to one run, which lets
 * InvoiceTests and PaymentTests call it too. The Loyalty, Esc, Portal and Tax registries are
 * filled in Seed or per test. Tests that open a quota transaction on pump 2 use their own client
 * and stop it in finally, leaving the pump free.
 */
using System.Collections.Generic;
using EvvaVio.Config;
using EvvaVio.Enums;
using EvvaVio.Model.MasterData;
using EvvaVio.Model.Storage;
using EvvaVio.Model.Transaction;
using EvvaVio.Utils;
using Newtonsoft.Json.Linq;
using ServicesStandIn;
using Xunit;

/// <summary>
/// Loyalty (GetBritetorInfo, SendLoyalty) and GetTaxCode's lookups outside the sales history, sent by
/// a registered POS client; the loyalty, Portal, ESC and tax services are the services stand-in's.
/// </summary>
[Collection("station")]
public class LoyaltyTests
{
    /// <summary>
    /// xUnit builds a new LoyaltyTests for every test, so this static flag is what keeps the
    /// inserts from running twice.
    /// </summary>
    private static bool seeded;
    private readonly Station station;

    public LoyaltyTests(Station station)
    {
        this.station = station;
        Seed(station);
    }

    /// <summary>The loyalty, Portal, ESC and tax services of the station, and its contract customers 61 and 62.</summary>
    public static void Seed(Station station)
    {
        if (seeded) return;
        seeded = true;
        var url = Server.Start();
        Server.Database = "Provider=SQLOLEDB;" + station.Zaltalio;
        // keys[0] becomes KTM_PORTAL_PUBLKEY and the app public key, and keys[1] the app private
        // key; both are stored in MD.RPTTEMPS through AyCompress.
        var keys = Pem.KeyPair();
        Container.Configuration["COMPANY_CODE"] = "C01";
        Container.Configuration["URL_BRITETOR_AUTHENTICATE"] = url + "/plxid/token";
        Container.Configuration["KTM_BRITETOR_ACCOUNT"] = new JObject { ["username"] = "s01", ["password"] = "pw" };
        Portal.Users["portal01"] = "pw";
        Esc.Users["esc01"] = "pw";
        // Every endpoint below is built on the one Server address, so all these services are
        // answered by the same Server.
        station.Execute(station.Zaltalio,
            "Insert into MD.SysParams (C, sysvalue) values ('KTM_BRITETOR_URL_GET_PLXID', '" + url + "/loyalty/id'), ('KTM_BRITETOR_URL_WRITELOG', '" + url + "/loyalty/writelog'), " +
            "('KTM_BRITETOR_URL_GET_PLXID_VIA_ZALTALIO', '" + url + "/tax/zaltalio'), ('STATION_GET_TAX_URL', '" + url + "/tax'), ('PORTAL_USR', 'portal01'), ('PORTAL_PWD', 'pw'), " +
            "('PORTAL_URL_AUTH', '" + url + "/portal/auth'), ('PORTAL_URL_CHECKQUOTA', '" + url + "/portal/quota/check'), ('KTM_PORTAL_PUBLKEY', '" + keys[0] + "'), " +
            "('ESC_AUTH_USR', 'esc01'), ('ESC_AUTH_PWD', 'pw'), ('ESC_URL_CUSTARCHECK', '" + url + "/esc/custarcheck'), ('BRITETOR_APP_SERVICE_URL_AUTH', '" + url + "/app/token'), " +
            "('BRITETOR_APP_USR', 'pos01'), ('BRITETOR_APP_PWD', 'pw'), ('BRITETOR_APP_CLIENT_ID', 'station'), ('BRITETOR_APP_GRANT_TYPE', 'password'), ('BRITETOR_APP_TIMEOUT', '5000'), " +
            "('BRITETOR_APP_URL_GET_ORDER_FUEL', '" + url + "/app/orders')",
            "Insert into MD.RPTTEMPS (C, TEMPFILE) values ('SyncBRITETORAppPublicKey', '" + BosBase.BUtils.AyCompress(keys[0]) + "'), ('SyncBRITETORAppPrivateKey', '" + BosBase.BUtils.AyCompress(keys[1]) + "')",
            // Two contracts of the station for product 6 (pump 2) at 21000 less their discount: customer 61's credit (role 2, limit 5,000,000 less its
            // 1,200,000 owed on account 131101 of transaction type 411, the station's) and customer 62's with the price only (role 5: its debt is the nation's).
            "Insert into v_Customer (I, PLXID, N, TaxCode, tel, Address, PricingGrp) values (61, '006100001', 'Công ty E', '0316100001', '0906100001', 'Đà Nẵng', 3), (62, '006200002', 'Công ty G', '0316200002', '0906200002', 'Huế', 3)",
            "Insert into v_Cust2POS (I, Cust, POS, Role, CreditI, DLevel, Stopper, CLimit, RiskCategory, DateFrom, DateTo) values " +
            "(6101, 61, 1, 2, 6111, 1, '1', 5000000, 1, " + (Station.Now - 2592000) + ", " + (Station.Now + 2592000) + "), (6201, 62, 1, 5, 6211, 1, '1', 0, 1, " + (Station.Now - 2592000) + ", " + (Station.Now + 2592000) + ")",
            "Insert into TPrice (I, T, D, srcID, dstID, waterID, srcClass, dstClass, waterClass, I7) values (6131, 'PC1', " + (Station.Now - 86400) + ", -1, -1, 6, '13110', '101015', '51111', 21000)",
            "Insert into v_CustContractDiscount (FK, P, Discount) values (6111, 6, 500), (6211, 6, 300)",
            "Insert into v_Pa (I, Grp1) values (6, 61)", "Insert into MD.PGrp1 (I, C, N, Parent) values (61, 'G61', 'Dầu', '1')",
            "Insert into GL2011 (D, Sub, Acct, DstID, Fin, CnoDr, CnoCr) values (" + (Station.Now - 3600) + ", 61, '131101', 1, 1, 1200000, 0)");
        // Member 006200002 matches customer 62, while 006300003 has no contract. Esc.CreditLimits
        // is keyed by contract, and Portal.Quotas by customer id and product code joined with '|'.
        Loyalty.Members["006200002"] = new LoyaltyMember { Name = "Công ty G" };
        Loyalty.Members["006300003"] = new LoyaltyMember { Name = "Trần Thị H", Phone = "0906300003" };
        Esc.CreditLimits["6201"] = 10000000;
        Portal.Quotas["006200002|0800002"] = new PortalQuota { QuotaId = 6221, Total = 500 };
    }

    /// <summary>
    /// Reads the response's Data as a BritetorInfo through a JSON round trip.
    /// </summary>
    private static BritetorInfo Info(EvvaVio.Model.Communicate.ResponseBase response) => JToken.FromObject(response.Data).ToObject<BritetorInfo>();

    [Fact]
    public void GetBritetorInfoFindsTheLoyaltyCustomerOfTheId()
    {
        // The id is sent without its leading zeros and comes back padded to nine digits,
        // 006300003; the unknown 999 is likewise reported as 000000999.
        var info = Info(station.Send(station.Pos1, "GetBritetorInfo", new { TypeSearching = "9", ValueSearching = "6300003" }));
        Assert.Equal("006300003|Trần Thị H|0906300003", info.BritetorId + "|" + info.Name + "|" + info.Phone);
        Assert.Equal("Không tìm thấy khách hàng 000000999", station.Send(station.Pos1, "GetBritetorInfo", new { TypeSearching = "9", ValueSearching = "999" }).Message);
    }

    [Fact]
    public void AQuotaRequestOfACustomerWithCreditOnAStationContractGetsItsPriceAndCreditLeft()
    {
        // Worked: the price is 21000 less the contract's 500 discount, 20500, and the credit left
        // is 5,000,000 less the 1,200,000 owed, 3,800,000.
        var info = Info(station.Send(station.Pos1, "GetBritetorInfo", new { TypeSearching = "9", ValueSearching = "6100001", PumpId = 2, IsQuotaRequest = true, IsRequireDebt = true }));
        Assert.Equal("006100001|StationDebt|6101|20500|3800000", $"{info.BritetorId}|{info.CustomerType}|{info.ContractNo}|{info.Price}|{info.CreditRemain}");
    }

    [Fact]
    public void AQuotaRequestOfANationDebtCustomerIdentifiesItOnThePumpWithItsPortalQuotaAndEscCredit()
    {
        // A fresh client, POS21, opens pump 2's quota transaction so that the request fills the
        // pump's preset store, Quota_2, which the test reads back.
        var pos = station.Connect("POS21");
        station.Send(pos, "CreateQuotaTransaction", 2);
        try
        {
            var info = Info(station.Send(pos, "GetBritetorInfo", new { TypeSearching = "9", ValueSearching = "6200002", PumpId = 2, IsQuotaRequest = true, IsRequireDebt = true, License = "43C12345" }));
            // Contract 6201's 300 discount gives 20700. Its credit left is Esc's 10000000 for
            // 6201, since the contract's own limit is 0, and its quota id is Portal's 6221.
            Assert.Equal("006200002|Công ty G|6201|20700", $"{info.BritetorId}|{info.Name}|{info.ContractNo}|{info.Price}");
            Assert.Equal("6221|10000000", info.CustQuota.custQuotaId + "|" + info.CreditRemain);
            var store = StationCache.Instance().Get<PresetDataStore>("Quota_2");
            Assert.Equal("006200002|43C12345", store.BritetorInfo.BritetorId + "|" + store.License);
        }
        finally
        {
            // Stopping in finally frees pump 2 even when an assertion fails, so later tests can
            // open their own quota transactions on it.
            station.Send(pos, "StopQuotaTransaction", 2);
        }
    }

    [Fact]
    public void AQuotaRequestWithoutPortalQuotaFallsBackOnTheCustomersAppOrder()
    {
        // The order's britetorId is the unpadded 6300003, yet it is matched to member 006300003.
        lock (Loyalty.AppOrders)
            Loyalty.AppOrders.Add(new JObject { ["britetorId"] = "6300003", ["fuelOrderId"] = "FO6301", ["productCode"] = "0800002", ["statusOrder"] = 0, ["shopOrderCode"] = "S01", ["totalAmountOrder"] = 420000 });
        var pos = station.Connect("POS22");
        station.Send(pos, "CreateQuotaTransaction", 2);
        try
        {
            var info = Info(station.Send(pos, "GetBritetorInfo", new { TypeSearching = "9", ValueSearching = "6300003", PumpId = 2, IsQuotaRequest = true, IsRequireDebt = true }));
            // Customer 006300003 has no Portal quota, so the app order is used and the type is
            // Ecommerce. quantityBuy 20 is the order's 420000 divided by pump 2's 21000 price.
            Assert.Equal("Ecommerce|FO6301|20", $"{info.CustomerType}|{info.OrderFuel.fuelOrderId}|{info.OrderFuel.quantityBuy}");
        }
        finally
        {
            station.Send(pos, "StopQuotaTransaction", 2);
        }
    }

    [Fact]
    public void SendLoyaltyRecordsThePointsAndMarksThePayment()
    {
        // Starting from 10 points, the member must end with 52: 42 points added for the 42000 log.
        Loyalty.Members["006400004"] = new LoyaltyMember { Points = 10 };
        // The PayLog row exists before SendLoyalty, which updates it with SendBritetorStatus 1,
        // the member's code and the tax number.
        station.Execute(station.Agas, "Insert into PayLog (TxnId, T, CalAmt) values ('6101', 3, 42000)");
        station.PumpLog("6101", 2, 42000, 2);
        Assert.True(Station.Eventually(() => StationCache.Instance().Get<PumpLog>("6101") != null));

        var response = station.Send(station.Pos1, "SendLoyalty", new { TxnId = "6101", BritetorInfo = new { BritetorId = "006400004", TaxNumber = "0316400004" }, Vehicle = "43C12345" });
        Assert.True(response.Code == Response.Success.Code, response.Message);
        Assert.Equal("1|006400004|0316400004", station.Scalar<string>(station.Agas, "Select SendBritetorStatus || '|' || CustCode || '|' || TaxNumber From PayLog Where TxnId = '6101'"));
        Assert.Equal(52, Loyalty.Members["006400004"].Points);
        // The cached pump log also takes the member's id, not only the PayLog row.
        Assert.Equal("006400004", StationCache.Instance().Get<PumpLog>("6101").BritetorId);
    }

    [Fact]
    public void SendLoyaltyIsRefusedForAnAccountWithoutPointsAndByTheServiceForAnUnknownMember()
    {
        station.Execute(station.Agas, "Insert into PayLog (TxnId, T, CalAmt) values ('6102', 3, 23000)");
        station.PumpLog("6102", 1, 23000, 1);
        Assert.True(Station.Eventually(() => StationCache.Instance().Get<PumpLog>("6102") != null));

        // BalanceStatus "0" is refused with LoyaltyFailed and the station's own message, while the
        // unknown member 009999999 gets the loyalty service's message passed through.
        var refused = station.Send(station.Pos1, "SendLoyalty", new { TxnId = "6102", BritetorInfo = new { BritetorId = "006200002", BalanceStatus = "0" } });
        Assert.Equal(Response.LoyaltyFailed.Code + "|Tài khoản không sử dụng tích điểm", refused.Code + "|" + refused.Message);
        Assert.Equal("britetorId 009999999 not found", station.Send(station.Pos1, "SendLoyalty", new { TxnId = "6102", BritetorInfo = new { BritetorId = "009999999" } }).Message);
        // Neither refusal touches PayLog, so SendBritetorStatus stays null.
        Assert.Null(station.Scalar<string>(station.Agas, "Select SendBritetorStatus From PayLog Where TxnId = '6102'"));
    }

    [Fact]
    public void GetTaxCodeOutsideTheHistoryAsksTheLoyaltyIdServiceByTaxNumberOrBudgetCode()
    {
        // A tax number outside the sales history is found through Tax.Payers; Type QHNS searches
        // by the payer's Qhns instead, and an unknown number gives an empty list, joined as "".
        Tax.Payers["0316500005"] = new TaxPayer { Name = "Công ty K", Address = "Vinh", Qhns = "1065005" };
        Assert.Equal("0316500005|Công ty K", TaxNumbers(station.Send(station.Pos1, "GetTaxCode", new { Value = "0316500005" }).Data));
        Assert.Equal("0316500005|Công ty K", TaxNumbers(station.Send(station.Pos1, "GetTaxCode", new { Type = SearchTaxType.QHNS, Value = "1065005" }).Data));
        Assert.Equal("", TaxNumbers(station.Send(station.Pos1, "GetTaxCode", new { Value = "0316599999" }).Data));
    }

    [Fact]
    public void GetTaxCodeOutsideTheHistoryAsksTheCentralTaxServiceOnAStationOfAnotherSystem()
    {
        Tax.Payers["0316600006"] = new TaxPayer { Name = "Công ty L", Address = "Huế" };
        // KTM_SYSTEM 3 makes GetTaxCode ask the central tax service, where the fragment 03166
        // finds 0316600006 and 03167 finds nothing. The finally restores 1 for later tests.
        Container.Configuration["KTM_SYSTEM"] = 3;
        try
        {
            Assert.Equal("0316600006|Công ty L", TaxNumbers(station.Send(station.Pos1, "GetTaxCode", new { Value = "03166" }).Data));
            Assert.Equal("", TaxNumbers(station.Send(station.Pos1, "GetTaxCode", new { Value = "03167" }).Data));
        }
        finally
        {
            Container.Configuration["KTM_SYSTEM"] = 1;
        }
    }

    /// <summary>
    /// Joins each TaxInfo as number|name with ';' between entries, so an empty result becomes the
    /// empty string.
    /// </summary>
    private static string TaxNumbers(object data) =>
        string.Join(";", JToken.FromObject(data).ToObject<List<TaxInfo>>().ConvertAll(tax => tax.TaxNumber + "|" + tax.OrgName));
}
