Imports BOSG.mdef
Imports JALBEZA
Imports JALBEZA.localsetting
Imports ADODB

Partial Public Module EvalTR

  ' E01007	1	 Mã số thuế không hợp lệ	(*)	Dựa vào file http://dn.gdt.gov.vn/CMXTTDT_DK/tracuutnnt?execution=e1s1

  Private Const c_MaxTR_i As Integer = 12
  Private Const c_TCode_E423 As String = "E423"

  ' Sub/Fun này để tương thích với mã cũ
  Private Function frmitem(ByRef item As String) As String
    Return BOSG.mdef.ReqFrmItem(item)
  End Function

  ' Dinh dang mot o trong bao cao
  Private Function frmcell(ByRef elm As String, ByRef col As String, ByRef row As String) As String
    ' Field name is built as "i" + elm + "_" + col + "__" + row, e.g. elm "01", col "2", row "3"
    ' reads field "i01_2__3".
    Return BOSG.mdef.ReqFrmItem("i" + elm + "_" + col + "__" + row)
  End Function

  ' Dinh dang mot o trong bao cao va tra ve Number
  Private Function frmcellNum(ByRef elm As String, ByRef col As String, ByRef row As String) As String
    ' CDbl throws on any text it cannot read as a number.
    Return CStr(CDbl(BOSG.mdef.RemNumSepr(BOSG.mdef.ReqFrmItem("i" + elm + "_" + col + "__" + row))))
  End Function

  ''' <summary>
  ''' The match is case-sensitive, so capital X or mixed * and x fails.
  ''' </summary>
  Private Function regexMST(ByRef strMST As String) As Boolean
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Cac bieu thuc chinh quy:
    '   MST 10 chu so kem -3 chu so                    : \b^\d{10}-\d{3}(?!\W)\b
    '   MST 10 chu so                                  : \b^\d{10}(?!\W)\b
    '   Toan dau * (1 den 14 ky tu)                    : ^[*]{1,14}$
    '   Toan chu x (1 den 14 ky tu)                    : ^[x]{1,14}$
    Return System.Text.RegularExpressions.Regex.IsMatch(strMST, "\b^\d{10}-\d{3}(?!\W)\b|\b^\d{10}(?!\W)\b|^[*]{1,14}$|^[x]{1,14}$")
  End Function

  'Kiem tra ma so khach hang
  Private Function CustomerCheck(ByRef RS As Recordset, ByRef srcID As String) As Boolean
    CustomerCheck = False
    Dim strSQL As String
    Dim strMaKH As String = ExtractCodePart(srcID)

    ' Quotes are doubled so the code stays inside the SQL literal.
    strSQL = "Select I, C, N From v_Ca Where CustomerType=1000 And C= '" + Replace(strMaKH, "'", "''") + "'"

    RS.Open(QryCheckRW(strSQL))

    ' Any returned row counts as a match.
    If Not RS.EOF Then
      CustomerCheck = True
    End If
    ' If Open throws, this Close is skipped.
    RS.Close()

    Return CustomerCheck
  End Function

End Module
