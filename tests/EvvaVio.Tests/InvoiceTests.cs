/*
 * Seed fills Zaltalio with product 5 and its price, document type 41 ('416') with its two entries,
 * the company, the e-invoice settings pointing at the Server's /einvoice endpoint and the invoice
 * series, and it adds product 5 to Agas. Each test then writes a paid PayLog row in Agas for a
 * cached pump log and asks the station to invoice it. Success is read back from T2011 and
 * PayLog.EINV, a refusal from SaleLog_Prepare. The nation-debt test also relies on
 * LoyaltyTests.Seed and removes the ESC and Portal records it caused.
 */
using System;
using System.Linq;
using EvvaVio.Config;
using EvvaVio.Enums;
using PumpControllerStandIn;
using EvvaVio.Utils;
using Newtonsoft.Json.Linq;
using ServicesStandIn;
using Xunit;

/// <summary>
/// CreateInvoice: the e-invoice of a paid pump log, through VALLENEX's document and the e-invoice stand-in.
/// </summary>
[Collection("station")]
public class InvoiceTests
{
    /// <summary>
    /// Static so the inserts run once per test run, even though xUnit builds a new InvoiceTests for
    /// every test; a second run would insert the same keys again.
    /// </summary>
    private static bool seeded;
    private readonly Station station;

    public InvoiceTests(Station station)
    {
        this.station = station;
        Seed(station);
    }

    /// <summary>The station's e-invoice settings, its product's price and documents, and the e-invoice stand-in.</summary>
    public static void Seed(Station station)
    {
        if (seeded) return;
        seeded = true;
        // Server.Start returns the base address of the services the station calls; the same
        // service.asmx address fills each einv_url setting and MD.EInvLinks.
        var url = Server.Start() + "/einvoice/service.asmx";
        // Both e-invoice passwords are stored as TBTEncrypt output, which TBTDecrypt reverses, and
        // the seller name gets a fresh Guid so each run's seller differs. Series group 1 is linked
        // to POS 1 for document types 41 and 6141.
        station.Execute(station.Zaltalio,
            "Insert into v_P (I, C, N, UoM) values (5, '0800001', 'Xăng RON 95', 1)", "Insert into MD.UoM (I, N) values (1, 'Lít')",
            "Insert into TPrice (I, T, D, Fin, srcID, dstID, waterID, I1, I3, I4, I7) values (99, 'PC1', " + (Station.Now - 43200) + ", 1, -1, -1, 5, 19000, 0.1, 2000, 23000)",
            "Insert into BOS.TT (I, C, CreditArea) values (41, '416', 5)", "Insert into BOS.TTE (I, C) values (410, '401'), (411, '4011')",
            "Insert into BOS.T2E (T, E, C, Integration, Dir, FinVal) values (41, 410, '1', 3, 1, 1), (41, 411, '2', 1, 1, 1)",
            "Insert into MD.Company (I, C, N, Address) values (1, 'S01', 'Công ty Xăng dầu', 'Hà Nội')",
            "Insert into EINVInfo (C, N) values ('einv_user', 'seller_" + Guid.NewGuid().ToString("N") + "'), ('einv_upass', '" + BosBase.BUtils.TBTEncrypt("pw") + "'), ('einv_acctn', 'acct'), " +
            "('einv_acctp', '" + BosBase.BUtils.TBTEncrypt("apw") + "'), ('einv_url', '" + url + "'), ('einv_url1', '" + url + "'), ('einv_url2', '" + url + "'), ('einv_taxcode', '0100000001'), ('einv_len', '7')",
            "Insert into MD.EInvLinks (API, URL, EInvVersion) values (3, '" + url + "', 1)", "Insert into InvMaster (I, C, N) values (1, 'AA/25E', '1/001')",
            "Insert into EInvSeriGrp (I, Status) values (1, 0)", "Insert into EInvSeriMaster (SeriGrp, Seri, EffDate) values (1, 1, 0)",
            "Insert into EInvSeri_Remake (SeriGrp, POS, TT, EffDate) values (1, 1, 41, 0), (1, 1, 6141, 0)");
        station.Execute(station.Agas, "Insert into P (I, C, N) values (5, '0800001', 'Xăng RON 95')");
    }

