using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using ADODB;
using BosBase;
using JALBEZA;
using Newtonsoft.Json.Linq;
using VALLENEX;
using VALLENEX.Model;
using VALLENEX.Utilities;
using Xunit;

public class VallenexTests
{
    // The console's sale: station 212063, shift 25100701, product 0800001 at 22000 (18000 + 2000 tax, 10% VAT).
    private static string trDateText = "7/10/2025 9:33";
    /// <summary>
    /// Seeded times are offsets from D: 86400 is a day, 43200 and 7200 put prices before the sale.
    /// </summary>
    private static readonly long D = localsetting.DateTimeParse(ref trDateText);
    /// <summary>
    /// Started once for the class; its base address feeds the e-invoice and loyalty settings below.
    /// </summary>
    private static readonly string BaseUrl = ServicesStandIn.Server.Start();

    private static Connection Open(string name)
    {
        var conn = new Connection();
        conn.Open("Provider=SQLOledb;Server=127.0.0.1;Database=" + name, "", "", -1);
        return conn;
    }

    private static void Exec(Connection conn, params string[] statements)
    {
        var rs = new Recordset { ActiveConnection = conn };
        foreach (string sql in statements) rs.Open(sql);
    }

    private static string Scalar(Connection conn, string sql) => Utils.getSQLValDefault(new Recordset { ActiveConnection = conn }, sql);

    private static Connection NewSaleDatabase(string name = null)
    {
        // A random name gives each test an empty database; the console test passes VALLENEX
        // because the program opens that name.
        Connection conn = Open(name ?? "vallenex_" + Guid.NewGuid().ToString("N"));
        Exec(conn,
            "Insert into POS(I, C, N, Address, BusinessLocationCode) values(63, '212063', N'CHXD 63', N'1 Đường A', 'BL63')",
            "Insert into WShift(I, C, POS, WDate, CloseDate, WStatus, WMan) values(7, '25100701', 63, " + (D - 86400) + ", null, 0, 'S1')",
            "Insert into U2Staff(U, S) values(42, 'S1')",
            "Insert into MD.P(I, C, N, UoM) values(5, '0800001', N'Xăng RON 95', 1)",
            "Insert into v_P(I, C, N, UoM) values(5, '0800001', N'Xăng RON 95', 1)",
            "Insert into MD.UoM(I, N) values(1, N'Lít')",
            "Insert into TPrice(I, T, D, Fin, srcID, dstID, waterID, I1, I3, I4, I7) values(9, 'PC1', " + (D - 43200) + ", 1, -1, -1, 5, 18000, 0.1, 2000, 22000)",
            "Insert into BOS.TT(I, C, CreditArea) values(1, 'ORD', 5)",
            "Insert into BOS.TTE(I, C) values(10, '401')",
            "Insert into BOS.TTE(I, C) values(11, '4011')",
            "Insert into BOS.T2E(T, E, C, Integration, Dir, FinVal) values(1, 10, '1', 3, 1, 1)",
            "Insert into BOS.T2E(T, E, C, Integration, Dir, FinVal) values(1, 11, '2', 1, 1, 1)");
        return conn;
    }

    private static List<PrZaltalio> Sale(decimal amount, string plate = null) =>
        new List<PrZaltalio> { new PrZaltalio("5", 0, amount, 0, "Card1", "1", "123123", plate) };

    [Fact]
    public void ConsoleCreatesOneOrdDocument()
    {
        string dir = AppDomain.CurrentDomain.BaseDirectory;
        // Files of an earlier run named VALLENEX are removed from the data folder so the fixed
        // database starts empty.
        foreach (string f in Directory.GetFiles(Directory.CreateDirectory(Path.Combine(dir, "data")).FullName, "VALLENEX.*")) File.Delete(f);
        NewSaleDatabase("VALLENEX").Close();

        var start = new ProcessStartInfo("mono", "VALLENEX.exe")
        {
            WorkingDirectory = dir, UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true
        };
        string output;
        using (Process p = Process.Start(start))
        {
            // The output is read to its end before waiting, so the program cannot stall on a full
            // output pipe.
            output = p.StandardOutput.ReadToEnd();
            Assert.True(p.WaitForExit(60000));
        }

        Assert.Contains("OKC|1|ORD.1|42", output);
        Assert.Contains("ORD (212063, ca 25100701-1, 7/10/2025 9:33)", output);
        Connection conn = Open("VALLENEX");
        // Document ORD.1 carries the whole 99000 as its display amount.
        Assert.Equal("99000", Scalar(conn, "Select Dispamt From T2011 Where ET=3 And N='ORD.1'"));
        Assert.Equal("1", Scalar(conn, "Select ZaltalioRefId From SaleLog Where TxnId=123123123"));
    }

