Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Runs the database calls of cls_PelnotraCommonFunction against the SqlServer module, which
''' listens on a loopback port with the M_90_消費税 script loaded into a temporary SQLite file. The
''' server is started once, when the shared Connection is first initialized, and every test's icf
''' reuses that connection string. Tables created by one test therefore stay in the file for later
''' tests. Expected message boxes are read through Shown, where Nothing means that no box appeared.
''' </summary>
Public Class DatabaseTests
    Private Shared ReadOnly Connection As String = StartStandIn()
    Private ReadOnly icf As New cls_PelnotraCommonFunction() With {.ConectionString = Connection}

    ''' <summary>
    ''' Binding to port 0 makes the system choose an unused port, which is read back and then
    ''' released for the caller to use.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    ' The SQL Server stand-in of stubs/ on a free loopback port, with the schema of src/ loaded.
    Private Shared Function StartStandIn() As String
        Dim port As Integer = FreePort()
        ' The port goes into the String array as text. The script is looked up in the folder that
        ' AppPath returns, next to the library.
        Dim args() As String = {port, IO.Path.GetTempFileName(), IO.Path.Combine(New cls_PelnotraCommonFunction().AppPath, "M_90_消費税.sql")}
        Dim server As New Threading.Thread(Sub() SqlServer.Main(args)) With {.IsBackground = True}
        server.Start()
        ' Polls up to 100 times, 100 ms apart, which is about ten seconds in all, until a
        ' connection is accepted.
        For attempt As Integer = 1 To 100
            Try
                Using New TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        Return "Server=127.0.0.1," & port & ";Database=pelnotra;User ID=sa;Password=x"
    End Function

    ''' <summary>
    ''' At 10%, a price of 1235 gives 123.5 in tax, which is 123 truncated or 124 rounded. At 8%,
    ''' 1250 including tax holds 1250×8/108 ≈ 92.59. The 2019-09-30 and 2019-10-01 rows show that
    ''' the new rate applies from the revision day itself.
    ''' </summary>
    <Theory>
    <InlineData(20200101, 1235, cls_PelnotraCommonFunction.税込区分.外消費税, cls_PelnotraCommonFunction.端数処理.切捨, 123)>
    <InlineData(20200101, 1235, cls_PelnotraCommonFunction.税込区分.外消費税, cls_PelnotraCommonFunction.端数処理.四捨五入, 124)>
    <InlineData(20150101, 1250, cls_PelnotraCommonFunction.税込区分.内消費税, cls_PelnotraCommonFunction.端数処理.切捨, 92)>
    <InlineData(20150101, 1250, cls_PelnotraCommonFunction.税込区分.内消費税, cls_PelnotraCommonFunction.端数処理.四捨五入, 93)>
    <InlineData(20200101, 1100, cls_PelnotraCommonFunction.税込区分.内消費税, cls_PelnotraCommonFunction.端数処理.切捨, 100)>
    <InlineData(20190930, 1000, cls_PelnotraCommonFunction.税込区分.外消費税, cls_PelnotraCommonFunction.端数処理.切捨, 80)>
    <InlineData(20191001, 1000, cls_PelnotraCommonFunction.税込区分.外消費税, cls_PelnotraCommonFunction.端数処理.切捨, 100)>
    Public Sub 消費税は計算日の税率で(ByVal day As Integer, ByVal amount As Double, ByVal kind As Integer, ByVal rounding As Integer, ByVal expected As Integer)
        Assert.Null(Shown(Sub() Assert.Equal(expected, icf.Calc_消費税(day, amount, kind, rounding))))
    End Sub

    <Fact>
    Public Sub 消費税は税率も接続文字列も無ければ0()
        ' A day before the first revision row finds no rate, so the call shows an error box and
        ' returns 0.
        Assert.Equal({"エラー", "税率が見つかりません[計算日=19890331"}, Shown(Sub() Assert.Equal(0, icf.Calc_消費税(19890331, 1000))))
        Dim blank As New cls_PelnotraCommonFunction() With {.ConectionString = ""}
        ' An empty connection string is reported from Get_税率 without any connection being tried,
        ' and the tax is again 0.
        Assert.Equal({"Class_ICF:Get_税率()", "DBへの接続文字列エラーです"}, Shown(Sub() Assert.Equal(0, blank.Calc_消費税(20200101, 1000))))
    End Sub

    <Fact>
    Public Sub 接続は開いて返し_失敗はDB接続エラー()
        Using cn As New SqlConnection()
            ' Get_SqlConnecttion opens the connection that is passed in rather than creating one.
            Assert.True(icf.Get_SqlConnecttion(cn))
            Assert.Equal(ConnectionState.Open, cn.State)
        End Using
        ' A fresh free port has no listener, so the connection fails within five seconds and the
        ' box titled DB接続エラー appears.
        Dim nobody As New cls_PelnotraCommonFunction() With {.ConectionString = "Server=127.0.0.1," & FreePort() & ";User ID=sa;Password=x;Connect Timeout=5"}
        Using cn As New SqlConnection()
            Assert.Equal("DB接続エラー", Shown(Sub() Assert.False(nobody.Get_SqlConnecttion(cn)))(0))
        End Using
    End Sub

    <Fact>
    Public Sub ExecQueryは確定し_失敗は戻して投げ直す()
        icf.ExecQuery("CREATE TABLE T_仕入先 (仕入先CD int, 仕入先名 nvarchar(40))")
        Assert.True(icf.ExecQuery("INSERT INTO T_仕入先 VALUES (1, '東京商事')"))
        ' The first INSERT of this batch succeeds before the second one fails. Its row is missing
        ' afterwards, leaving only codes 1 and 3, which shows that ExecQuery rolled back its
        ' transaction and rethrew the SqlException.
        Dim ex As SqlException = Assert.Throws(Of SqlException)(Sub() icf.ExecQuery("INSERT INTO T_仕入先 VALUES (2, '大阪物産'); INSERT INTO 無い表 VALUES (3)"))
        Assert.Contains("無い表", ex.Message)
        Assert.True(icf.ExecQuery("INSERT INTO T_仕入先 VALUES (3, '名古屋製作所')"))
        ' Without a table name, GetQueryDataSet fills a table called t_Tmp.
        Dim rows As DataRowCollection = icf.GetQueryDataSet("SELECT 仕入先CD, 仕入先名 FROM T_仕入先 ORDER BY 仕入先CD").Tables("t_Tmp").Rows
        Assert.Equal(2, rows.Count)
        ' The int column comes back as Long because the server reports every integer column as
        ' bigint.
        Assert.Equal({1L, "東京商事"}, rows(0).ItemArray)
        Assert.Equal(3L, rows(1)("仕入先CD"))
    End Sub

    <Fact>
    Public Sub GetQueryDataSetは名前の表に行を入れ_接続文字列が無ければNothing()
        Dim ds As DataSet = icf.GetQueryDataSet("SELECT 消費税改定日, 税No1 FROM M_90_消費税 ORDER BY 消費税改定日", "M_90_消費税")
        Dim rows As DataRowCollection = ds.Tables("M_90_消費税").Rows
        ' The script loads four revision rows: the first is dated 1989-04-01 with rate 3, and the
        ' last is dated 2019-10-01 with rate 10.
        Assert.Equal(4, rows.Count)
        Assert.Equal({19890401L, 3L}, rows(0).ItemArray)
        Assert.Equal({20191001L, 10L}, rows(3).ItemArray)
        ' A new instance with no connection string set gives Nothing instead of throwing.
        Assert.Null(New cls_PelnotraCommonFunction().GetQueryDataSet("SELECT 1"))
    End Sub
End Class