    [Fact]
    public void CreateInvoiceIssuesTheEInvoiceOfAPaidPumpLogAndWritesItBack()
    {
        station.PumpLog("5001", 1, 46000, 2);
        Assert.True(Station.Eventually(() => EvvaVio.Config.StationCache.Instance().CheckExist("5001")));
        // PayState '00' marks the log paid and TrType '416' selects the seeded document type;
        // PayAmt 46000 is PayQty 2 times PayPrice 23000, the I7 price in TPrice.
        station.Execute(station.Agas, "Insert into PayLog (TxnId, T, PayState, TrType, PayAmt, CalAmt, PayPrice, PayQty, ProductId, WSId, POSId, PumpTranType, PLXIDType) " +
                                      "values ('5001', '3', '00', '416', 46000, 46000, 23000, 2, '0800001', 'CA1-2', '1', '3', '2')");

        var response = station.Send(station.Pos1, "CreateInvoice", new
        {
            TxnId = "5001", TaxInfo = new { TaxNumber = "1234567893", OrgName = "Công ty A", Address = "Hà Nội", EmailAddress = "a@b.vn" }
        });
        // Passing response.Message as the assertion's message shows the station's reason when the
        // call does not succeed.
        Assert.True(response.Code == Response.Success.Code, response.Message);
        // The issued document is the T2011 header (ET 3) of type 416; U4 and I14, the buyer's tax
        // number, are joined so one comparison checks both.
        Assert.Equal("0|1234567893", station.Scalar<string>(station.Zaltalio, "Select U4 || '|' || I14 From T2011 Where ET = 3 And T = '416'"));
        // PayLog.EINV receives the invoice key, which must match an invoice that EInvoice
        // recorded.
        var invoiceKey = station.Scalar<string>(station.Agas, "Select EINV From PayLog Where TxnId = '5001'");
        Assert.Contains(EInvoice.Invoices, invoice => invoice.Key == invoiceKey);
    }

    [Fact]
    public void AnInvoiceThatTheDocumentRefusesIsQueuedInSaleLogPrepare()
    {
        // COMPANY_CODE is set here as well as in LoyaltyTests.Seed, so it is in place whichever
        // test runs first.
        Container.Configuration["COMPANY_CODE"] = "C01";
        station.PumpLog("5002", 1, 23000, 1);
        Assert.True(Station.Eventually(() => StationCache.Instance().CheckExist("5002")));
        station.Execute(station.Agas, "Insert into PayLog (TxnId, T, PayState, TrType, PayAmt, CalAmt, PayPrice, PayQty, ProductId, WSId, POSId, PumpTranType, PLXIDType) " +
                                      "values ('5002', '3', '00', '416', 23000, 23000, 23000, 1, '0800001', 'CA1-2', '1', '3', '2')");

        // Tax number 0109999999 is refused with a format message that the response carries back.
        // No invoice is issued; the log is instead queued in SaleLog_Prepare with the tax number
        // in C2 and its TRType 416.
        var response = station.Send(station.Pos1, "CreateInvoice", new { TxnId = "5002", TaxInfo = new { TaxNumber = "0109999999", OrgName = "Công ty A", Address = "Hà Nội" } });
        Assert.Equal("Mã số thuế không đúng định dạng!", response.Message);
        Assert.Equal("0109999999|416", station.Scalar<string>(station.Zaltalio, "Select C2 || '|' || TRType From SaleLog_Prepare Where TxnID = '5002'"));
    }

