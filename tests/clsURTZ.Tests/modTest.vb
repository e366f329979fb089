Imports System.Data.OracleClient
Imports Xunit
Imports URTZ = clsURTZ.ClsURTZ

' 試験はひとつのデータベースを共有するので、一つずつ流す。
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' 試験の共通部: 呼び出し側と同じ手順で ClsURTZ を用意し、表を空にし、結果を読む。
''' </summary>
Module modTest

    ''' <summary>
    ''' The connection string comes from the URTZ_DB environment variable when it is set, and from
    ''' the fixed local default otherwise; every helper and every ClsURTZ built by fnc売上 connects
    ''' with it.
    ''' </summary>
    Public ReadOnly C_接続 As String = If(Environment.GetEnvironmentVariable("URTZ_DB"), _
        "Server=127.0.0.1;Port=3306;Database=urtz;User ID=urtz;Password=urtz")

    ' 今日より前の売上日
    Public Const C_日付 As Integer = 20261201

    ''' <summary>
    ''' These are the tables emptied before each test, so each test starts with no rows in them; a
    ''' table the code writes to that is not listed here would keep rows from earlier tests.
    ''' </summary>
    Private ReadOnly mstr表() As String = {"URTZM", "URPRM", "URTZT", "URPRT", "SIIRE", "KAURKAN", "SYOHN", _
                                           "ZAIKOM", "SYOHNSEND", "KMF", "SNAME", "TENPO"}
    ''' <summary>
    ''' Holds every connection opened through fnc接続, including the one handed to ClsURTZ, so that
    ''' sub初期化 can close them all before the next test.
    ''' </summary>
    Private ReadOnly mlst接続 As New List(Of OracleConnection)

    ''' <summary>
    ''' 前の試験の接続を閉じ、全表を空にしてから、与えた SQL で試験の行を用意する。
    ''' </summary>
    Public Sub sub初期化(ByVal ParamArray strSQL() As String)
        ' Connections from the previous test are closed and the list is cleared before any table
        ' is emptied, so the list only ever holds connections of the current test.
        For Each cnn As OracleConnection In mlst接続
            cnn.Close()
        Next
        mlst接続.Clear()
        For Each str表 As String In mstr表
            ' Each DELETE runs on a new connection, and the setup SQL runs only after all tables
            ' are empty, so its rows are the only rows a test starts with.
            sub実行("DELETE FROM " & str表)
        Next
        For Each str As String In strSQL
            sub実行(str)
        Next
    End Sub

    Public Function fnc接続() As OracleConnection
        Dim cnn As New OracleConnection(C_接続)
        cnn.Open()
        mlst接続.Add(cnn)
        Return cnn
    End Function

    Public Sub sub実行(ByVal strSQL As String)
        ' Each statement gets its own new connection with no transaction, so its effect is visible
        ' to ClsURTZ's separate connection at once.
        Dim cmd As New OracleCommand With {.Connection = fnc接続(), .CommandText = strSQL}
        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' 最初の行の最初の値。行が無ければ Nothing。
    ''' </summary>
    Public Function fnc値(ByVal strSQL As String) As Object
        Dim cmd As New OracleCommand With {.Connection = fnc接続(), .CommandText = strSQL}
        Dim drd As OracleDataReader = cmd.ExecuteReader()
        ' The first column of the first row is read before the reader is closed; a query with no
        ' row gives Nothing.
        Dim obj As Object = If(drd.Read(), drd(0), Nothing)
        drd.Close()
        Return obj
    End Function

    ''' <summary>
    ''' 最初の行の最初の値を数で。行が無いか NULL なら -1。
    ''' </summary>
    Public Function fnc数(ByVal strSQL As String) As Decimal
        Dim obj As Object = fnc値(strSQL)
        ' A missing row and a NULL both map to -1, so a test cannot tell them apart; for example,
        ' SUM over no rows returns NULL and gives -1, while a stored KOSU of -3 gives -3D.
        Return If(obj Is Nothing OrElse IsDBNull(obj), -1D, CDec(obj))
    End Function

    ''' <summary>
    ''' 呼び出し側の手順: 接続を開いて mcnnMate と mobjcommDB.mcnnMate に渡し、会社・伝票キー・担当・端末・PGMID を入れる。
    ''' </summary>
    Public Function fnc売上(Optional ByVal intKUBN As Integer = 1, Optional ByVal lngKYAKU As Long = 0) As URTZ
        Dim obj As New URTZ
        With obj
            .mcnnMate = fnc接続()
            ' The same open connection is given to mobjcommDB, so both share one connection and
            ' any pending transaction on it, as the 共有トランザクション test relies on.
            .mobjcommDB.mcnnMate = .mcnnMate
            .mintKaisya = 1
            .mlngTANTO = 7
            .mintTNMTNO = 1
            .mstrPGMID = "TEST"
            .mudtKey.intKAISYA = 1
            .mudtKey.intS_DATE = C_日付
            .mudtKey.intTENPO = 10
            .mudtKey.intREGNO = 1
            ' The slip kind is the caller's choice: tests pass 2 for a return, 30 for a payment
            ' slip, 0 for a balance row and 91 for a slip written as deleted.
            .mudtKey.intKUBN = intKUBN
            .mudtKey.lngKYAKU = lngKYAKU
            .mudtKey.intDDATE = C_日付
            .mudtKey.intDENP = 100
        End With
        Return obj
    End Function

    ''' <summary>
    ''' 明細一行: 原単価 60、売単価 100。
    ''' </summary>
    Public Function fnc明細(ByVal lngJAN As Long, ByVal decKOSU As Decimal, Optional ByVal intJAN_Flag As Integer = 0) As URTZ.Data_M
        Dim udt As New URTZ.Data_M
        With udt
            .lngJAN = lngJAN
            .decKOSU = decKOSU
            .decDKIN = 60
            .decUKIN = 100
            ' Totals follow the fixed unit prices, so fnc明細(4901, 3) gives DKEI 180 and UKEI 300;
            ' 照会 reads that 180 back.
            .decDKEI = 60 * decKOSU
            .decUKEI = 100 * decKOSU
            .intJAN_Flag = intJAN_Flag
            ' The name carries the JAN, such as 商品4902, so tests can find the value written to
            ' SYOHN.
            .strNAME = "商品" & lngJAN
        End With
        Return udt
    End Function

    ''' <summary>
    ''' 明細（1 から）と、売上金額 DATA1 を持つ合計一行（DKUBN 0）を入れる。
    ''' </summary>
    Public Sub sub伝票(ByVal obj As URTZ, ByVal decDATA1 As Decimal, ByVal ParamArray udtM() As URTZ.Data_M)
        ' Slot 0 holds an empty Data_M, so the real lines sit at 1..n; mintM_udt_Max counts only
        ' the lines passed in, not the padding.
        Dim lst As New List(Of URTZ.Data_M) From {New URTZ.Data_M}
        lst.AddRange(udtM)
        obj.mudtM = lst.ToArray()
        obj.mintM_udt_Max = udtM.Length
        ' ReDim to 1 makes slots 0 and 1, and only slot 1 is filled; DATA1 and DATA5 both get the
        ' slip amount.
        ReDim obj.mudtT(1)
        obj.mudtT(1).DecDATA1 = decDATA1
        obj.mudtT(1).DecDATA5 = decDATA1
        obj.mintT_udt_Max = 1
    End Sub

    ''' <summary>
    ''' 読んだ明細を更新・削除に渡すため、元の値（_Old）に今の値を移す。
    ''' </summary>
    Public Sub sub元の値(ByVal obj As URTZ)
        ' The loop runs to mintM_Raed_Max, which FncURTZ_DATA_Get fills, so this must be called
        ' after that read.
        For i As Integer = 1 To obj.mintM_Raed_Max
            With obj.mudtM(i)
                .lngJan_Old = .lngJAN
                .decZKOSU_Old = .decKOSU
                .decZDKEI_Old = .decDKEI
                .decZUKEI_Old = .decUKEI
            End With
        Next
        ' The counts of lines to write are set to the counts read, so a test that adds a line
        ' afterwards must raise mintM_udt_Max itself, as 更新 does.
        obj.mintM_udt_Max = obj.mintM_Raed_Max
        obj.mintT_udt_Max = obj.mintT_Raed_Max
    End Sub

    ''' <summary>
    ''' SNAME 999/25（売上で在庫更新）を 1 にする SQL。
    ''' </summary>
    Public Const C_在庫更新 As String = "INSERT INTO SNAME (KAISYA, MAIN, SUB, VALUE1, VALUE2) VALUES (1, 999, 25, 1, 0)"

End Module