    [Fact]
    public void CreateZaltalioTransactionWritesTheSaleDocument()
    {
        Connection conn = NewSaleDatabase();
        var sb = new StringBuilder();
        // The 42 ending the result is the user mapped in U2Staff to S1, the shift's WMan, also
        // stored as SysU.
        string result = new EGASTT("212063", "25100701-1", conn, D).createZaltalioTransaction("ORD", 1, "T2011", Sale(99000, "30A12345"),
            "", "1234567893|", "Công ty A", "Hà Nội", "a@b.vn", sb, "1");

        Assert.Equal("OKC|1|ORD.1|42", result);
        // Amt 90000 is 99000 less 10% VAT (99000 / 1.1); the buyer's tax code and name land in I14
        // and I13.
        Assert.Equal("3|99000|90000|1234567893|Công ty A|42", Scalar(conn, "Select ET || '|' || Dispamt || '|' || Amt || '|' || I14 || '|' || I13 || '|' || SysU From T2011 Where B=1 And ET=3"));
        // 99000 at 22000 is 4.5 litres; the line takes TPrice row 9 as I8 and shift 7, with 22000
        // split as 18000 plus tax 2000 at rate 0.1.
        Assert.Equal("5|4.5|22000|18000|2000|0.1|9|7", Scalar(conn, "Select WaterID || '|' || I6 || '|' || I7 || '|' || I1 || '|' || I4 || '|' || I3 || '|' || I8 || '|' || WShift From T2011 Where B=1 And ET=1"));
        // The plate given as 30A12345 is stored on the 7201 line.
        Assert.Equal("30A12345|1|1", Scalar(conn, "Select I11 || '|' || I10 || '|' || I13 From T2011 Where B=1 And E='7201'"));
    }

    [Fact]
    public void CreateZaltalioTransactionRefusesWithItsMessages()
    {
        Connection conn = NewSaleDatabase();
        // Each call builds a new EGASTT for the shift and tax code under test; the asserts run in
        // order, each database change bringing on the next refusal.
        Func<string, string, List<PrZaltalio>, string> create = (shift, tax, lines) =>
            new EGASTT("212063", shift, conn, D).createZaltalioTransaction("ORD", 1, "T2011", lines, "", tax, "", "", "", new StringBuilder(), "1");

        // 1234567890 fails the tax code check, giving code 3.
        Assert.Equal("ERRC|3|Mã số thuế không đúng định dạng!", create("25100701", "1234567890", Sale(99000)));
        // Product 6 has no TPrice row, giving code 6.
        Assert.Equal("ERRC|6|Không có giá hàng hóa", create("25100701", "", new List<PrZaltalio> { new PrZaltalio("6", 0, 50000, "", "1", "") }));
        Exec(conn, "Update BOS.TTE Set DisplayAmtSyntax='N,>1,>1000,>50000' Where I=11");
        // The display amount rule on element 11 caps the total at 50000, so 99000 gives code 9.
        Assert.Equal("ERRC|9|5^Tổng tiền (Max=50000);", create("25100701", "", Sale(99000)));
        Exec(conn, "Update BOS.TTE Set DisplayAmtSyntax=null", "Insert into MD.sysparams(C, sysvalue, paramClass) values('1/1/2030 00:00', 'S212', '99')");
        // The sysparams row locks data up to a time after D, giving code 10001.
        Assert.StartsWith("ERRC|10001|Hệ thống đang khóa dữ liệu đến thời điểm 1/1/2030", create("25100701", "", Sale(99000)));
        Exec(conn, "Delete From MD.sysparams", "Update WShift Set WStatus=1");
        // A closed shift (WStatus 1) gives code 2, as does a shift code missing from WShift, with
        // its own message.
        Assert.Equal("ERRC|2|Ca tại ZALTALIO đang đóng!", create("25100701", "", Sale(99000)));
        Assert.Equal("ERRC|2|Giao dịch không nằm trong ngày giờ đóng mở ca/ Không tìm thấy ca tại ZALTALIO.", create("99999999", "", Sale(99000)));
        // None of the refusals left a row in T2011.
        Assert.Equal("0", Scalar(conn, "Select Count(*) From T2011"));
    }

