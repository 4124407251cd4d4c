using System;
using System.Numerics;
using ADODB;
using Common.Model;
using Common.Utilities;
using ServerManager;
using ServerManager.Controller;
using ServerManager.Models;
using ServicesStandIn;
using Xunit;

/// <summary>
/// CMDPaymentResult.UsePointHandle, a public call that no command routes, called as the service would
/// with its station configuration, on the station and pump databases of the running host.
/// </summary>
[Collection("server")]
public class PaymentResultTests
{
    public PaymentResultTests(Host host)
    {
        SocketManager.threadWriteToFile = new ThreadWriteToFile();
        SocketManager.dbConfig = new DbConfig { POSC = "212063", POSNAME = "CHXD 63" };
        SocketManager.serverConfig = new ServerConfig { createTransactionYourSelf = true };
        SocketManager.StationCode = "212063";
        DBUtils.connectionString = "Provider=SQLOLEDB;" + Host.Zaltalio;
        DBUtils.connectionStringAgas = "Provider=SQLOLEDB;" + Host.Agas;
    }

    [Fact]
    public void UsePointHandleSpendsThePointsAndMakesTheRewardDocument()
    {
        Loyalty.Members["M1501"] = new LoyaltyMember { Points = 100000, VoucherPoints = 22000 };
        // The 44000 paid is 2 litres at 22000, matching the unit log below.
        Host.Execute(Host.Agas, "Insert into PayLog (TxnId, T, PayAmt, PayPrice, WSId, ProductId, TrType) values ('1501', '9', 44000, 22000, 'CA1-2', '0800001', '701')");
        var station = new Connection();
        station.Open(DBUtils.connectionString, "", "", -1);
        var request = new AmountRequest
        {
            txnid = new BigInteger(1501), requestid = "R1501", plxid = "M1501", trantype = "9", productcode = "0800001", amount = 44000, remainingamount = 44000, point = 44000, cardno = "C1"
        };
        var unitLog = new UnitLog { ProductId = 5, PumpId = 1, RetQty = 2, SalePrice = 22000, RetAmt = 44000, WShiftCode = "CA1-2", StartTime = Host.Now, RetTime = Host.Now };

        CMDPaymentResult.UsePointHandle(station, new Recordset { ActiveConnection = station }, request, unitLog, 22000, "30A12345", DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss"), "1", "", 0, "", new PLXIDInfo { plxid = "M1501" });

        // 22000 voucher and 22000 reward points spent, 44 earned on the 44000.
        Assert.Equal("0|78044", Loyalty.Members["M1501"].VoucherPoints + "|" + Loyalty.Members["M1501"].Points);
        // Only the 22000 paid in reward points gets the 701 document; the voucher part waits as a
        // 416 line with pay method 8.
        Assert.Equal("701:22000", Host.Scalar(Host.Zaltalio, "Select T || ':' || Dispamt From T2011 Where ET = 3 And B In (Select ZaltalioRefId From SaleLog Where TxnId = 1501)"));
        Assert.Contains("416:8:22000", Host.Scalar(Host.Zaltalio, "Select group_concat(TRType || ':' || PayMethod || ':' || PayAmt) From SaleLog_Prepare Where TxnID = '1501'").ToString());
    }
}
