Imports System.Text.RegularExpressions
Imports System.Data.OracleClient

''' <summary>
''' 商品マスター（SYOHN: 会社・店舗・コードで一行。店舗 0 は共通マスター）、
''' 在庫マスター（ZAIKOM）と送信商品ファイル（SYOHNSEND）。
''' SQL はすべて呼び出し側が mtrnOracle で渡すトランザクションの中で動く。
''' </summary>
Public Class mclsSYOHN

    Public mcnnMate As OracleConnection
    Public mobjcommDB As clsCommDB.mclsCommDB
    ''' <summary>
    ''' Every command built by fncコマンド is attached to this transaction, and this class never commits
    ''' or rolls back, so the caller must set it before any write.
    ''' </summary>
    Public mtrnOracle As OracleTransaction

    ''' <summary>
    ''' mintKaisya, mintTenpo and mlngCd form the key for delete, store copy and the stock
    ''' difference, while the other writes take their key from mudtSYOHN(0).
    ''' </summary>
    Public mintKaisya As Integer
    Public mintTenpo As Integer
    Public mintTenpo_S As Integer
    Public mlngCd As Long
    Public mintKinkyu As Integer

    Public mudtSYOHN(0) As Data_SYOHN
    ''' <summary>
    ''' Indexed by the flag numbers in fnc項目 (4 to 69). Only subSYOHN_UpDate_SQL reads it, and
    ''' sub商品_Clear_All does not reset it.
    ''' </summary>
    Public mbln有効(80) As Boolean

    ''' <summary>
    ''' Fnc在庫差分追加 and Fnc店舗固定_Insert add these to ZKOSU, ZDKEI and ZUKEI, so a negative value lowers
    ''' the stock.
    ''' </summary>
    Public mdecZKOSU_Sa As Decimal
    Public mdecZDKEI_Sa As Decimal
    Public mdecZUKEI_sa As Decimal

    ' 組み立てた文の値。FncSQL_write_Exec_No が文に現れる :名前 に結び付ける
    Private mdicParam As New Dictionary(Of String, Object)

    ' 新規時に書く、項目以外の列
    Private Const C_共通列 As String = "KAISYA, TENPO, CD, TANTO, TNMTNO, PGMID, DELDATE, URIDATE, SETDATE, KOSDATE, KOSTIME"

    Public Structure Data_SYOHN
        Dim mintKAISYA As Integer
        Dim mintTENPO As Integer
        Dim mlngCD As Long
        Dim mlngSCD As Long
        Dim mstrNM As String
        Dim mintSIIRE As Integer
        Dim mintBUMON As Integer
        Dim mintMAKER As Integer
        Dim mstrHINBAN As String
        Dim mstrCOLOR As String
        Dim mstrSSIZE As String
        Dim mintURITAX As Integer
        Dim mintSIRTAX As Integer
        Dim mintITAK As Integer
        Dim mlngTANTO As Long
        Dim mdecUKINS As Decimal
        Dim mdecUKIN As Decimal
        Dim mdecDKINS As Decimal
        Dim mdecDKIN As Decimal
        Dim mintTNMTNO As Integer
        Dim mstrPGMID As String
        Dim mintCOLONO As Integer
        Dim mintSIZENO As Integer
        Dim mintKISETU As Integer
        Dim mintGENKA As Integer
        Dim mintPRES As Integer
        Dim mintKIKAKCD1 As Integer
        Dim mintKIKAKCD2 As Integer
        Dim mintKIKAKCD3 As Integer
        Dim mintKIKAKCD4 As Integer
        Dim mintKIKAKCD5 As Integer
        Dim mintKIKAKCD6 As Integer
        Dim mintHINKUBN1 As Integer
        Dim mintHINKUBN2 As Integer
        Dim mintDELDATE As Integer
    End Structure

    ''' <summary>
    ''' Replaces the record with defaults, then gives the string fields empty text so they bind as
    ''' strings rather than Nothing.
    ''' </summary>
    Public Sub sub商品_Clear_All()
        mudtSYOHN(0) = New Data_SYOHN
        With mudtSYOHN(0)
            .mstrNM = ""
            .mstrHINBAN = ""
            .mstrCOLOR = ""
            .mstrSSIZE = ""
            .mstrPGMID = ""
        End With
    End Sub

    ''' <summary>
    ''' 有効フラグの番号・列名・mudtSYOHN(0) の値。
    ''' </summary>
    Private Function fnc項目() As Object(,)
        ' Each row holds the flag number, the column name and the value. The values are taken when
        ' this is called, so mudtSYOHN(0) must be filled first, and the row order sets the column
        ' order of the insert.
        With mudtSYOHN(0)
            Return New Object(,) {{4, "SCD", .mlngSCD}, {5, "NM", .mstrNM}, {8, "BUMON", .mintBUMON}, {9, "MAKER", .mintMAKER}, _
                {12, "HINBAN", .mstrHINBAN}, {13, "COLOR", .mstrCOLOR}, {14, "SSIZE", .mstrSSIZE}, {15, "URITAX", .mintURITAX}, _
                {16, "SIRTAX", .mintSIRTAX}, {17, "ITAK", .mintITAK}, {32, "SIIRE", .mintSIIRE}, {33, "UKINS", .mdecUKINS}, _
                {34, "UKIN", .mdecUKIN}, {35, "DKINS", .mdecDKINS}, {36, "DKIN", .mdecDKIN}, {57, "COLONO", .mintCOLONO}, _
                {58, "SIZENO", .mintSIZENO}, {59, "KISETU", .mintKISETU}, {60, "GENKA", .mintGENKA}, {61, "PRES", .mintPRES}, _
                {62, "KIKAKCD1", .mintKIKAKCD1}, {63, "KIKAKCD2", .mintKIKAKCD2}, {64, "KIKAKCD3", .mintKIKAKCD3}, _
                {65, "KIKAKCD4", .mintKIKAKCD4}, {66, "KIKAKCD5", .mintKIKAKCD5}, {67, "KIKAKCD6", .mintKIKAKCD6}, _
                {68, "HINKUBN1", .mintHINKUBN1}, {69, "HINKUBN2", .mintHINKUBN2}}
        End With
    End Function

    ''' <summary>
    ''' Starts a fresh parameter set and drops every value from the previous statement, so it must
    ''' run before any other value is added. SYSDATE and SYSTIME are 0 unless
    ''' mobjcommDB.pfcGetSysdate has run.
    ''' </summary>
    Private Sub subキー(ByVal intKaisya As Integer, ByVal intTenpo As Integer, ByVal lngCd As Long)
        mdicParam = New Dictionary(Of String, Object) From {{"KAISYA", intKaisya}, {"TENPO", intTenpo}, {"CD", lngCd}, _
            {"SYSDATE", mobjcommDB.mintSYSDATE}, {"SYSTIME", mobjcommDB.mintSYSDATE_Time}}
    End Sub

    ''' <summary>
    ''' Only the statement is built here, and the caller runs it with FncSQL_write_Exec_No before
    ''' another builder replaces mdicParam.
    ''' </summary>
    Public Sub subSYOHN_Delete_SQL(ByRef strSQL As String)
        subキー(mintKaisya, mintTenpo, mlngCd)
        strSQL = "DELETE FROM SYOHN WHERE KAISYA = :KAISYA AND TENPO = :TENPO AND CD = :CD"
    End Sub

    ''' <summary>
    ''' 店舗 mintTenpo_S の mlngCd の行を、店舗 mintTenpo の行として写す。
    ''' </summary>
    Public Sub sub店間コピー_SQL_1(ByRef strSQL As String)
        Dim objItem(,) As Object = fnc項目()
        ' The three key columns are removed because the INSERT lists them itself, with :TENPO in
        ' place of the stored store. The rest, including the dates, TANTO and DELDATE, are copied
        ' from the source row.
        Dim strCols As String = C_共通列.Replace("KAISYA, TENPO, CD, ", "")
        For i As Integer = 0 To objItem.GetUpperBound(0)
            strCols = strCols & ", " & objItem(i, 1)
        Next
        subキー(mintKaisya, mintTenpo, mlngCd)
        ' Added after subキー, which would otherwise discard it.
        mdicParam("TENPO_S") = mintTenpo_S
        ' Only TENPO changes, while KAISYA and CD come from the source row.
        strSQL = "INSERT INTO SYOHN (KAISYA, TENPO, CD, " & strCols & ") SELECT KAISYA, :TENPO, CD, " & strCols & _
                 " FROM SYOHN WHERE KAISYA = :KAISYA AND TENPO = :TENPO_S AND CD = :CD"
    End Sub

    ''' <summary>
    ''' mudtSYOHN(0) を新しい行にする。登録・更新日時は mobjcommDB の mintSYSDATE・mintSYSDATE_Time。
    ''' </summary>
    Public Sub subSYOHN_Insert_SQL(ByRef strSQL As String)
        Dim objItem(,) As Object = fnc項目()
        Dim strCols As String = C_共通列
        ' This order must match C_共通列. URIDATE starts at 0, and SETDATE and KOSDATE both take the
        ' system date.
        Dim strVals As String = ":KAISYA, :TENPO, :CD, :TANTO, :TNMTNO, :PGMID, :DELDATE, 0, :SYSDATE, :SYSDATE, :SYSTIME"
        With mudtSYOHN(0)
            subキー(.mintKAISYA, .mintTENPO, .mlngCD)
            mdicParam("TANTO") = .mlngTANTO
        End With
        sub共通値()
        For i As Integer = 0 To objItem.GetUpperBound(0)
            strCols = strCols & ", " & objItem(i, 1)
            strVals = strVals & ", :" & objItem(i, 1)
            ' Each parameter is named after its column, so NM receives mstrNM, and with the 11
            ' common columns the insert has 39 columns in all.
            mdicParam(objItem(i, 1)) = objItem(i, 2)
        Next
        strSQL = "INSERT INTO SYOHN (" & strCols & ") VALUES (" & strVals & ")"
    End Sub

    ''' <summary>
    ''' mudtSYOHN(0) の会社・店舗・コードの行を更新する。削除日・端末・PGMID・更新日時は常に、
    ''' ほかの列は mbln有効 の立っているものだけ書く。
    ''' </summary>
    Public Sub subSYOHN_UpDate_SQL(ByRef strSQL As String)
        Dim objItem(,) As Object = fnc項目()
        With mudtSYOHN(0)
            subキー(.mintKAISYA, .mintTENPO, .mlngCD)
        End With
        sub共通値()
        strSQL = "UPDATE SYOHN SET DELDATE = :DELDATE, TNMTNO = :TNMTNO, PGMID = :PGMID, KOSDATE = :SYSDATE, KOSTIME = :SYSTIME"
        For i As Integer = 0 To objItem.GetUpperBound(0)
            ' For example, with only mbln有効(34) set, just UKIN = :UKIN is appended and only UKIN
            ' joins the parameters.
            If mbln有効(CInt(objItem(i, 0))) Then
                strSQL = strSQL & ", " & objItem(i, 1) & " = :" & objItem(i, 1)
                mdicParam(objItem(i, 1)) = objItem(i, 2)
            End If
        Next
        ' A key that matches no row updates nothing and still counts as success.
        strSQL = strSQL & " WHERE KAISYA = :KAISYA AND TENPO = :TENPO AND CD = :CD"
    End Sub

    ''' <summary>
    ''' Used by the new-row insert, the update and Fnc店舗固定_Insert.
    ''' </summary>
    Private Sub sub共通値()
        With mudtSYOHN(0)
            mdicParam("TNMTNO") = .mintTNMTNO
            mdicParam("PGMID") = .mstrPGMID
            mdicParam("DELDATE") = .mintDELDATE
        End With
    End Sub

    ''' <summary>
    ''' 組み立てた文を mtrnOracle の中で実行する。コミットもロールバックもしない。エラーはログに出して False。
    ''' </summary>
    Public Function FncSQL_write_Exec_No(ByVal strSQL As String) As Boolean
        ' Zero affected rows still counts as success, and only an error, reported as -1, gives
        ' False.
        Return fnc実行(strSQL) >= 0
    End Function

    ''' <summary>
    ''' Returns the affected row count, or -1 after logging, so callers can tell no rows apart from
    ''' a failure.
    ''' </summary>
    Private Function fnc実行(ByVal strSQL As String) As Integer
        Try
            Return fncコマンド(strSQL).ExecuteNonQuery()
        Catch ex As Exception
            mobjcommDB.psbログ出力ERR("clsSYOHN", strSQL, ex)
            Return -1
        End Try
    End Function

    Private Function fncコマンド(ByVal strSQL As String) As OracleCommand
        Dim cmdMate As New OracleCommand
        cmdMate.Connection = mcnnMate
        cmdMate.Transaction = mtrnOracle
        cmdMate.CommandText = strSQL
        ' mdicParam may hold more values than the statement uses, so only keys that appear as
        ' :name in the SQL are bound.
        For Each kvp As KeyValuePair(Of String, Object) In mdicParam
            ' The \b boundary stops :TENPO from matching inside :TENPO_S, because the underscore
            ' is a word character. The key goes into the pattern as it stands.
            If Regex.IsMatch(strSQL, ":" & kvp.Key & "\b") Then
                cmdMate.Parameters.AddWithValue(kvp.Key, kvp.Value)
            End If
        Next
        Return cmdMate
    End Function

    ''' <summary>
    ''' mudtSYOHN(0) の商品（会社・店舗・コード）を、店舗へ送る送信商品ファイルにファイル番号で積む。
    ''' </summary>
    Public Function Fnc送信商品ファイル処理(ByVal intFileNo As Integer) As Boolean
        With mudtSYOHN(0)
            ' The key comes from mudtSYOHN(0), and SETDATE and SETTIME are the system date and
            ' time held in mobjcommDB.
            subキー(.mintKAISYA, .mintTENPO, .mlngCD)
        End With
        mdicParam("FILENO") = intFileNo
        Return FncSQL_write_Exec_No("INSERT INTO SYOHNSEND (KAISYA, TENPO, CD, FILENO, SETDATE, SETTIME)" & _
                                    " VALUES (:KAISYA, :TENPO, :CD, :FILENO, :SYSDATE, :SYSTIME)")
    End Function

    ''' <summary>
    ''' 取引区分 34（売上）: 商品の最終売上日を S_DATE まで進める（戻さない）。商品の行が無くてもエラーではない。
    ''' </summary>
    Public Function Fnc取引日付_Syori(ByVal intKind As Integer, ByVal intS_DATE As Integer, ByVal intKaisya As Integer, _
                                     ByVal intTenpo As Integer, ByVal lngJAN As Long, ByVal intSysDate As Integer, _
                                     ByVal intSysTime As Integer) As Boolean
        ' Any other kind writes nothing and reports success.
        If intKind <> 34 Then
            Return True
        End If
        subキー(intKaisya, intTenpo, lngJAN)
        mdicParam("S_DATE") = intS_DATE
        ' The date and time passed in override the ones subキー took from mobjcommDB.
        mdicParam("SYSDATE") = intSysDate
        mdicParam("SYSTIME") = intSysTime
        ' Because of the URIDATE test, the row is updated only when S_DATE is later. An equal or
        ' earlier date, or a missing product, matches no row and still returns True.
        Return FncSQL_write_Exec_No("UPDATE SYOHN SET URIDATE = :S_DATE, KOSDATE = :SYSDATE, KOSTIME = :SYSTIME" & _
                                    " WHERE KAISYA = :KAISYA AND TENPO = :TENPO AND CD = :CD AND NVL(URIDATE, 0) < :S_DATE")
    End Function

    ''' <summary>
    ''' mintKaisya・mintTenpo・mlngCd の在庫行に三つの差分（数量・原価計・売価計）を足す。行が無ければ作る。
    ''' </summary>
    Public Function Fnc在庫差分追加() As Boolean
        subキー(mintKaisya, mintTenpo, mlngCd)
        sub差分()
        Dim intCount As Integer = fnc実行("UPDATE ZAIKOM SET ZKOSU = ZKOSU + :ZKOSU, ZDKEI = ZDKEI + :ZDKEI, ZUKEI = ZUKEI + :ZUKEI" & _
                                          " WHERE KAISYA = :KAISYA AND TENPO = :TENPO AND CD = :CD")
        ' Zero rows means no stock row exists yet, so one is inserted holding just the
        ' differences. For example, a stored ZKOSU of 10 with a difference of 3 becomes 13, while
        ' a missing row starts at 3. A failed update (-1) skips the insert and returns False.
        If intCount = 0 Then
            intCount = fnc実行("INSERT INTO ZAIKOM (KAISYA, TENPO, CD, ZKOSU, ZDKEI, ZUKEI) VALUES (:KAISYA, :TENPO, :CD, :ZKOSU, :ZDKEI, :ZUKEI)")
        End If
        Return intCount >= 0
    End Function

    Private Sub sub差分()
        mdicParam("ZKOSU") = mdecZKOSU_Sa
        mdicParam("ZDKEI") = mdecZDKEI_Sa
        mdicParam("ZUKEI") = mdecZUKEI_sa
    End Sub

    ''' <summary>
    ''' 共通マスターの在庫を店舗にも持つ: mudtSYOHN(0) の会社・店舗・コードの在庫行に三つの差分を足した行を、
    ''' 端末・PGMID 付きで作る。blnDelete なら店舗の古い行を消してから新規に挿入する。
    ''' </summary>
    Public Function Fnc店舗固定_Insert(ByVal blnDelete As Boolean) As Boolean
        Dim strSQL As String = "SELECT ZKOSU, ZDKEI, ZUKEI FROM ZAIKOM WHERE KAISYA = :KAISYA AND TENPO = :TENPO AND CD = :CD"
        With mudtSYOHN(0)
            subキー(.mintKAISYA, .mintTENPO, .mlngCD)
        End With
        sub共通値()
        ' The plain differences are set first, so when no stock row exists the insert below
        ' carries them alone.
        sub差分()
        Try
            Dim drdRead As OracleDataReader = fncコマンド(strSQL).ExecuteReader()
            If drdRead.Read() Then
                ' When a row exists, each value becomes the difference plus the stored amount, for
                ' example -2 + 10 = 8.
                mdicParam("ZKOSU") = mdecZKOSU_Sa + CDec(drdRead("ZKOSU"))
                mdicParam("ZDKEI") = mdecZDKEI_Sa + CDec(drdRead("ZDKEI"))
                mdicParam("ZUKEI") = mdecZUKEI_sa + CDec(drdRead("ZUKEI"))
            End If
            drdRead.Close()
        Catch ex As Exception
            mobjcommDB.psbログ出力ERR("clsSYOHN", strSQL, ex)
            ' A read failure returns before anything is deleted or inserted.
            Return False
        End Try
        ' Without blnDelete no delete runs, and the insert goes in directly for the same key.
        If blnDelete AndAlso fnc実行("DELETE FROM ZAIKOM WHERE KAISYA = :KAISYA AND TENPO = :TENPO AND CD = :CD") < 0 Then
            Return False
        End If
        ' TNMTNO and PGMID come from mudtSYOHN(0) through sub共通値.
        Return fnc実行("INSERT INTO ZAIKOM (KAISYA, TENPO, CD, ZKOSU, ZDKEI, ZUKEI, TNMTNO, PGMID)" & _
                       " VALUES (:KAISYA, :TENPO, :CD, :ZKOSU, :ZDKEI, :ZUKEI, :TNMTNO, :PGMID)") >= 0
    End Function

End Class
