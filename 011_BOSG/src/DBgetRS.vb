' Loads the result of a SQL query from an ADO recordset into an in-memory array, then lets callers
' move through the rows and read values by column index or name without keeping the recordset
' open. The Open overloads run the query, call rsbuild to copy the field names and rows, and close
' the recordset. OpenCache wraps Open with a cache keyed by session schema and query text. It also
' times each query and keeps a list of slow reports whose later queries get a parallel hint.
' DBReader builds its own recordset on a connection, while DBGet wraps a recordset the caller
' supplies.
Imports ADODB

Public Class DBReaderBase
    Public EOF As Boolean
    Public rowCount As Long
    Public colCount As Integer
    Protected mRS As Recordset
    Private rst(,) As Object
    Public rowPointer As Long
    Private colnames As Hashtable
    Private colHdr() As String
    Private stmp As String

    Sub borrowrows(ByRef rows(,) As Object)
        rows = rst
    End Sub


    ''' <summary>
    ''' Copies the recordset's metadata and data into the fields that the navigation and read
    ''' members use. If a column name appears twice, Add throws and the catch ignores it, so name
    ''' lookup finds the first column with that name while colHdr keeps every name.
    ''' </summary>
    Private Sub rsbuild()
        Dim j As Integer

        colCount = mRS.Fields.Count - 1
        colnames = New Hashtable
        ReDim colHdr(colCount)
        For j = 0 To colCount
            stmp = UCase(mRS.Fields.Item(j).Name)
            Try
                colnames.Add(stmp, j)
            Catch
            End Try
            colHdr(j) = stmp
        Next
        EOF = mRS.EOF
        If Not EOF Then
            ' GetRows returns a (field, row) array, which is why reads index rst(col, row).
            ' Because UBound gives the last row index, rowCount is one less than the number of
            ' rows; for example, 3 rows give 2.
            rst = mRS.GetRows()
            rowPointer = 0
            rowCount = UBound(rst, 2)
        Else
            ' No rows: -1 means that MoveNext and Move set EOF at once.
            rowCount = -1

        End If

    End Sub


    Sub Open(ByRef qry As String)
        mRS.Open(qry)
        rsbuild()
        mRS.Close()

    End Sub

    ''' <summary>
    ''' Cached results are reused when usecache is set, or when the entry's age is below
    ''' ExpiredSeconds. A stale entry is removed and the query runs again.
    ''' </summary>
    Sub OpenCache(ByRef qry As String, ByRef ExpiredSeconds As Integer, ByRef RptId As String, ByRef RptTitle As String, ByRef usecache As Boolean)
        Dim j As Integer

        Dim s1 As String
        Dim s2 As String
        Dim Hashkey As String
        Dim ParHashkey As String
        Dim DoLoad As Boolean

        Dim URLNow As String

        Dim QTimeLimit As Long

        Dim RC As RSCache

        Dim USchema As String

        'no cache mode if expiredseconds is zero
        If ExpiredSeconds = 0 Then
            Open(qry)
            Exit Sub
        End If

        USchema = CStr(System.Web.HttpContext.Current.Session("U_Schema"))


        'find any previously passed same query
        s1 = USchema & "::" & qry
        ' Includes the schema in the key, so users on different schemas never share an entry for
        ' the same SQL.
        Hashkey = BosBase.BUtils.HashKey(s1)
        DoLoad = True
        If RPTSQLCache.ContainsKey(Hashkey) Then
            Try
                RC = RPTSQLCache(Hashkey)

                If (usecache) OrElse ((JALBEZA.localsetting.SQLgetDate() - RC.storedTime) < ExpiredSeconds) Then

                    colnames = New Hashtable
                    ReDim colHdr(RC.colCount)
                    ' These arrays are replaced by the cached references set just below.
                    ReDim rst(RC.colCount, RC.rowCount)

                    EOF = RC.EOF
                    colCount = RC.colCount
                    rowCount = RC.rowCount
                    colHdr = RC.colHdr
                    rst = RC.rst

                    rowPointer = 0
                    For j = 0 To RC.colCount
                        Try
                            colnames.Add(RC.colHdr(j), j)
                        Catch
                        End Try
                    Next

                    DoLoad = False

                Else
                    RPTSQLCache.Remove(Hashkey)
                End If

            Catch
            End Try
        End If

        If DoLoad Then

            s2 = USchema & "." & RptId
            ParHashkey = BosBase.BUtils.HashKey(s2)
            If (RPTPARALLEL30.ContainsKey(ParHashkey)) Then
                ' Replaces everything up to the end of the first "Select " with a hinted Select.
                ' For example, with "Select a from t", Len is 15 and InStr is 1, so Right keeps
                ' 15-1-6 = 8 characters, "a from t".
                qry = "Select /* + Parallel(12) */ " & Right(qry, Len(qry) - InStr(1, qry, "Select", CompareMethod.Text) - 6)
            End If


            QTimeLimit = Now.Ticks

            Open(qry)

            ' Ticks are 100 ns, so dividing by 10000 gives milliseconds. That makes the limits 5
            ' seconds to drop a report from the parallel list and 30 seconds to add one.
            QTimeLimit = (Now.Ticks - QTimeLimit) / 10000


            If RPTPARALLEL30.ContainsKey(ParHashkey) Then
                If QTimeLimit < 5000 Then
                    RPTPARALLEL30.Remove(ParHashkey)
                End If
            Else
                If QTimeLimit > 30000 Then
                    RPTPARALLEL30.Add(ParHashkey, USchema & "." & System.Web.HttpContext.Current.Session("U_Login") & "." & RptId & ":" & QTimeLimit)
                End If
            End If


            RC.EOF = EOF
            RC.colCount = colCount
            RC.rowCount = rowCount
            RC.colHdr = colHdr
            RC.rst = rst

            RC.getRidAfterSeconds = ExpiredSeconds
            RC.storedTime = JALBEZA.localsetting.SQLgetDate()
            RC.USchema = USchema
            RC.UserID = System.Web.HttpContext.Current.Session("U_Login")

            RC.QryTime = QTimeLimit
            RC.Qry = qry

            RC.rptid = RptId
            RC.rpttitle = RptTitle

            URLNow = System.Web.HttpContext.Current.Request.ServerVariables("URL") & "?" & System.Web.HttpContext.Current.Request.ServerVariables("QUERY_STRING")
            RC.rpturl = URLNow


            RPTSQLCache(Hashkey) = RC

        End If

    End Sub

    Sub Open(ByRef qry As String, ByVal maxRecs As Long)
        mRS.MaxRecords = maxRecs
        mRS.Open(qry)
        rsbuild()
        mRS.Close()

    End Sub

    Sub Open(ByRef qry As String, ByRef Conn As Connection, ByRef OraSpec As Integer)
        mRS.Open(qry, Conn, , OraSpec)
        rsbuild()
        mRS.Close()

    End Sub

    Sub MoveNext()

        ' Does not clamp, so rowPointer can pass rowCount while EOF is set.
        rowPointer += 1
        If (rowPointer > rowCount) Then
            EOF = True
        End If

    End Sub
    ''' <summary>
    ''' Clamps the pointer to the range 0..rowCount. Stepping past the end sets EOF but leaves the
    ''' pointer on the last row.
    ''' </summary>
    Sub Move(ByRef n As Integer)

        rowPointer += n
        If (rowPointer > rowCount) Then
            EOF = True
            rowPointer = rowCount
        ElseIf rowPointer < 0 Then
            rowPointer = 0
        End If

    End Sub
    Sub Movefirst()
        EOF = False
        rowPointer = 0
    End Sub

    Default Public ReadOnly Property rsvalue(ByVal row As Long, ByVal col As Integer) As Object
        Get
            rsvalue = rst(col, row)
        End Get
    End Property
    ''' <summary>
    ''' Reads column k of the current row.
    ''' </summary>
    Default Public ReadOnly Property rsvalue(ByVal k As Integer) As Object
        Get
            If EOF Then
                Throw New Exception("""Record not found (EOF)""")
            Else
                rsvalue = rst(k, rowPointer)
            End If
        End Get
    End Property

    Default Public ReadOnly Property rsvalue(ByVal col As String) As Object
        Get
            ' An unknown name finds no entry and raises the "Invalid Column Name" exception below.
            stmp = colnames.Item(UCase(col))
            If stmp = "" Then
                Throw New Exception("""Invalid Column Name""")
            End If
            If EOF Then
                Throw New Exception("""Record not found (EOF)""")
            Else
                rsvalue = rst(stmp, rowPointer)
            End If
        End Get
    End Property


    Public ReadOnly Property Name(ByVal i As Integer) As String
        Get
            Name = colHdr(i)
        End Get
    End Property

    Public Overridable Sub Close()
        colnames = Nothing
    End Sub

End Class


Public Class DBReader
    Inherits DBReaderBase

    ''' <summary>
    ''' csize is not used here.
    ''' </summary>
    Sub New(ByRef iConn As Connection, ByRef csize As Integer)
        mRS = New Recordset
        mRS.ActiveConnection = iConn
    End Sub
    Public Overrides Sub Close()
        mRS = Nothing
        MyBase.Close()
    End Sub
End Class
Public Class DBGet
    Inherits DBReaderBase

    Sub New(ByRef iRS As Recordset, ByRef csize As Integer)
        mRS = iRS
        ' A csize of zero or less leaves the recordset's CacheSize unchanged.
        If csize > 0 Then
            iRS.CacheSize = csize
        End If
    End Sub

End Class