    private static void EInvoiceSettings(Connection conn, string seller)
    {
        string url = BaseUrl + "/einvoice/service.asmx";
        Exec(conn,
            "Insert into MD.Company(I, C, N, Address) values(212, '212', N'Công ty Xăng dầu', N'Hà Nội')",
            "Insert into EINVInfo(C, N) values('einv_user', '" + seller + "'), ('einv_upass', '" + BUtils.TBTEncrypt("pw") + "'), ('einv_acctn', 'acct'), " +
            "('einv_acctp', '" + BUtils.TBTEncrypt("apw") + "'), ('einv_url', '" + url + "'), ('einv_url1', '" + url + "'), ('einv_url2', '" + url + "'), " +
            "('einv_taxcode', '0100000001'), ('einv_len', '7')",
            "Insert into MD.EInvLinks(API, URL, EInvVersion) values(3, '" + url + "', 1)",
            "Insert into InvMaster(I, C, N) values(1, 'AA/25E', '1/001')",
            "Insert into EInvSeriGrp(I, Status) values(1, 0)",
            "Insert into EInvSeriMaster(SeriGrp, Seri, EffDate) values(1, 1, 0)",
            "Insert into EInvSeri_Remake(SeriGrp, POS, TT, EffDate) values(1, 63, 1, 0)");
    }

    [Fact]
    public void CreateAllNORVOVANPublishesTheInvoiceAndWritesItBack()
    {
        Connection conn = NewSaleDatabase();
        EInvoiceSettings(conn, "seller_" + Guid.NewGuid().ToString("N"));
        var sb = new StringBuilder();

        string result = ServiceEINVVNPT.createAllNORVOVAN("ORD", "T2011", Sale(99000), "", "1234567893", "Công ty A", "Hà Nội", "a@b.vn", "212063", "25100701",
            conn, ref sb, 0, D, "1");

        string[] f = result.Split('|');
        Assert.True(f[0] == "OK", result + "\n" + sb);
        // After OK come the document number and name, the form and series from InvMaster, and
        // invoice number 1 padded to the einv_len of 7.
        Assert.Equal(new[] { "1", "ORD.1", "1/001", "AA/25E", "0000001" }, f.Skip(1).Take(5));
        Assert.Equal("0|AA/25E|1/001|0000001", Scalar(conn, "Select U4 || '|' || I11 || '|' || I12 From T2011 Where B=1 And ET=3"));
        Assert.StartsWith("0|OKH|1/001|AA/25E|0000001", Scalar(conn, "Select ercode || '|' || remark From EINVLog Where B=1"));

        // The same document again: the service refuses the repeated key.
        string again = new ServiceEINVVNPT("42", "212063", "25100701", conn, sb, "1", "T2011").CreateInvoice("ORD", "1", "T2011", sb);
        Assert.StartsWith("ERRH|5|", again);
        // The refused attempt is logged too, making two EINVLog rows for the document.
        Assert.Equal("2", Scalar(conn, "Select Count(*) From EINVLog Where B=1"));

        // An account password with markup characters reaches the service escaped.
        Exec(conn, "Update EINVInfo Set N='" + BUtils.TBTEncrypt("a&<pw") + "' Where C='einv_acctp'");
        result = ServiceEINVVNPT.createAllNORVOVAN("ORD", "T2011", Sale(99000), "", "1234567893", "Công ty A", "Hà Nội", "a@b.vn", "212063", "25100701",
            conn, ref sb, 0, D, "1");
        Assert.True(result.StartsWith("OK|2|"), result);

        // A sale kept in another year's table is invoiced from that table.
        Exec(conn, "Create Table T2012 As Select * From T2011 Where 0 = 1");
        result = ServiceEINVVNPT.createAllNORVOVAN("ORD", "T2012", Sale(99000), "", "1234567893", "Công ty A", "Hà Nội", "a@b.vn", "212063", "25100701",
            conn, ref sb, 0, D, "1");
        // T2012 is an empty copy of T2011's columns; the result's number 3 follows the two
        // documents made before.
        Assert.True(result.StartsWith("OK|3|"), result + "\n" + sb);
    }

