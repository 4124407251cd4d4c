Imports ADODB
Imports JALBEZA
Imports BOSG
Public Class FollowUpEval
    ''' <summary>
    ''' Picks the SQL to run after a save from the upper-cased table name. Tables with no case of
    ''' their own, including WSHIFTSTAFF, return followupSQL unchanged.
    ''' </summary>
    Public Function validate(ByRef RS As ADODB.Recordset, ByRef followupSQL As String, ByVal dbtab As String, ByVal oldEditID As String, ByRef tabID As String) As String
        validate = followupSQL
        Dim tabN As String
        tabN = UCase(dbtab)
        Select Case tabN
            Case "WSHIFT"
                If oldEditID = "" And frmitem("CopyStaff") = "1" Then
                    RS.Open(localsetting.QryCheckRW("Select Max(I) From WShift Where Ca='" + Replace(frmitem("Ca"), "'", "''") + "' And I<>" + tabID))
                    If Not IsDBNull(RS.Fields(0).Value) Then
                        validate = ("$WShiftStaff$FK$" + tabID + "$") & RS.Fields(0).Value
                    Else
                        validate = ""
                    End If
                    RS.Close()
                Else
                    validate = ""
                End If
            Case "MD.USERS"
                ' This runs only when an existing user is edited from tabindex U1. A second
                ' statement is appended after the separator characters, so the incoming
                ' followupSQL is kept.
                If ExtractQueryParam(frmitem("backqrystr"), "tabindex") = "U1" And oldEditID <> "" Then
                    validate = validate & "Œ¿Delete From MD.UserProfile Where U='" & Replace(oldEditID, "'", "''") & "' And POS<>'" & Replace(frmitem("POS"), "'", "''") & "' And IsDefault=1"
                End If
            Case "STAFF2POS"
                If oldEditID = "" Then
                    Dim dtTo As Long
                    ' dtTo is the day before the new dateFrom, so a start of the 10th gives the
                    ' 9th. The update ends every other Staff2POS row of the same FK whose DateTo
                    ' reaches that start. Long.Parse throws if FKVal0 is missing or not numeric.
                    dtTo = localsetting.DateParse(localsetting.AyDate(DateAdd("d", -1, ConvDate(frmitem("dateFrom")))))
                    validate = "Update Staff2POS Set dateTo=" & dtTo & " Where DateTo>=" & localsetting.DateParse(frmitem("dateFrom")) & " And FK=" & Long.Parse(ExtractQueryParam(frmitem("backqrystr"), "FKVal0")).ToString() _
                    & " And I<>" & tabID
                Else
                    validate = ""
                End If
            Case "WSHIFTSTAFF"

            Case "S212.S3CARD"
                If oldEditID <> "" Then
                    ' The query runs only for edits. Every path of this case still returns
                    ' followupSQL.
                    RS.Open(localsetting.QryCheckRW("Select I From " & dbtab & " Where EXPIRES<=" & localsetting.SQLgetDate & " And CARDSTATUS<1 And I=" & oldEditID))
                    If Not RS.EOF Then
                        validate = followupSQL
                    End If
                    RS.Close()
                End If

        End Select
    End Function
End Class
Public Class PostEval
    ''' <summary>
    ''' Runs checks after a save and returns a message for the user. The message is empty when there
    ''' is nothing to report.
    ''' </summary>
    Public Function validate(ByRef RS As ADODB.Recordset, ByVal dbtab As String, ByVal oldEditID As String) As String
        Dim sqlstr, shortKey, MasterVal As String
        Dim tabN As String
        tabN = UCase(dbtab)
        validate = ""
        Select Case tabN
            Case "MD.MENUITEM"
                ' Only the first shortcut returned by the query is reported, even if several are
                ' duplicated.
                RS.Open("select Count(I), BOSK From MD.menuitem where BOSK is not null Group by BOSK Having Count(I)>1")
                If Not RS.EOF Then
                    shortKey = RS.Fields(1).Value 'shortcut duplicated
                End If
                RS.Close()
                If shortKey <> "" Then
                    RS.Open("Select N From MD.menuitem where BOSK='" & Replace(shortkey, "'", "''") & "'")
                    ' Each menu item sharing the key adds its own "\n - name" line.
                    validate = "Warning: Shortcut [" & shortkey & "] is duplicated at menu items: "
                    Do While Not RS.EOF
                        validate = validate & "\n" & " - " & RS.Fields(0).Value & " "
                        RS.MoveNext()
                    Loop
                    RS.Close()
                End If
            Case "CFD2"
                MasterVal = Long.Parse(ExtractQueryParam(frmitem("backqrystr"), "FKVal0")).ToString()
                ' Resets the master CFD1 QTY to the sum of its CFD2 rows. The master key comes
                ' from FKVal0.
                RS.Open(localsetting.QryCheckRW("Update CFD1 Set QTY=(Select Sum(QTY) From CFD2 Where FK=" & MasterVal & ")" & " Where I=" & MasterVal))
            Case "WSHIFTSTAFF"

            Case "S212.S3CARD"
                If oldEditID <> "" Then
                    ' For an edited card that has expired with CARDSTATUS below 1, returns a
                    ' message refusing the change. Otherwise the result stays empty.
                    RS.Open(localsetting.QryCheckRW("Select I From " & dbtab & " Where EXPIRES<=" & localsetting.SQLgetDate & " And CARDSTATUS<1 And I=" & oldEditID))
                    If Not RS.EOF Then
                        validate = "Thẻ đã hết hạn sử dụng. Không được phép thay đổi thông tin!"
                    End If
                    RS.Close()
                End If
        End Select
    End Function
    ''' <summary>
    ''' Closes only when State is nonzero, so it works on an open or closed recordset.
    ''' </summary>
    Private Sub CloseRS(ByRef RS As Recordset)
        If RS.State <> 0 Then RS.Close()
    End Sub
End Class
