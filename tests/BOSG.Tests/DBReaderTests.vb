Imports Xunit

''' <summary>
''' Checks that DBReader and DBGet load a query's rows into memory and return values by column name
''' or index. It also checks that OpenCache reuses a cached result under the same key while the
''' cache time lasts.
''' </summary>
Public Class DBReaderTests
    <Fact>
    Public Sub RowsAreReadIntoMemoryByNameAndIndex()
        Dim RS As ADODB.Recordset = OpenPage("bosg_")
        RS.Open("Insert into POS (I, C, EStatus) values (1, 'A', 1)")
        RS.Open("Insert into POS (I, C, EStatus) values (2, 'B', 0)")
        Dim r As New DBReader(CType(RS.ActiveConnection, ADODB.Connection), 10)
        r.Open("Select I, C As Code From POS Order By I")
        ' rowCount is the last row's index: two rows give 1 and an empty result gives -1.
        Assert.Equal(1L, r.rowCount)
        Assert.Equal("CODE", r.Name(1))
        Assert.Equal("A", r("code"))
        Assert.Equal(1L, r(0))
        Assert.Equal("B", r(1L, 1))
        r.MoveNext()
        Assert.Equal("B", r("Code"))
        r.MoveNext()
        Assert.True(r.EOF)
        Assert.Equal("""Record not found (EOF)""", Assert.Throws(Of Exception)(Function() r("Code")).Message)
        Assert.Equal("""Invalid Column Name""", Assert.Throws(Of Exception)(Function() r("N")).Message)

        Dim g As New DBGet(RS, 100)
        ' The second argument limits the rows kept: with 1, a single row loads and rowCount is 0.
        g.Open("Select I From POS Order By I", 1)
        Assert.Equal(0L, g.rowCount)
        g.Open("Select I From POS Where I>5")
        Assert.True(g.EOF)
        Assert.Equal(-1L, g.rowCount)
    End Sub

    <Fact>
    Public Sub OpenCacheServesTheSecondCallFromTheCache()
        Dim RS As ADODB.Recordset = OpenPage("bosg_")
        RS.Open("Insert into POS (I, C, EStatus) values (1, 'A', 1)")
        Dim first As New DBGet(RS, 100)
        first.OpenCache("Select C From POS", 600, "R1", "POS list", False)
        RS.Open("Insert into POS (I, C, EStatus) values (2, 'B', 1)")

        Dim second As New DBGet(RS, 100)
        second.OpenCache("Select C From POS", 600, "R1", "POS list", False)
        ' The same key "R1" within the cache time of 600 returns the one cached row, so the B
        ' inserted later isn't seen; a time of 0 queries again.
        Assert.Equal(0L, second.rowCount)
        Dim fresh As New DBGet(RS, 100)
        fresh.OpenCache("Select C From POS", 0, "R1", "POS list", False)
        Assert.Equal(1L, fresh.rowCount)
    End Sub
End Class
