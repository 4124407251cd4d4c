Imports System.Web
Imports Xunit

Public Class ValidatorTests
    ''' <summary>
    ''' The message that both validate and validateDelete are expected to return for a row with a
    ''' non-zero sysS.
    ''' </summary>
    Private Const Preserved As String = "System-preserved record. No delete/update is permitted!"

    <Fact>
    Public Sub PreEvalPassesANewCustomer()
        ' The form posts a new customer whose code, short name and tax code all differ from the
        ' row inserted below.
        Dim RS As ADODB.Recordset = OpenPage("evalbt_", "C=KH01&ShortN=An Phát&TaxCode=0100109106")
        RS.Open("Insert into Customer (I, C, ShortN, TaxCode) values (1, 'KH02', N'Bình Minh', '0301234562')")
        ' An empty id together with -1 stands for a record being added.
        Assert.Equal("", New PreEval().validate(RS, "Customer", "", -1))
    End Sub

    <Fact>
    Public Sub SystemPreservedRowsAreNeitherChangedNorDeleted()
        Dim RS As ADODB.Recordset = OpenPage("evalbt_", "C=KH05&ShortN=X")
        HttpContext.Current.Session("DBYEAR") = "2011"
        ' Row 4 has sysS 0 and row 5 has sysS 100. Only row 5 is expected to count as preserved.
        RS.Open("Insert into Customer (I, C, ShortN, sysS) values (4, 'KH04', 'Y', 0)")
        RS.Open("Insert into Customer (I, C, ShortN, sysS) values (5, 'KH05', 'X', 100)")
        Assert.Equal(Preserved, New PreEval().validate(RS, "Customer", "5", -1))
        ' A single preserved id in the list is enough for the whole delete to be refused.
        Assert.Equal(Preserved, New PreEval().validateDelete(RS, "Customer", "4,5"))
        Assert.Equal("", New PreEval().validateDelete(RS, "Customer", "4"))
    End Sub

    <Fact>
    Public Sub CompanyCodesAreThreeDigitsFrom100()
        ' The cases run in the order the checks are expected to apply. A two-character code fails
        ' on length before digits are checked, "1A3" fails the digit check, and "099" fails the
        ' lower bound of 100.
        For Each c As KeyValuePair(Of String, String) In {
                New KeyValuePair(Of String, String)("12", "Mã công ty nội bộ phải là 3 ký tự số"),
                New KeyValuePair(Of String, String)("1A3", "Mã công ty nội bộ phải là số"),
                New KeyValuePair(Of String, String)("099", "Mã công ty nội bộ phải bắt đầu từ số 100"),
                New KeyValuePair(Of String, String)("123", "")}
            ' NewRequest replaces the form each time round, so every case sees only its own C.
            NewRequest("C=" & c.Key)
            ' An unopened Recordset is enough, so these checks are expected to need no database.
            Assert.Equal(c.Value, New PreEval().validate(New ADODB.Recordset, "MD.COMPANY", "", -1))
        Next
    End Sub

    <Fact>
    Public Sub CustomersNeedAValidTaxCodeAndUnusedNames()
        Dim RS As ADODB.Recordset = OpenPage("evalbt_", "C=KH01&ShortN=An&TaxCode=0100109107")
        RS.Open("Insert into Customer (I, C, ShortN) values (2, 'KH02', N'Bình Minh')")
        RS.Open("Insert into MD.Customer (I, C, ShortN, TaxCode) values (9, 'KH09', N'Đông Á', '0301234562')")
        ' This tax code differs from the 0100109106 accepted in the first test only in its last
        ' digit, and it is refused with the TAXCODE_NOT_VALID^ prefix.
        Assert.StartsWith("TAXCODE_NOT_VALID^", New PreEval().validate(RS, "Customer", "", -1))

        ' A valid tax code followed by a "-001" suffix is accepted.
        HttpContext.Current.Request.Form("TaxCode") = "0100109106-001"
        Assert.Equal("", New PreEval().validate(RS, "Customer", "", -1))
        ' The lower-case "bình minh" still clashes with the stored "Bình Minh", so the name
        ' comparison ignores case.
        HttpContext.Current.Request.Form("ShortN") = "bình minh"
        Assert.Equal("Tên tắt bình minh đã tồn tại.", New PreEval().validate(RS, "Customer", "", -1))
        ' A short name containing an apostrophe is expected to pass without error.
        HttpContext.Current.Request.Form("ShortN") = "An's"
        Assert.Equal("", New PreEval().validate(RS, "Customer", "", -1))
        ' ShortN is reset first so that the name check cannot be what fails here.
        HttpContext.Current.Request.Form("ShortN") = "An"
        ' The lower-case "kh09" is expected to clash with KH09 in MD.Customer, the industry-wide
        ' catalogue.
        HttpContext.Current.Request.Form("C") = "kh09"
        Assert.Equal("Mã khách kh09 đã được sử dụng tại danh mục toàn ngành!", New PreEval().validate(RS, "Customer", "", -1))
        HttpContext.Current.Request.Form("TaxCode") = "0301234562"
        ' The same tax code passed in the first test, where it belonged to a row of Customer.
        ' Validating against MD.Customer is what turns it into a duplicate.
        Assert.Equal("Khách hàng có mã số thuế: 0301234562 đã tồn tại. Vui lòng nhập lại mã số thuế!", New PreEval().validate(RS, "MD.Customer", "", -1))
    End Sub

    <Fact>
    Public Sub ShiftsAndStationsInUseAreNotDeleted()
        Dim RS As ADODB.Recordset = OpenPage("evalbt_")
        HttpContext.Current.Session("DBYEAR") = "2011"
        ' A transaction row uses shift 3, so shift 3 counts as in use.
        RS.Open("Insert into T2011 (I, WShift) values (1, 3)")
        Assert.Equal("Không cho phép xóa ca đã phát sinh giao dịch", New PreEval().validateDelete(RS, "WSHIFT", "2,3"))
        ' A fresh Recordset on the same connection is used. Without shift 3 in the list, the
        ' delete passes.
        Assert.Equal("", New PreEval().validateDelete(New ADODB.Recordset With {.ActiveConnection = RS.ActiveConnection}, "WSHIFT", "2"))
        ' POS ids 1000 and 999 are expected to be refused as built-in records.
        Assert.Equal("This is system built-in record. Cannot be deleted", New PreEval().validateDelete(RS, "POS", "1000,999"))
        HttpContext.Current.Session("U_POS") = "1"
        ' Shift 3 belongs to POS 1, the session's U_POS. Its staff rows may be deleted even though
        ' the shift has transactions.
        RS.Open("Insert into WShift (I, POS, WDate) values (3, 1, 1000)")
        RS.Open("Insert into WShiftStaff (I, FK) values (1, 3)")
        RS.Open("Insert into WShiftStaff (I, FK) values (2, 3)")
        Assert.Equal("", New PreEval().validateDelete(RS, "WSHIFTSTAFF", "1,2"))
    End Sub

    <Fact>
    Public Sub FollowUpOfANewShiftCopiesTheStaffOfTheLastShift()
        ' The form asks for shift type Ca 1 and for the staff to be copied.
        Dim RS As ADODB.Recordset = OpenPage("evalbt_", "Ca=1&CopyStaff=1")
        RS.Open("Insert into WShift (I, Ca) values (3, 1)")
        RS.Open("Insert into WShift (I, Ca) values (4, 2)")
        Dim followup As String = ""
        ' For the new shift 7, the expected follow-up copies WShiftStaff rows keyed by FK from
        ' shift 3. Shift 3 has Ca 1 like the form, while the later shift 4 has Ca 2.
        Assert.Equal("$WShiftStaff$FK$7$3", New FollowUpEval().validate(RS, followup, "WShift", "", "7"))
        ' When an existing shift (id 3) is edited, no follow-up is produced.
        Assert.Equal("", New FollowUpEval().validate(RS, followup, "WShift", "3", "3"))
        ' No earlier shift has Ca 5, so there is nothing to copy.
        HttpContext.Current.Request.Form("Ca") = "5"
        Assert.Equal("", New FollowUpEval().validate(RS, followup, "WShift", "", "7"))
    End Sub

    <Fact>
    Public Sub PostEvalWarnsOfADuplicateMenuShortcut()
        Dim RS As ADODB.Recordset = OpenPage("evalbt_")
        RS.Open("Insert into MD.menuitem (I, N, BOSK) values (1, N'Hóa đơn', 'F2')")
        RS.Open("Insert into MD.menuitem (I, N, BOSK) values (2, N'Phiếu thu', 'F3')")
        ' With distinct shortcuts F2 and F3, validation returns an empty string.
        Assert.Equal("", New PostEval().validate(RS, "MD.MenuItem", "2"))
        RS.Open("Insert into MD.menuitem (I, N, BOSK) values (3, N'Phiếu chi', 'F2')")
        ' Item 3 reuses F2, so the warning lists the names of both F2 items. "\n" is two literal
        ' characters, because VB strings have no escapes.
        Assert.Equal("Warning: Shortcut [F2] is duplicated at menu items: \n - Hóa đơn \n - Phiếu chi ", New PostEval().validate(RS, "MD.MenuItem", "3"))
    End Sub

    <Fact>
    Public Sub OnlyTheShiftLeaderOrRoleAEditsAShift()
        Dim RS As ADODB.Recordset = OpenPage("evalbt_")
        ' Shift 5 is led by staff NV01.
        RS.Open("Insert into WShift (I, Ca, WMan) values (5, 1, 'NV01')")
        Dim session As SessionState.HttpSessionState = HttpContext.Current.Session
        session("U_Staff") = "NV01"
        Assert.Equal("", New EditItemEval().validate(RS, "WShift", "5"))
        session("U_Staff") = "NV02"
        Assert.Equal("Không cho phép sửa ca người khác", New EditItemEval().validate(RS, "WShift", "5"))
        ' U_ROLES holds roles between semicolons. Role A lets NV02 edit the shift that NV02 was
        ' just refused.
        session("U_ROLES") = ";A;"
        Assert.Equal("", New EditItemEval().validate(RS, "WShift", "5"))
    End Sub
End Class