    [Fact]
    public void GetPrice412ESCTakesTheContractPriceLessItsDiscount()
    {
        Connection conn = NewSaleDatabase();
        Exec(conn,
            "Update POS Set MAR=70, Grp=80 Where I=63",
            "Insert into v_Cust2POS(I, Cust, POS, Role, CreditI, DateFrom, DateTo, PricingGrp, RiskCategory, DLevel) values(1, 100, 63, 5, 300, 0, " + (D + 86400) + ", 3, 1, 0)",
            "Insert into BOS.TT(I, C, CreditArea) values(2, '411', 5)",
            "Insert into v_Pa(I, Grp1) values(5, 20)", "Insert into MD.PGrp1(I) values(20)",
            "Insert into TPrice(I, T, D, Fin, srcID, dstID, waterID, srcClass, dstClass, waterClass, I7) values(21, 'PC1', " + (D - 7200) + ", 1, 3, 80, 5, '13110', '101015', '51111', 23000)",
            "Insert into TPrice(I, T, D, Fin, srcID, dstID, waterID, I2) values(22, 'PC8', " + (D - 7200) + ", 1, 3, 70, 5, 700)");
        string refI = "";

        // srcID 3 matches the contract's pricing group, dstID 80 the POS group and 70 its MAR, so
        // TPrice 21 gives 23000 less the PC8 discount of 700, 22300, and refI names row 21.
        Assert.Equal(22300m, Utils.getPrice412ESC(100, 63, D, 5, new Recordset { ActiveConnection = conn }, ref refI));
        Assert.Equal("21", refI);
    }

    [Fact]
    public void PlatesAndTaxCodesAreCheckedAndFormatted()
    {
        // Ten digits with a valid check, the same with a branch suffix, or twelve digits pass; a
        // wrong check digit or eight digits fail.
        Assert.True(Utils.CheckMST("1234567893"));
        Assert.True(Utils.CheckMST("1234567893-001"));
        Assert.True(Utils.CheckMST("001203004005"));
        Assert.False(Utils.CheckMST("1234567890"));
        Assert.False(Utils.CheckMST("12345678"));

        Recordset rs = null;
        string log = "", color = "", plate = "29h1 123.45";
        // Letters are upper-cased and the parts joined by dashes; ab1234 also gets colour 3, and
        // 2912 is refused.
        Assert.True(Utils.FormatBSX(ref plate, "", ref rs, ref log, ref color));
        Assert.Equal("29-H1-123.45", plate);
        plate = "ab1234";
        Assert.True(Utils.FormatBSX(ref plate, "", ref rs, ref log, ref color));
        Assert.Equal("AB-12-34|3", plate + "|" + color);
        plate = "2912";
        Assert.False(Utils.FormatBSX(ref plate, "", ref rs, ref log, ref color));
        // CheckBSX wants the dashed form, so 30A12345 without separators fails.
        Assert.True(Utils.CheckBSX("30A-123.45"));
        Assert.True(Utils.CheckBSX("30-123-NG-45"));
        Assert.False(Utils.CheckBSX("30A12345"));
    }

    [Fact]
    public void GetDueDateFollowsTheRepaymentRuleOrTheCreditPeriod()
    {
        Connection conn = NewSaleDatabase();
        Exec(conn,
            "Insert into v_Cust2POS(I, Cust, POS, Role, DateFrom, DateTo, ArmotizationRule, CPeriod) values(1, 100, '63', 5, 0, " + (D + 86400) + ", 1, 0)",
            "Insert into v_ArmRuleDetails(FK, toDate, PayDate) values(1, 5, 20), (1, 15, 25)",
            "Insert into v_Cust2POS(I, Cust, POS, Role, DateFrom, DateTo, CPeriod) values(2, 200, '63', 5, 0, " + (D + 86400) + ", 30)");
        var rs = new Recordset { ActiveConnection = conn };
        string riskCat;

        // Customer 100's rule row whose toDate covers the sale's day gives pay day 25; customer
        // 200 has no rule, so 30 credit days are added; customer 300 has no contract and gets an
        // empty string.
        Assert.Equal("25/10/2025 23:59", EGASTT.getDueDate(100, "ORD", D, "63", rs, out riskCat));
        Assert.Equal("6/11/2025 23:59", EGASTT.getDueDate(200, "ORD", D, "63", rs, out riskCat));
        Assert.Equal("", EGASTT.getDueDate(300, "ORD", D, "63", rs, out riskCat));

        // A pay day past the end of the next month falls on its last day: 30 after a January sale is 28 February.
        string januaryText = "20/1/2026 9:33";
        long january = localsetting.DateTimeParse(ref januaryText);
        Exec(conn,
            "Insert into v_Cust2POS(I, Cust, POS, Role, DateFrom, DateTo, ArmotizationRule, CPeriod) values(4, 400, '63', 5, 0, " + (january + 86400) + ", 4, 0)",
            "Insert into v_ArmRuleDetails(FK, toDate, PayDate) values(4, 5, 30)");
        Assert.Equal("28/2/2026 23:59", EGASTT.getDueDate(400, "ORD", january, "63", rs, out riskCat));
    }