    [Fact]
    public void ANationDebtPresetIsInvoicedAndPutToEscThePortalAndTheEReceiptService()
    {
        // LoyaltyTests.Seed supplies customer 62, contract 6201 and the loyalty, Portal and ESC
        // users. This test adds the ESC, Portal and e-receipt endpoints, product 6 at 21000, and
        // links customer 62's britetorId to its PLXID.
        LoyaltyTests.Seed(station);
        var url = Server.Start();
        EReceipt.Accounts["s01"] = "pw";
        // EReceipt and the KTM_HDB_E_RECEIPT_SECRET_KEY row get the same private key, the second
        // element of the generated pair.
        EReceipt.SecretKey = Pem.KeyPair()[1];
        station.Execute(station.Zaltalio, "Update POS set K1 = 'k1' where I = 1", "Update v_Customer set britetorId = PLXID where I = 62", "Update v_Cust2POS set CPeriod = 30 where I = 6201",
            "Insert into MD.SysParams (C, sysvalue) values ('ESC_URL', '" + url + "/esc'), ('ESC_BTIMEOUT', '5000'), ('ESC_GL_TCODES', 'E423'), ('ESC_AR_CLEAR_MODE', '0'), " +
            "('PORTAL_URL_PUTDATA', '" + url + "/portal/data'), ('KTM_HDB_URL_GET_TOKEN', '" + url + "/ereceipt/token'), ('KTM_HDB_ACCOUNT', '{\"username\":\"s01\",\"password\":\"pw\"}'), " +
            "('KTM_HDB_E_RECEIPT_URL', '" + url + "/ereceipt'), ('KTM_HDB_E_RECEIPT_SECRET_KEY', '" + EReceipt.SecretKey + "')",
            "Insert into v_P (I, C, N, UoM) values (6, '0800002', 'Dầu DO', 1)",
            "Insert into TPrice (I, T, D, Fin, srcID, dstID, waterID, I1, I3, I4, I7) values (98, 'PC1', " + (Station.Now - 43200) + ", 1, -1, -1, 6, 17000, 0.1, 2000, 21000)");
        station.Execute(station.Agas, "Insert into P (I, C, N) values (6, '0800002', 'Dầu DO')");
        // A separate client, POS12, opens the quota transaction on pump 2 and then sends the
        // preset from the same connection.
        var pos = station.Connect("POS12");
        station.Send(pos, "CreateQuotaTransaction", 2);
        Station.NewPresetSecond();
        // Amount 210000 at price 21000 is 10 litres, the quantity the pump log later reports, so
        // the preset ends fully delivered.
        station.Send(pos, "PresetPumpLogWithoutSession", new
        {
            PumpId = 2, Amount = 210000, Price = 21000, RealityPrice = 21000, License = "43C12345",
            BritetorInfo = new { BritetorId = "006200002", CustomerType = CustomerType.NationDebt, ContractNo = "6201" }
        });
        var pump = station.Controller.Pumps[2];
        // Once the pump shows Preset, the controller holds the TxnId the station issued for it;
        // every later step uses that id.
        Assert.True(Station.Eventually(() => pump.Status == AgasPump.Preset));
        var txnId = pump.TxnId;
        Assert.True(Station.Eventually(() => StationCache.Instance().CheckExist(txnId)));
        // The buyer is registered for the pending preset before the log arrives; no CreateInvoice
        // call follows, yet PayLog.EINV ends up filled.
        station.Send(pos, "SetupAutoCreateInvoice", new { TaxInfo = new { TaxNumber = "1234567893", OrgName = "Công ty G", Address = "Huế" } });

        // The pump returns to Ready before its log is fed, the state a finished preset leaves it
        // in.
        pump.Status = AgasPump.Ready;
        station.PumpLog(txnId, 2, 210000, 10);
        // The log is processed asynchronously, so the test waits for the e-receipt before checking
        // PayLog.EINV.
        Assert.True(Station.Eventually(() => EReceipt.Receipts.ContainsKey(txnId)));
        Assert.NotNull(station.Scalar<string>(station.Agas, "Select EINV from PayLog where TxnId = '" + txnId + "'"));
        // ESC must receive a transaction with TCode 411 for order 6201, and Portal a purchase
        // carrying the same txnId.
        Assert.True(Station.Eventually(() => Esc.Transactions.Values.Any(transaction => transaction.TCode == "411" && transaction.OrderI == "6201")));
        Assert.Contains(Portal.Purchases.Values, purchase => (string)purchase["txnId"] == txnId);
        // The contract's credit and quota as the other tests find them.
        foreach (var key in Esc.Transactions.Where(pair => pair.Value.OrderI == "6201").Select(pair => pair.Key).ToList()) Esc.Transactions.TryRemove(key, out _);
        Portal.Purchases.Clear();
    }
}
