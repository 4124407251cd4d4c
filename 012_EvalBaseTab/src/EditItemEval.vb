' Helpers for reading posted form values, resolving them to record IDs, and checking tax codes,
' plus an edit guard. EditItemEval.validate is called with the table being edited and the record
' ID; it runs a per-table query on the caller's recordset. It returns an empty string when the
' edit may go ahead, or a message explaining why it is refused.
Imports JALBEZA
Imports BOSG
Imports System.Text.RegularExpressions
Imports System.Web

Public Module utils1
    Function frmitem(ByRef item As String) As String
        Return mdef.ReqFrmItem(item)
    End Function
    Function cellitem(ByRef linenumber As Integer, ByRef col As Integer) As String
        Return mdef.ReqFrmItem("cell" & linenumber & col)
    End Function
    Function frmitem(ByRef RS As ADODB.Recordset, ByRef dbtab As String, ByRef item As String) As String
        Return mdef.GetSQLVal(RS, "Select I From " & dbtab _
                              & " Where C='" & Replace(mdef.ExtractCodePart(frmitem(item)), "'", "''") & "'")
    End Function
    Function cellitem(ByRef RS As ADODB.Recordset, ByRef dbtab As String, ByRef linenumber As Integer, ByRef col As Integer) As String
        Dim t As String
        t = "cell" & linenumber & col
        Return mdef.GetSQLVal(RS, "Select I From " & dbtab _
                              & " Where C='" & Replace(mdef.ExtractCodePart(frmitem(t)), "'", "''") & "'")
    End Function
    ''' <summary>
    ''' Accepts 10 digits, 10 digits plus "-" and 3 digits, or 1 to 14 "*" or lowercase "x". A null
    ''' input makes IsMatch throw, which is caught and returns False.
    ''' </summary>
    Function regexMST(ByRef strMST As String) As Boolean
        Try
            ' Lấy điều kiện lọc MST đơn vị
            Return Regex.IsMatch(strMST, "\b^\d{10}-\d{3}(?!\W)\b|\b^\d{10}(?!\W)\b|^[*]{1,14}$|^[x]{1,14}$")
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Function GetInt(ByVal ss As Char) As Integer
        Dim i As Integer = 0
        ' Subtracts the character code of "0", so digits map to 0–9; other characters are not
        ' rejected and give other values.
        i = Convert.ToInt32(ss) - 48
        Return i
    End Function
    Public Function CheckTaxcode(ByVal taxcode As String) As Boolean
        If taxcode.Length = 14 OrElse taxcode.Length = 10 Then
        Else
            Return False
        End If
        If taxcode.Length = 14 Then
            If taxcode(10) <> "-" Then
                Return False
            End If
        End If
        Dim ln As Integer = taxcode.Length
        If Char.IsNumber(taxcode(ln - 1)) AndAlso Char.IsNumber(taxcode(ln - 2)) AndAlso Char.IsNumber(taxcode(ln - 3)) Then
        Else
            Return False
        End If
        ' The first nine digits are weighted 31, 29, 23, 19, 17, 13, 7, 5, 3. For example,
        ' "0000000017" gives chksum 3 and checkdigit 7, which matches the tenth digit.
        Dim chksum As Integer = GetInt(taxcode(0)) * 31 + GetInt(taxcode(1)) * 29 + GetInt(taxcode(2)) * 23 + GetInt(taxcode(3)) * 19 + GetInt(taxcode(4)) * 17 + GetInt(taxcode(5)) * 13 + GetInt(taxcode(6)) * 7 + GetInt(taxcode(7)) * 5 + GetInt(taxcode(8)) * 3
        ' Mod binds before subtraction, so the result lies in 0–10. A remainder of 0 gives 10,
        ' which no digit can match.
        Dim checkdigit As Integer = 10 - chksum Mod 11
        If Math.Abs(checkdigit) = GetInt(taxcode(9)) Then
            Return True
        End If
        Return False
    End Function
End Module
Public Class EditItemEval
    Function validate(ByRef RS As ADODB.Recordset, ByVal dbtab As String, ByVal EditID As String) As String
        validate = ""
        ' The match is case-insensitive, and WSHIFTSTAFF deliberately has no checks.
        Select Case UCase(dbtab)
            Case "WSHIFT"
                ' Only existing records are checked. CLng throws if EditID is not numeric.
                If EditID <> "" Then
                    RS.Open(localsetting.QryCheckRW("Select Wman From WShift Where I=" & CLng(EditID) & " And WMan='" & Replace(CStr(HttpContext.Current.Session("U_Staff")), "'", "''") & "'"))
                    If RS.EOF Then
                        ' A shift owned by another staff member can still be edited by users with
                        ' role "A".
                        If Not (mdef.isUserRole("A")) Then
                            validate = "Không cho phép sửa ca người khác"
                        End If
                    End If
                    RS.Close()
                End If
            Case "WSHIFTSTAFF"
            Case "S212.S3CARD"
                If EditID <> "" Then
                    ' Editing is refused when the card's expiry is at or before the current
                    ' database date and CARDSTATUS is below 1.
                    RS.Open(localsetting.QryCheckRW("Select I From " + dbtab + " Where EXPIRES<=" & localsetting.SQLgetDate() & " And CARDSTATUS<1 And I=" & CLng(EditID)))
                    If Not RS.EOF Then
                        validate = "Thẻ đã hết hạn sử dụng. Không được phép thay đổi thông tin!"
                    End If
                    RS.Close()
                End If
        End Select
    End Function
End Class