    [Fact]
    public void CheckInvoiceControlBlocksTooManyInvoicesForOnePlate()
    {
        Connection conn = NewSaleDatabase();
        // Allows 2 ORD documents per plate within the 24-hour block time, warning from the first
        // (VEHICLE_MIN_TRANS 1); product 5 is placed in group 0101 under 11.
        Exec(conn,
            "Insert into MD.sysparams(C, sysvalue) values('VEHICLE_CHECK_TRANS_LIST', 'ORD'), ('VEHICLE_BLOCK_TIME', '24'), ('VEHICLE_PGRP_BLOCK_TIME', '72'), " +
            "('VEHICLE_MAX_TRANS', '2'), ('VEHICLE_MIN_TRANS', '1')",
            "Insert into v_Pa(I, Grp1) values(5, 20)", "Insert into v_Pgrp(I, C, Parent) values(20, '0101', 30)", "Insert into MD.PTOP(I, C) values(30, '11')");
        Func<long, string> sell = d => new EGASTT("212063", "25100701", conn, d).createZaltalioTransaction("ORD", 1, "T2011", Sale(99000, "30A12345"),
            "", "", "", "", "", new StringBuilder(), "1");
        var rs = new Recordset { ActiveConnection = conn };
        string msg = "";

        // Sales two hours and one hour before D pass; the third at D goes over the maximum of 2
        // and is refused with code 8.
        Assert.StartsWith("OKC|", sell(D - 7200));
        // With one sale on the plate the check passes but leaves a warning in msg.
        Assert.True(new EGASTT("212063", "25100701", conn, D).CheckInvoiceControl(ref rs, "63", "T2011", "ORD", "5", D, "", "30A12345", "1", ref msg), msg);
        Assert.StartsWith("WARNING_TO_CONTINUE^", msg);
        Assert.StartsWith("OKC|", sell(D - 3600));
        Assert.StartsWith("ERRC|8|TOO_MANY_INVOICES_FOR_SAME_VEHICLE^", sell(D));
        // A plate with no sales passes.
        Assert.True(new EGASTT("212063", "25100701", conn, D).CheckInvoiceControl(ref rs, "63", "T2011", "ORD", "5", D, "", "30B99999", "1", ref msg));
    }

    [Fact]
    public void GetVehicleTypeFromBRITETORAsksTheLoyaltyApp()
    {
        string name = "vallenex_" + Guid.NewGuid().ToString("N");
        Connection conn = Open(name);
        string[] pems = Pem.KeyPair();
        Exec(conn,
            "Insert into MD.sysparams(C, sysvalue) values('KTM_PLXID_URL_GET_TOKEN', '" + BaseUrl + "/plxid/token'), ('KTM_BRITETOR_URL_GET_VEHICLETYPE', '" + BaseUrl + "/app/vehicle-type')",
            "Insert into MD.rpttemps(C, TEMPFILE) values('KTM_PLXID_TOKEN', '" + BUtils.AyCompress("{\"username\":\"station\",\"password\":\"pw\"}") + "'), " +
            "('KTM_BRITETOR_SCKEY_GEN', '" + BUtils.AyCompress("sckey") + "'), " +
            "('KTM_PARAMS', '" + BUtils.AyCompress(new JObject { ["RSA_BRITETOR_PUBLIC_KEY_PEM"] = pems[0] }.ToString()) + "'), " +
            "('SyncBRITETORAppPrivateKey', '" + BUtils.AyCompress(pems[1]) + "')");
        ServicesStandIn.Server.Database = "Provider=SQLOledb;Database=" + name;
        ServicesStandIn.VehicleType.Vehicles["30A12345"] = 1;
        var rs = new Recordset { ActiveConnection = conn };
        string log = "", color = "", plate = "30A-123.45x";

        Assert.Equal(1, Utils.GetVehicleTypeFromBRITETOR("30A-123.45", "000012345", ref rs, ref log));
        // A plate the app does not know gets type 2.
        Assert.Equal(2, Utils.GetVehicleTypeFromBRITETOR("30A-999.99", "000012345", ref rs, ref log));
        plate = "30a12345";
        Assert.True(Utils.FormatBSX(ref plate, "000012345", ref rs, ref log, ref color));
        Assert.Equal("30-A1-2345", plate);
        // A new private key no longer pairs with the public key in KTM_PARAMS, so the lookup falls
        // back to 2 and logs the checksum failure.
        Exec(conn, "Update MD.rpttemps Set TEMPFILE='" + BUtils.AyCompress(Pem.KeyPair()[1]) + "' Where C='SyncBRITETORAppPrivateKey'");
        Assert.Equal(2, Utils.GetVehicleTypeFromBRITETOR("30A-123.45", "000012345", ref rs, ref log));
        Assert.Contains("checkSum invalid", log);
    }
}
