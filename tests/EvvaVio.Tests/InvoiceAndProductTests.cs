/*
 * Each test drives the running station through the shared Station of the "station" collection. It
 * feeds a pump log or seeds Zaltalio, sends a named action from the registered client Pos1, and
 * checks the returned ResponseBase together with the StationCache entry or rows the action should
 * change. Rows and cache entries a test adds stay visible to later tests, so each test uses its
 * own ids, such as 3001 and 3101.
 */
using System.Collections.Generic;
using System.Linq;
using EvvaVio.Model.Communicate;
using EvvaVio.Model.Transaction;
using EvvaVio.Utils;
using Newtonsoft.Json.Linq;
using ServicesStandIn;
using Xunit;

/// <summary>
/// The cached invoice details, tax and customer lookups, the shift's other goods and plate
/// recognition, sent by a registered POS client.
/// </summary>
[Collection("station")]
public class InvoiceAndProductTests
{
    private readonly Station station;

    public InvoiceAndProductTests(Station station)
    {
        this.station = station;
    }

    /// <summary>
    /// Converts the response's Data into a JObject so that nested fields can be read by name.
    /// JObject.FromObject throws if Data does not serialize to a JSON object.
    /// </summary>
    private static JObject Data(ResponseBase response) => JObject.FromObject(response.Data);

    [Fact]
    public void InvoiceDetailsAreSavedReadAndRemovedForAPumpLog()
    {
        station.PumpLog("3001", 1, 46000, 2);
        // The pump log reaches the cache asynchronously, so the test polls until 3001 is cached
        // before saving invoice info for it.
        Assert.True(Station.Eventually(() => StationCache(("3001")) != null));
        var saved = Data(station.Send(station.Pos1, "SaveInvoiceInfo", new { TxnId = "3001", TaxInfo = new { TaxNumber = "0101234567", Name = "Công ty B" } }));
        Assert.True((bool)saved["success"]);
        Assert.True(StationCache("3001").HasInvoiceInfo);
        Assert.Equal("0101234567", (string)Data(station.Send(station.Pos1, "GetInvoiceInfo", "3001"))["data"]["TaxInfo"]["TaxNumber"]);

        // RemoveInvoiceInfo answers a bare bool: true while there is invoice info to remove, and
        // false on the second call once it is gone. GetInvoiceInfo then reports success false.
        Assert.True((bool)station.Send(station.Pos1, "RemoveInvoiceInfo", "3001").Data);
        Assert.False(StationCache("3001").HasInvoiceInfo);
        Assert.False((bool)Data(station.Send(station.Pos1, "GetInvoiceInfo", "3001"))["success"]);
        Assert.False((bool)station.Send(station.Pos1, "RemoveInvoiceInfo", "3001").Data);
    }

    [Fact]
    public void TaxCodesComeFromTheSalesHistoryAndCustomersFromTheMasterData()
    {
        station.Execute(station.Zaltalio,
            "Insert into T2011 (I, B, ET, I13, I14, I15, I17, SysD) values (3101, 31, 3, 'Công ty C', '0109876543', 'Hà Nội', 'c@x.vn', " + Station.Now + ")",
            "Insert into MD.Customer (I, TaxCode, N, Address, Nationality, EStatus) values (80, '0101234567', 'Công ty B', 'Huế', 'b@x.vn', 1), (81, '0107777777', 'Công ty D', 'Vinh', '', 0)");

        // The search value 98765 is only part of the stored tax number 0109876543, yet it finds
        // the sales-history row, returned with the I13 name and I17 email.
        var found = JArray.FromObject(station.Send(station.Pos1, "GetTaxCode", new { Value = "98765" }).Data);
        Assert.Equal("0109876543|Công ty C|c@x.vn", string.Join("|", found[0]["TaxNumber"], found[0]["OrgName"], found[0]["EmailAddress"]));

        var customer = Data(station.Send(station.Pos1, "GetCustomerWithId", "80"));
        Assert.Equal("0101234567|Công ty B|Huế|b@x.vn", string.Join("|", customer["TaxNumber"], customer["Name"], customer["Address"], customer["EmailAddress"]));
        // Customer 81 has EStatus 0, and GetCustomerWithId answers null Data for it rather than an
        // error.
        Assert.Null(station.Send(station.Pos1, "GetCustomerWithId", "81").Data);
    }

    [Fact]
    public void GetOtherProductListsTheShiftsGoodsWithTheirPriceButNotFuel()
    {
        // Both products are sold in shift 7 and priced an hour ago, at 120000 and 23000. Only
        // their group differs: 30 with parent '3' versus 11 with parent '1'. Only LUB01 of group
        // 30 is listed.
        station.Execute(station.Zaltalio,
            "Update POS Set EStatus = 1",
            "Insert into MD.PGrp1 (I, C, N, Parent) values (30, 'G30', 'Dầu nhờn', '3'), (11, 'G11', 'Xăng dầu', '1')",
            "Insert into MD.P (I, C, N, Grp1, PStatus, ConvFactor) values (7, 'LUB01', 'Dầu nhớt 1L', 30, 1, 1), (8, 'XANG', 'Xăng', 11, 1, 1)",
            "Insert into TPrice (T, D, Fin, SrcID, dstID, waterID, I7) values ('PC1', " + (Station.Now - 3600) + ", 1, -1, 10, 7, 120000), ('PC1', " + (Station.Now - 3600) + ", 1, -1, 10, 8, 23000)",
            "Insert into T2011 (I, T, ET, WShift, dstId, waterID) values (3201, 'WS1', 1, 7, 1, 7), (3202, 'WS1', 1, 7, 1, 8)");

        var products = JArray.FromObject(station.Send(station.Pos1, "GetOtherProduct").Data).ToObject<List<Product>>();
        // Joining code and price into one sequence checks both values and that exactly one product
        // came back.
        Assert.Equal(new[] { "LUB01:120000" }, products.Select(p => p.ProductCode + ":" + p.Price));
    }

    [Fact]
    public void RecognizeLicensePlateAnswersThePlateOfTheImage()
    {
        Plate.Start();
        // Plate.Images keys the bare base64 body, so the request's data-URL prefix must be
        // stripped before the lookup for this plate to be found.
        Plate.Images["aW1hZ2U="] = "30A12345";
        var plates = JArray.FromObject(station.Send(station.Pos1, "RecognizeLicensePlate", new { ImageBase64 = "data:image/jpeg;base64,aW1hZ2U=" }).Data);
        Assert.Equal("30A12345", (string)plates[0]["Plate"]);

        // A valid base64 body with no registered plate gives LicensePlateNotFound, while text that
        // is not base64 gives LicensePlateInvalidImage.
        Assert.Equal(Response.LicensePlateNotFound.Code, station.Send(station.Pos1, "RecognizeLicensePlate", new { ImageBase64 = "b3RoZXI=" }).Code);
        Assert.Equal(Response.LicensePlateInvalidImage.Code, station.Send(station.Pos1, "RecognizeLicensePlate", new { ImageBase64 = "not base64!" }).Code);
    }

    /// <summary>
    /// Reads the pump log cached under the transaction id; the tests poll it against null until the
    /// log has arrived.
    /// </summary>
    private static PumpLog StationCache(string txnId) => EvvaVio.Config.StationCache.Instance().Get<PumpLog>(txnId);
}
