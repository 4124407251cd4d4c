Imports System.Security.Cryptography

''' <summary>
''' Shared by the loyalty tests: RSA key pairs written as PEM (public: SubjectPublicKeyInfo,
''' private: PKCS#1), new stand-in databases, and the services stand-in's base URL.
''' </summary>
Public Module LoyaltyFixture
    Public ReadOnly BaseUrl As String = ServicesStandIn.Server.Start()
    ''' <summary>Two key pairs: (public, private) of A, then of B.</summary>
    Public ReadOnly Keys As String() = MakeKeys()

    Private Function MakeKeys() As String()
        Dim pems As New List(Of String)
        For i As Integer = 1 To 2
            Using rsa As New RSACryptoServiceProvider(1024)
                Dim p As RSAParameters = rsa.ExportParameters(True)
                Dim rsaOid As Byte() = {&H2A, &H86, &H48, &H86, &HF7, &HD, &H1, &H1, &H1}
                Dim pkcs1 As Byte() = Der(&H30, Int(p.Modulus), Int(p.Exponent))
                pems.Add(Pem("PUBLIC KEY", Der(&H30, Der(&H30, Der(&H6, rsaOid), Der(&H5)), Der(&H3, {0}, pkcs1))))
                pems.Add(Pem("RSA PRIVATE KEY", Der(&H30, Int({0}), Int(p.Modulus), Int(p.Exponent), Int(p.D), Int(p.P), Int(p.Q), Int(p.DP), Int(p.DQ), Int(p.InverseQ))))
            End Using
        Next
        Return pems.ToArray()
    End Function

    Private Function Int(value As Byte()) As Byte()
        Return If(value(0) >= &H80, Der(&H2, {0}, value), Der(&H2, value))
    End Function

    Private Function Der(tag As Byte, ParamArray parts As Byte()()) As Byte()
        Dim content As Byte() = parts.SelectMany(Function(b) b).ToArray()
        Dim n As Integer = content.Length
        Dim header As New List(Of Byte) From {tag}
        If n < &H80 Then
            header.Add(CByte(n))
        ElseIf n < &H100 Then
            header.AddRange({&H81, CByte(n)})
        Else
            header.AddRange({&H82, CByte(n >> 8), CByte(n And &HFF)})
        End If
        Return header.Concat(content).ToArray()
    End Function

    Private Function Pem(label As String, der As Byte()) As String
        Return "-----BEGIN " & label & "-----" & vbLf & Convert.ToBase64String(der, Base64FormattingOptions.InsertLineBreaks) & vbLf & "-----END " & label & "-----"
    End Function

    ''' <summary>A new stand-in database (all of db/) under the given prefix.</summary>
    Public Function NewDatabase(prefix As String) As ADODB.Connection
        Dim conn As New ADODB.Connection
        conn.Open("Provider=SQLOledb;Server=localhost;Database=" & prefix & "_" & Guid.NewGuid().ToString("N"))
        Return conn
    End Function

    Public Sub Exec(conn As ADODB.Connection, sql As String)
        Dim rs As New ADODB.Recordset With {.ActiveConnection = conn}
        rs.Open(sql)
    End Sub

    ''' <summary>MD.sysparams rows from name/value pairs.</summary>
    Public Sub SetParams(conn As ADODB.Connection, ParamArray pairs As String())
        For i As Integer = 0 To pairs.Length - 1 Step 2
            Exec(conn, "Insert into MD.sysparams (C, sysvalue) values('" & pairs(i) & "', '" & pairs(i + 1) & "')")
        Next
    End Sub

    ''' <summary>An MD.RPTTEMPS text, stored compressed as the code reads it.</summary>
    Public Sub SetRptTemp(conn As ADODB.Connection, name As String, text As String)
        Exec(conn, "Insert into MD.RPTTEMPS (C, TEMPFILE) values('" & name & "', '" & BosBase.BUtils.AyCompress(text) & "')")
    End Sub

    ''' <summary>
    ''' A back-office database set up for the loyalty app: URLs at the stand-in, its login, and the
    ''' key pair (public key of pair publicOf, private key of pair A, which the stand-in checks with).
    ''' It becomes the stand-in's database.
    ''' </summary>
    Public Function AppDatabase(prefix As String, Optional publicOf As Integer = 0) As ADODB.Recordset
        Dim conn As ADODB.Connection = NewDatabase(prefix)
        SetParams(conn, "BRITETOR_APP_SERVICE_URL_AUTH", BaseUrl & "/app/token", "BRITETOR_APP_USR", "pos01", "BRITETOR_APP_PWD", "secret",
                  "BRITETOR_APP_CLIENT_ID", "station", "BRITETOR_APP_GRANT_TYPE", "password", "BRITETOR_APP_TIMEOUT", "5000",
                  "BRITETOR_APP_URL_GET_ORDER_FUEL", BaseUrl & "/app/orders", "BRITETOR_APP_SERVICE_URL_SEND_ORDER_NOTIFY", BaseUrl & "/app/orders/notify",
                  "BRITETOR_APP_SERVICE_URL_SEND_PAYMENT_NOTIFY", BaseUrl & "/app/notify/payment")
        SetRptTemp(conn, "SyncBRITETORAppPublicKey", Keys(publicOf * 2))
        SetRptTemp(conn, "SyncBRITETORAppPrivateKey", Keys(1))
        ServicesStandIn.Server.Database = conn.ConnectionString
        Return New ADODB.Recordset With {.ActiveConnection = conn}
    End Function
End Module
