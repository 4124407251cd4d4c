using System;
using System.Linq;
using Newtonsoft.Json.Linq;
using ServicesStandIn;
using Xunit;

/// <summary>
/// The settlement of a credit customer (payment kind 5): customer B17 with contract 9001 at the station, in a credit area
/// posted to ESC and the Portal.
/// </summary>
[Collection("server")]
public class CreditTests
{
    /// <summary>
    /// xUnit makes a new instance for every test, so this static flag keeps the seed rows from
    /// being inserted twice in one test process.
    /// </summary>
    private static bool seeded;
    private readonly Host host;

    public CreditTests(Host host)
    {
        this.host = host;
        if (seeded) return;
        seeded = true;
        var url = Server.BaseUrl;
        Host.Execute(Host.Zaltalio,
            "Insert into MD.sysparams (C, sysvalue) values ('ESC_URL', '" + url + "/esc'), ('ESC_URL_CUSTARCHECK', '" + url + "/esc/custarcheck'), ('ESC_BTIMEOUT', '5000'), " +
            "('ESC_AR_CLEAR_MODE', '1'), ('ESC_GL_TCODES', 'E608'), ('ESC_AUTH_USR', 'esc63'), ('ESC_AUTH_PWD', 'pw'), ('PORTAL_URL_AUTH', '" + url + "/portal/auth'), " +
            "('PORTAL_USR', 'portal63'), ('PORTAL_PWD', 'pw'), ('PORTAL_TIMEOUT', '5000'), ('PORTAL_URL_CHECKQUOTA', '" + url + "/portal/quota/check'), ('PORTAL_URL_PUTDATA', '" + url + "/portal/data')",
            "Insert into MD.CreditArea (I, CAcct, AreaScope) values (5, '131', 1)",
            "Insert into v_Customer (I, PLXID, britetorId, TaxCode) values (50, 'B17', 'B17', '0100000001')",
            "Insert into v_Cust2POS (I, Cust, POS, Role, CreditI, AR_ClearMode, DateFrom, DateTo, PricingGrp, RiskCategory, DLevel, CPeriod) values (9001, 50, 63, 5, 77, 0, " +
            (Host.Now - 86400) + ", " + (Host.Now + 86400) + ", 3, 1, 0, 30)",
            "Update POS Set MAR = 70 Where I = 63", "Insert into v_Pa (I, Grp1) values (5, 20)", "Insert into MD.PGrp1 (I) values (20)",
            "Insert into TPrice (I, T, D, Fin, srcID, dstID, waterID, srcClass, dstClass, waterClass, I7) values (21, 'PC1', " + (Host.Now - 7200) + ", 1, 3, 10, 5, '13110', '101015', '51111', 22000)");
        Portal.Quotas["B17|0800001"] = new PortalQuota { QuotaId = 801, Total = 100 };
        Esc.Users["esc63"] = "pw";
        Portal.Users["portal63"] = "pw";
    }

    /// <summary>
    /// ordered goes to cmdQty and PayQty, while the pumped litres set retQty and retAmt at 22000 a
    /// litre; var2 carries the contract.
    /// </summary>
    private static void CreditLog(long txnId, decimal litres, decimal ordered) =>
        Host.Execute(Host.Agas,
            "Insert into PumpLOG (I, ProductI, PumpId, cmdAmt, cmdQty, retAmt, retQty, SalePrice, StartTime, retTime) values (" + txnId + ", '0800001', 1, 0, " + ordered + ", " +
            litres * 22000 + ", " + litres + ", 22000, " + Host.Now + ", " + Host.Now + ")",
            "Insert into PayLog (TxnId, T, PayAmt, PayPrice, PayQty, WSId, ProductId, TrType, PumpTranType, CustCode, var2) values ('" + txnId + "', '5', 0, 22000, " + ordered +
            ", 'CA1-2', '0800001', '411', '3', 'B17', '9001')");

    private JObject Complete(long txnId) =>
        (JObject)host.Request("zaltalio_pumpcompleterequest", new { apiname = "zaltalio_pumpcompleterequest", requestid = "R" + txnId, requestdate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"), txnid = txnId, pumptrantype = "3" })["responseData"];

    [Fact]
    public void ACreditSaleWithinItsOrderGetsItsDocumentPostedToEscAndThePortal()
    {
        CreditLog(1701, 4, 4);
        Assert.Equal("00", (string)Complete(1701)["resultype"]);

        var batch = Host.Scalar(Host.Zaltalio, "Select ZaltalioRefId From SaleLog Where TxnId = 1701 And TrType = '411'")?.ToString();
        Assert.NotNull(batch);
        // The match is on the batch number the station recorded in SaleLog, compared as text.
        Assert.Contains(Esc.Transactions.Values, transaction => transaction.Batch.ToString() == batch);
        Assert.Contains(Portal.Purchases.Values, purchase => purchase.ToString().Contains("9001"));
    }

    [Fact]
    public void ACreditSaleOverTheCustomersLimitIsRefusedAndQueued()
    {
        // 5 litres at 22000 is 110000, above this 50000 limit and more than the 4 litres ordered.
        Esc.CreditLimits["9001"] = 50000;
        CreditLog(1702, 5, 4);
        // The reply still reports 00; the refusal shows only as no document in SaleLog and the 411
        // line waiting in SaleLog_Prepare.
        Assert.Equal("00", (string)Complete(1702)["resultype"]);

        Assert.Null(Host.Scalar(Host.Zaltalio, "Select ZaltalioRefId From SaleLog Where TxnId = 1702"));
        Assert.Equal("411", Host.Scalar(Host.Zaltalio, "Select TRType From SaleLog_Prepare Where TxnID = '1702'"));
    }
}
