using System;
using EvvaVio.Utils;
using Newtonsoft.Json.Linq;
using ServicesStandIn;
using Xunit;

/// <summary>
/// E9 CreateInvoice: the e-invoice of a paid pump log, through VALLENEX's document and the e-invoice stand-in.
/// </summary>
[Collection("station")]
public class InvoiceTests
{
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
        var url = Server.Start() + "/einvoice/service.asmx";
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
            "Insert into EInvSeri_Remake (SeriGrp, POS, TT, EffDate) values (1, 1, 41, 0)");
        station.Execute(station.Agas, "Insert into P (I, C, N) values (5, '0800001', 'Xăng RON 95')");
    }

    [Fact]
    public void CreateInvoiceIssuesTheEInvoiceOfAPaidPumpLogAndWritesItBack()
    {
        station.PumpLog("5001", 1, 46000, 2);
        Assert.True(Station.Eventually(() => EvvaVio.Config.StationCache.Instance().CheckExist("5001")));
        station.Execute(station.Agas, "Insert into PayLog (TxnId, T, PayState, TrType, PayAmt, CalAmt, PayPrice, PayQty, ProductId, WSId, POSId, PumpTranType, PLXIDType) " +
                                      "values ('5001', '3', '00', '416', 46000, 46000, 23000, 2, '0800001', 'CA1-2', '1', '3', '2')");

        var response = station.Send(station.Pos1, "CreateInvoice", new
        {
            TxnId = "5001", TaxInfo = new { TaxNumber = "1234567893", OrgName = "Công ty A", Address = "Hà Nội", EmailAddress = "a@b.vn" }
        });
        Assert.True(response.Code == Response.Success.Code, response.Message);
        Assert.Equal("0|1234567893", station.Scalar<string>(station.Zaltalio, "Select U4 || '|' || I14 From T2011 Where ET = 3 And T = '416'"));
        var invoiceKey = station.Scalar<string>(station.Agas, "Select EINV From PayLog Where TxnId = '5001'");
        Assert.Contains(EInvoice.Invoices, invoice => invoice.Key == invoiceKey);
    }
}
