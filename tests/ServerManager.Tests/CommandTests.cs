using System;
using Newtonsoft.Json.Linq;
using ServicesStandIn;
using Xunit;

/// <summary>
/// The forecourt's commands on the running ServerManager.exe, for pump logs of the pump
/// database (PumpLOG with its PayLog rows) sold at the station 212063.
/// </summary>
[Collection("server")]
public class CommandTests
{
    private readonly Host host;

    public CommandTests(Host host)
    {
        this.host = host;
    }

    /// <summary>A finished pump log: the pump gave the litres at 22000; the PayLog row of its payment kind.</summary>
    private static void PumpLog(long txnId, string t, decimal paid, decimal litres, string trType = "411", string extra = "", string values = "")
    {
        // paid becomes cmdAmt while retAmt is litres × 22000; extra and values each add a column
        // and its value to the PayLog insert, so both must start with a comma.
        Host.Execute(Host.Agas,
            "Insert into PumpLOG (I, ProductI, PumpId, cmdAmt, cmdQty, retAmt, retQty, SalePrice, StartTime, retTime) values (" + txnId + ", '0800001', 1, " + paid + ", 0, " +
            litres * 22000 + ", " + litres + ", 22000, " + Host.Now + ", " + Host.Now + ")",
            "Insert into PayLog (TxnId, T, PayAmt, PayPrice, WSId, ProductId, TrType, PumpTranType, licenseid" + extra + ") values ('" + txnId + "', '" + t + "', " + paid +
            ", 22000, 'CA1-2', '0800001', '" + trType + "', '3', '30A12345'" + values + ")");
    }

    /// <summary>
    /// requestid is derived from the txnid, and pumpTranType picks the kind of completion asked
    /// for.
    /// </summary>
    private JObject Request(string command, long txnId, string pumpTranType) =>
        host.Request(command, new { apiname = command, requestid = "R" + txnId, requestdate = DateTime.Now.ToString("dd-MM-yyyy HH:mm:ss"), txnid = txnId, pumptrantype = pumpTranType });

    [Fact]
    public void PumpTranType2QuotesThePumpLogWithTheRefundAboveMinRevert()
    {
        PumpLog(1001, "1", 500000, 20);
        var quote = (JObject)Request("zaltalio_pumpcompleterequest", 1001, "2")["responseData"];
        // 500000 paid against 20 × 22000 = 440000 pumped leaves 60000, above the MinRevert of 500
        // set in the host's KTMConfig, so it is quoted as bonusamount.
        Assert.Equal("00|500000|440000|20|60000", string.Join("|", quote["resultype"], quote["amountkey"], quote["totalamount"], quote["totalquantity"], quote["bonusamount"]));

        PumpLog(1002, "1", 440200, 20);
        // 440200 against 440000 leaves 200, below MinRevert, so no refund is quoted.
        Assert.Equal(0, (long)Request("zaltalio_pumpcompleterequest", 1002, "2")["responseData"]["bonusamount"]);
        // No pump log exists for txnid 1999, so the result type is 01.
        Assert.Equal("01", (string)Request("zaltalio_pumpcompleterequest", 1999, "2")["responseData"]["resultype"]);
    }

    [Fact]
    public void ACashSaleGetsItsSaleDocumentEInvoiceAndEReceiptAndThePayLogIsUpdated()
    {
        PumpLog(1101, "1", 220000, 10);
        var reply = (JObject)Request("zaltalio_pumpcompleterequest", 1101, "3")["responseData"];
        Assert.Equal("00", (string)reply["resultype"]);
        Assert.Equal(220000, (long)reply["totalamount"]);

        var document = Host.Scalar(Host.Zaltalio, "Select B || '|' || Dispamt || '|' || U4 From T2011 Where ET = 3 And T = '411'") as string;
        // Cutting at the first bar drops the document number B, leaving amount 220000 (10 litres
        // at 22000) and U4 of 0.
        Assert.Equal("|220000|0", document?.Substring(document.IndexOf('|')));
        Assert.Equal(document.Split('|')[0], Host.Scalar(Host.Agas, "Select ZaltalioRef From PayLog Where TxnId = '1101'").ToString());
        var invoiceKey = Host.Scalar(Host.Agas, "Select EINV From PayLog Where TxnId = '1101'")?.ToString();
        Assert.Contains(EInvoice.Invoices, invoice => invoice.Key == invoiceKey);
        Assert.True(Host.Eventually(() => EReceipt.Receipts.TryGetValue("1101", out var receipt) && (decimal)receipt["totalAmount"] == 220000));
    }

    [Fact]
    public void ASaleThatCannotGetItsDocumentIsQueuedForLater()
    {
        PumpLog(1201, "1", 110000, 5, "411");
        // WStatus 1 on the shift keeps the sale from getting its document; the finally sets it
        // back to 0 so later tests in the shared host find the shift as seeded.
        Host.Execute(Host.Zaltalio, "Update WShift Set WStatus = 1");
        try
        {
            Assert.Equal("00", (string)Request("zaltalio_pumpcompleterequest", 1201, "3")["responseData"]["resultype"]);
        }
        finally
        {
            Host.Execute(Host.Zaltalio, "Update WShift Set WStatus = 0");
        }

        Assert.Equal(1L, Convert.ToInt64(Host.Scalar(Host.Zaltalio, "Select count(*) From SaleLog_Prepare Where TxnID = '1201'")));
    }

    [Fact]
    public void ConfirmProductMakesThe412VoucherAndAnswersItsStatus()
    {
        PumpLog(1301, "5", 0, 3, "412");
        var reply = (JObject)Request("zaltalio_confirmproductrequest", 1301, "3")["responseData"];
        Assert.Equal("00", (string)reply["status"]);
        // 3 litres at 22000 give the voucher's 66000.
        Assert.Equal("66000", Host.Scalar(Host.Zaltalio, "Select Dispamt From T2011 Where ET = 3 And T = '412' And B = " + reply["transid"])?.ToString());
        Assert.Equal((string)reply["transid"], Host.Scalar(Host.Agas, "Select ZaltalioRef From PayLog Where TxnId = '1301'").ToString());

        // A second confirmation of the same txnid is answered 01.
        Assert.Equal("01", (string)Request("zaltalio_confirmproductrequest", 1301, "3")["responseData"]["status"]);
    }

    [Fact]
    public void APointsSaleSpendsThePointsAtTheLoyaltyServiceAndGetsIts701Document()
    {
        Loyalty.Members["M1401"] = new LoyaltyMember { Points = 100000, VoucherPoints = 30000 };
        PumpLog(1401, "9", 66000, 3, "701", ", CustCode", ", 'M1401'");
        Assert.Equal("00", (string)Request("zaltalio_pumpcompleterequest", 1401, "3")["responseData"]["resultype"]);

        // The 66000 sale took all 30000 voucher points and 36000 reward points, leaving 64000 of
        // the 100000.
        Assert.Equal("0|64000", Loyalty.Members["M1401"].VoucherPoints + "|" + Loyalty.Members["M1401"].Points);
        // The reward points get their 701 document; the voucher points' 416 needs the customer's address, which
        // the sale does not carry, so its line waits in SaleLog_Prepare.
        Assert.Equal("701", Host.Scalar(Host.Zaltalio, "Select T From T2011 Where ET = 3 And B In (Select ZaltalioRefId From SaleLog Where TxnId = 1401)"));
        Assert.Equal("416:8:30000", Host.Scalar(Host.Zaltalio, "Select TRType || ':' || PayMethod || ':' || PayAmt From SaleLog_Prepare Where TxnID = '1401'"));
    }
}
