' Loads, counts and deletes the sales records held in URTZM (lines) and URTZT (totals), and keeps
' product stock and the product master in step. sub初期設定 runs first: it shares the one
' OracleConnection and mclsCommDB with the helper objects, resets the counters and reads the
' company's flags. FncURTZ_Delete_Syori then runs the line, total and stock steps in order inside
' one transaction. All members share one OracleCommand and one reader, so each query closes its
' reader before the next query starts. The key filters come from mudtKey, and any key field of 0
' or less is left out of the WHERE clause.
Imports clsCommDB.mclsCommDB
Imports clsSYOHN
Imports clsKMF
Imports clsSNAME
Imports clsTENPO

Imports System.Text
Imports System.Data.OracleClient
Imports System.Math
Partial Public Class ClsURTZ

#Region "メンバー"

    Public mobjcommDB As New clsCommDB.mclsCommDB
    Public mobjSyohn As New clsSYOHN.mclsSYOHN
    Public mobjKMF As New clsKMF.mclsKMF
    Public mobjSNAME As New clsSNAME.mclsSNAME
    Public mobjTENPO As New clsTENPO.mclsTENPO

    ''' <summary>
    ''' Opened by the caller; sub初期設定 hands this same connection to every helper object.
    ''' </summary>
    Public mcnnMate As New OracleConnection

    Public mintKaisya As Integer '会社

    ''' <summary>
    ''' Line number used as the GYO filter when FncURTZ_Check or FncURTZ_CheckPos is asked to check
    ''' one line.
    ''' </summary>
    Public mintGyo As Integer

    Public mstrPGMID As String
    ''' <summary>
    ''' JAN whose cost prices Fnc売上_原価変更処理 rewrites; set it before the call.
    ''' </summary>
    Public mlngJAN As Long

    Public mintM_Raed_Max As Integer
    Public mintT_Raed_Max As Integer
    Public mintM_udt_Max As Integer
    Public mintMB_udt_Max As Integer
    Public mintT_udt_Max As Integer
    Public mintMBD_udt_Max As Integer

    Public mblnMoniter As Boolean
    Public mintMoniterSEQ As Integer
    Public mlngTANTO As Long
    Public mintTNMTNO As Integer

    Const C_PGMID_M As String = "clsURTZM"
    Const C_PGMID_T As String = "clsURTZT"

    Public mudtKey As Data_Key
    ''' <summary>
    ''' mudtM, mudtMB, mudtT and mudtMBD are used from index 1 up to their *_udt_Max counts; slot 0
    ''' is never processed.
    ''' </summary>
    Public mudtM() As Data_M
    Public mudtMB() As Data_M
    Public mudtT() As Data_T
    Public mudtMBD() As Data_M

    Public mintSysDate As Integer
    Public mintSysTime As Integer

    Public mdecDATA1 As Decimal
    Public mlngNew_Kyaku As Long
    Public mblnKmfUpdate禁止 As Boolean = False
    Public mbln売変フラグ As Boolean = False

    Public intInS_Date_F As Integer
    Public intInS_Date_T As Integer
    Public intInTENPO_F As Integer
    Public intInTENPO_T As Integer
    Public intInREGNO_F As Integer
    Public intInREGNO_T As Integer
    Public lngInKYAKU_F As Long
    Public lngInKYAKU_T As Long
    Public intInDENP_F As Integer
    Public intInDENP_T As Integer
    Public lngInTANTO_F As Long
    Public lngInTANTO_T As Long

    Private mstrSQL As String
    Private mdrdMate As OracleDataReader
    Private mcmdMate As New OracleCommand
    Public mtrnOracle As OracleTransaction

    Private mintIns_Co As Integer
    Private mintUpd_Co As Integer
    Private mintDel_Co As Integer
    Private mintSyohn_Add As Integer
    Private mintSyohn_Chg As Integer
    Private mintSyohn_Del As Integer

    Private mintLast_GYO As Integer
    Public mintMax As Integer
    ''' <summary>
    ''' Maps a row's intLine to its GYO number, so intLine must stay within 0 to 9999.
    ''' </summary>
    Private mintudtGyo(9999) As Integer
    ''' <summary>
    ''' Set to -1 or 1 by subSign_Check from the slip kind; FncMakeSQL_Delete_Bara forces it to 1.
    ''' </summary>
    Private mintSign As Integer
    ''' <summary>
    ''' Read from the XML settings; a value of 2 makes line deletion reverse stock even when
    ''' mintZaikoUp is not 1.
    ''' </summary>
    Private mintMATE As Integer
    ''' <summary>
    ''' 1 means that inserts and deletes also update product stock; any other value, or a failed
    ''' lookup, leaves stock alone.
    ''' </summary>
    Private mintZaikoUp As Integer

    Private gintini会社 As Integer

    ''' <summary>
    ''' When this is 1, FncBARA_Syohn_NEW registers no product and reports success.
    ''' </summary>
    Private mintSyohnTenpoLock As Integer
    Private mblnSendFlag As Boolean
    Private mintTENPO_TanaDate As Integer
    Public mintSyohnTenpoLock_Zaiko As Integer

    Private mblnPackFlag As Boolean

    Private mblnLidea As Boolean = False

#End Region

#Region "プロパティ"
    Public ReadOnly Property IsLideaTable() As Boolean
        Get
            Return mblnLidea
        End Get
    End Property
#End Region

#Region "サブルーチン"

    Private Sub subSign_Check()

        ' KUBN 2, 11 and 24 give -1 and every other kind gives 1, so mudtKey.intKUBN must be set
        ' before the call.
        Select Case mudtKey.intKUBN
            Case 2, 11, 24
                mintSign = -1
            Case Else
                mintSign = 1
        End Select

    End Sub

    ''' <summary>
    ''' Needs mudtKey.intTENPO set beforehand, because the store lookup below uses it to read the
    ''' stock-count date.
    ''' </summary>
    Public Sub sub初期設定()
        mintMATE = mobjcommDB.Xml初期設定.XmlMATE

        mobjSyohn.mcnnMate = mcnnMate
        mobjSyohn.mobjcommDB = mobjcommDB

        mobjKMF.mcnnMate = mcnnMate
        mobjKMF.mobjcommDB = mobjcommDB

        mobjcommDB.pfcGetSysdate()
        mintSysDate = mobjcommDB.mintSYSDATE
        mintSysTime = mobjcommDB.mintSYSDATE_Time

        mobjSNAME.mcnnMate = mcnnMate
        mobjSNAME.mobjcommDB = mobjcommDB

        ' Company code from the XML settings; the name-master and store lookups use it, not
        ' mintKaisya.
        gintini会社 = mobjcommDB.Xml初期設定.Xml会社

        'M_monitorのSEQを採番
        mobjcommDB.pfcGetUritzSEQ_888()
        mintMoniterSEQ = mobjcommDB.mintUritzSEQ_888

        ' The counters restart on every call, so the totals logged after a delete cover only that
        ' run.
        mintIns_Co = 0
        mintUpd_Co = 0
        mintDel_Co = 0
        mintSyohn_Add = 0
        mintSyohn_Chg = 0
        mintSyohn_Del = 0
        mintZaikoUp = 0

        'その他名称マスターより売上更新時に在庫更新処理を行うか否かを名称取得（YES=1） 
        With mobjSNAME
            .mudtSNAME(0).mintKAISYA = gintini会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 25
            If .fncその他名_get() Then
                mintZaikoUp = CInt(.mudtSNAME(0).mdecVALUE1)
            End If
        End With

        'その他名称マスターより店舗ロック時の商品登録許可＆在庫登録許可フラグを取得
        mintSyohnTenpoLock = 0
        mintSyohnTenpoLock_Zaiko = 0
        ' Name master 999/40: VALUE1 is the product-registration lock and VALUE2 is the stock
        ' lock. Both stay 0 when no row is found.
        With mobjSNAME
            .mudtSNAME(0).mintKAISYA = gintini会社
            .mudtSNAME(0).mintMAIN = 999
            .mudtSNAME(0).mlngSUB = 40
            If .fncその他名_get() Then
                mintSyohnTenpoLock = CInt(.mudtSNAME(0).mdecVALUE1)
                mintSyohnTenpoLock_Zaiko = CInt(.mudtSNAME(0).mdecVALUE2)
            End If
        End With

        '棚卸中の場合の商品の扱い(2014.08.27)
        mobjTENPO.mcnnMate = mcnnMate
        mobjTENPO.mobjcommDB = mobjcommDB

        mintTENPO_TanaDate = 0
        With mobjTENPO
            ' ReDim clears any earlier store row, so the lookup starts with only company and store
            ' code filled in.
            ReDim .mudtTENPO(0)
            .mudtTENPO(0).mintKAISYA = gintini会社
            .mudtTENPO(0).mintCD = mudtKey.intTENPO
            If .fnc店舗_get Then
                mintTENPO_TanaDate = .mudtTENPO(0).mintTANA_DATE
            End If
        End With

        ' Runs last, so IsLideaTable reflects the schema this connection sees.
        FncIsLideaOption()

    End Sub

    ''' <summary>
    ''' Cuts a string to at most intBYTE bytes in Shift_JIS. Nothing or "" returns "", and a string
    ''' within the limit comes back unchanged.
    ''' </summary>
    Private Function Fncバイトカット(ByVal strDATA As String, ByVal intBYTE As Integer) As String
        Dim strRtn As String = ""
        Dim intLEN As Integer
        Dim buf() As Byte
        Dim enc As Encoding

        enc = System.Text.Encoding.GetEncoding("Shift_JIS")

        If strDATA = Nothing Then
        Else
            intLEN = enc.GetByteCount(strDATA)
            If intLEN <= intBYTE Then           'ﾊﾞｲ ﾄ 数が規定ﾊﾞｲﾄ数内の場合
                strRtn = strDATA
            Else
                ' Example: "ABCあ" is 5 bytes. With intBYTE 4 the first 4 bytes are decoded, and if
                ' that result ends in "・" only 3 bytes are decoded, giving "ABC".
                buf = enc.GetBytes(strDATA)
                strRtn = enc.GetString(buf, 0, intBYTE)
                If strRtn.EndsWith("・") Then
                    strRtn = enc.GetString(buf, 0, intBYTE - 1)
                End If
            End If
        End If

        Fncバイトカット = strRtn
    End Function

    ''' <summary>
    ''' Returns True whenever the probe query runs, whether or not a row comes back. Any exception
    ''' is logged and gives False.
    ''' </summary>
    Private Function Fnc送信フラグ_Check() As Boolean
        Dim blnRtn As Boolean = False
        Dim strSQL As String = " SELECT SENDFLAG FROM URTZM WHERE ROWNUM = 1 "
        Try
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With
            mdrdMate = mcmdMate.ExecuteReader()
            blnRtn = True
        Catch ex As Exception
            mobjcommDB.psbログ出力ERR(C_PGMID, strSQL)
        Finally
            If mdrdMate IsNot Nothing Then
                If mdrdMate.IsClosed = False Then
                    mdrdMate.Close()
                End If
            End If
        End Try
        Return blnRtn
    End Function

    ''' <summary>
    ''' Asks the data dictionary whether URTZM has a PACKFLAG column in the current schema. Only a
    ''' returned row gives True, and an error gives False.
    ''' </summary>
    Private Function FncPACKFLAG_Check() As Boolean
        Dim blnRtn As Boolean = False
        Dim strSQL As String

        strSQL = Nothing
        strSQL = strSQL & " SELECT 'X'"
        strSQL = strSQL & " FROM   USER_TAB_COLUMNS"
        strSQL = strSQL & " WHERE  TABLE_NAME  = 'URTZM'"
        strSQL = strSQL & " AND    COLUMN_NAME = 'PACKFLAG'"

        Try
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
                ' Uses the open transaction when there is one, so the probe can run both before
                ' and during a delete.
                If mtrnOracle IsNot Nothing Then
                    .Transaction = mtrnOracle
                End If
            End With
            mdrdMate = mcmdMate.ExecuteReader()
            blnRtn = mdrdMate.HasRows

        Catch ex As Exception
            mobjcommDB.psbログ出力ERR(C_PGMID, strSQL)
        Finally
            If mdrdMate IsNot Nothing Then
                If mdrdMate.IsClosed = False Then
                    mdrdMate.Close()
                End If
            End If
        End Try
        Return blnRtn
    End Function

    Public Function FncIsLideaOption() As Boolean
        Try
            ' Cleared first, so a failed query leaves IsLideaTable False.
            mblnLidea = False

            With mcmdMate
                ' The option is on only when URTZM has a PROMOTE column.
                .CommandText = "SELECT 'X' FROM USER_TAB_COLUMNS WHERE TABLE_NAME='URTZM' AND COLUMN_NAME='PROMOTE'"
                .Connection = mcnnMate
                If mtrnOracle IsNot Nothing Then
                    .Transaction = mtrnOracle
                End If
            End With

            mdrdMate = mcmdMate.ExecuteReader()
            If mdrdMate.HasRows Then
                mblnLidea = True
                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            mobjcommDB.psbログ出力ERR(C_PGMID, mcmdMate.CommandText)
            Return False
        Finally
            ' The reader is closed on every path, including the early Return, so the shared
            ' command can be used again.
            If mdrdMate IsNot Nothing Then
                If mdrdMate.IsClosed = False Then
                    mdrdMate.Close()
                End If
            End If
        End Try
    End Function
#End Region

#Region "ファンクション"

    ''' <summary>
    ''' Lets the caller attach its own transaction to the shared command used by every query here.
    ''' </summary>
    Public WriteOnly Property CmdMateTransaction() As OracleTransaction
        Set(ByVal Value As OracleTransaction)
            mcmdMate.Transaction = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes the new cost unit prices to every URTZM row for mintKaisya and mlngJAN, across all
    ''' dates and stores. Rows with a non-zero DELDATE are not excluded.
    ''' </summary>
    Public Function Fnc売上_原価変更処理(ByVal intSysDate As Integer, _
                                       ByVal intSysTime As Integer, _
                                       ByVal intDkin As Integer, _
                                       ByVal intDkins As Integer) As Boolean
        Dim blnRtn As Boolean = True

        mstrSQL = ""
        mstrSQL = mstrSQL & " UPDATE URTZM SET "
        mstrSQL = mstrSQL & "   DKIN   = " & intDkin
        mstrSQL = mstrSQL & "  ,DKINS  = " & intDkins
        ' Totals are worked out in SQL from each row's own quantity: KOSU 3 with intDkin 120 gives
        ' DKEI 360.
        mstrSQL = mstrSQL & "  ,DKEI   = KOSU  * " & intDkin
        mstrSQL = mstrSQL & "  ,DKEIS  = KOSU  * " & intDkins
        mstrSQL = mstrSQL & "  ,HENDATE    = " & intSysDate    '売変処理日付を記録
        mstrSQL = mstrSQL & "  ,KOSDATE    = " & intSysDate    '更新日付を記録
        mstrSQL = mstrSQL & "  ,KOSTIME    = " & intSysTime    '更新時刻を記録
        mstrSQL = mstrSQL & " WHERE "
        mstrSQL = mstrSQL & "       KAISYA = " & mintKaisya
        mstrSQL = mstrSQL & "   AND JAN    = " & mlngJAN
        blnRtn = FncSQL_Write_Exec()

        Return blnRtn
    End Function

    ''' <summary>
    ''' Inserts the barcode-scan rows in mudtMB and stops at the first failure. Rows already written
    ''' stay in the caller's transaction.
    ''' </summary>
    Private Function FncMakeSQL_Insert_Bara() As Boolean
        Dim blnRtn As Boolean = True
        Dim i As Integer
        Dim blnCHK As Boolean

        For i = 1 To mintMB_udt_Max
            ' Flag 2 marks a JAN that is not yet in this store's product master, so it is
            ' registered before its sales row goes in.
            If mudtMB(i).intJAN_Flag = 2 Then
                '店舗ロック時の制御処理を追加
                blnCHK = FncBARA_Syohn_NEW(0, mudtMB(i).lngJAN)
                If blnCHK = False Then
                    blnRtn = False
                    Exit For
                End If
            End If

            ' Gives the row the GYO of the line it belongs to, using the map filled in by intLine.
            mudtMB(i).intGYO = mintudtGyo(mudtMB(i).intLine)
            ' MKUBN 2 is the value SubBara_Data_Get later selects, so these rows can be found
            ' again when a slip is deleted.
            mudtMB(i).intMKUBN = 2
            Call subMakeSQL_Insert_M(mudtMB(i))

            blnRtn = FncSQL_Write_Exec()
            If blnRtn = True Then
                If mintZaikoUp = 1 Then

                    'ﾊﾞｰｺｰﾄﾞｽキャン売上/返品データの商品マスターの在庫処理
                    blnRtn = Fnc商品マスター在庫処理(mudtMB(i), 1)
                    If blnRtn = False Then
                        Exit For
                    End If
                End If
            Else
                Exit For
            End If
        Next

        Return blnRtn
    End Function

    ''' <summary>
    ''' Reverses stock with mode 3 for the rows SubBara_Data_Get captured. It does nothing unless
    ''' mintZaikoUp is 1. The rows were read as stored, already signed, so they go back unsigned.
    ''' </summary>
    Private Function FncMakeSQL_Delete_Bara() As Boolean
        Dim blnRtn As Boolean = True
        Dim i As Integer

        If mintZaikoUp = 1 Then
            ' This overrides the sign that the line loop in FncURTZ_Delete_Syori leaves behind.
            ' That is safe there because this step runs after the line deletions.
            mintSign = 1
            For i = 1 To mintMBD_udt_Max
                blnRtn = Fnc商品マスター在庫処理(mudtMBD(i), 3)
                If blnRtn = False Then
                    Exit For
                End If
            Next
        End If

        Return blnRtn
    End Function

    ''' <summary>
    ''' Must run before the rows are deleted, because it reads the MKUBN 2 rows that are about to
    ''' go. Values are kept in the _Old fields as stored, already signed.
    ''' </summary>
    Private Sub SubBara_Data_Get()

        ' With max 0 and an empty array, a failed read leaves nothing for FncMakeSQL_Delete_Bara
        ' to reverse.
        mintMBD_udt_Max = 0
        ReDim mudtMBD(-1)

        mstrSQL = ""
        mstrSQL = " SELECT "
        mstrSQL = mstrSQL & "   NVL(JAN     ,0 ) AS JAN    "
        mstrSQL = mstrSQL & "  ,NVL(KOSU    ,0 ) AS KOSU   "
        mstrSQL = mstrSQL & "  ,NVL(DKEI    ,0 ) AS DKEI   "
        mstrSQL = mstrSQL & "  ,NVL(UKEI    ,0 ) AS UKEI   "
        mstrSQL = mstrSQL & " FROM URTZM "
        mstrSQL = mstrSQL & " WHERE "
        mstrSQL = mstrSQL & "       KAISYA = " & mintKaisya
        mstrSQL = mstrSQL & "   AND  MKUBN   = 2 "
        mstrSQL = mstrSQL & "   AND  DELDATE = 0 "
        ' Uses the same key filters as FncURTZ_Check, so a zero key field widens the match and
        ' does not mean "equal to zero".
        If mudtKey.intS_DATE > 0 Then
            mstrSQL = mstrSQL & "   AND S_DATE = " & mudtKey.intS_DATE
        End If
        If mudtKey.intTENPO > 0 Then
            mstrSQL = mstrSQL & "   AND TENPO  = " & mudtKey.intTENPO
        End If
        If mudtKey.intREGNO > 0 Then
            mstrSQL = mstrSQL & "   AND REGNO  = " & mudtKey.intREGNO
        End If
        If mudtKey.intKUBN > 0 Then
            mstrSQL = mstrSQL & "   AND KUBN   = " & mudtKey.intKUBN
        End If
        If mudtKey.lngKYAKU > 0 Then
            mstrSQL = mstrSQL & "   AND KYAKU  = " & mudtKey.lngKYAKU
        End If
        If mudtKey.intDDATE > 0 Then
            mstrSQL = mstrSQL & "   AND DDATE  = " & mudtKey.intDDATE
        End If
        If mudtKey.intDENP > 0 Then
            mstrSQL = mstrSQL & "   AND DENP   = " & mudtKey.intDENP
        End If
        mstrSQL = mstrSQL & " ORDER BY  GYO "

        If fncSQL_Read_Exec() = True Then

            While mdrdMate.Read
                mintMBD_udt_Max = mintMBD_udt_Max + 1
                ' The first Preserve creates slots 0 and 1, and entries are filled from index 1
                ' on.
                ReDim Preserve mudtMBD(mintMBD_udt_Max)

                With mudtMBD(mintMBD_udt_Max)
                    .lngJan_Old = CLng(mdrdMate.Item("JAN"))
                    .decZKOSU_Old = CDec(mdrdMate.Item("KOSU"))
                    .decZDKEI_Old = CDec(mdrdMate.Item("DKEI"))
                    .decZUKEI_Old = CDec(mdrdMate.Item("UKEI"))
                End With

            End While

        End If
        If mdrdMate IsNot Nothing Then
            mdrdMate.Close()
        End If
    End Sub

    ''' <summary>
    ''' Registers lngJAN for the key store by deleting any existing row, copying from store
    ''' intTenpo_S, and then running the send-file step with file 1. Each step runs only if the one
    ''' before it succeeded.
    ''' </summary>
    Private Function FncBARA_Syohn_NEW(ByVal intTenpo_S As Integer, ByVal lngJAN As Long) As Boolean
        Dim blnRtn As Boolean = True
        Dim strSQL As String = ""

        ' When the lock flag is 1, nothing is registered and True is returned, so callers still
        ' continue.
        If mintSyohnTenpoLock <> 1 Then
            '商品マスター登録処理
            With mobjSyohn
                .mintKaisya = mintKaisya
                .mintTenpo = mudtKey.intTENPO
                .mintTenpo_S = intTenpo_S
                .mlngCd = lngJAN
                .mintKinkyu = 0

                '既存データがあるかもしれないので一旦消す
                strSQL = ""
                ' Deleting first keeps the copy from failing on a row that is already there.
                Call .subSYOHN_Delete_SQL(strSQL)
                blnRtn = .FncSQL_write_Exec_No(strSQL)
                If blnRtn = True Then
                    strSQL = ""
                    Call .sub店間コピー_SQL_1(strSQL)
                    blnRtn = .FncSQL_write_Exec_No(strSQL)

                    If blnRtn Then
                        ' Resets the product buffer, and the next lines fill only the key fields
                        ' that the send-file step reads.
                        Call .sub商品_Clear_All()
                        .mudtSYOHN(0).mintKAISYA = .mintKaisya
                        .mudtSYOHN(0).mintTENPO = .mintTenpo
                        .mudtSYOHN(0).mlngCD = .mlngCd

                        '商品ファイルは1のみ
                        blnRtn = .Fnc送信商品ファイル処理(1)
                    End If
                End If
            End With
        End If

        Return blnRtn
    End Function
    ''' <summary>
    ''' Counts live rows (DELDATE 0) for the key. It returns the count, 0 when no row is read, or -1
    ''' when the query fails.
    ''' </summary>
    Public Function FncURTZ_Check(ByVal blnGYO_Chk As Boolean) As Integer

        mstrSQL = " SELECT "
        mstrSQL = mstrSQL & "    COUNT(*) "
        ' True checks one URTZM line, GYO = mintGyo with BGYO 0. False checks the URTZT totals for
        ' the slip.
        If blnGYO_Chk = True Then
            mstrSQL = mstrSQL & "  FROM URTZM "
        Else
            mstrSQL = mstrSQL & "  FROM URTZT "
        End If
        mstrSQL = mstrSQL & " WHERE "
        mstrSQL = mstrSQL & "       KAISYA = " & mintKaisya
        If mudtKey.intS_DATE > 0 Then
            mstrSQL = mstrSQL & "   AND S_DATE = " & mudtKey.intS_DATE
        End If
        If mudtKey.intTENPO > 0 Then
            mstrSQL = mstrSQL & "   AND TENPO  = " & mudtKey.intTENPO
        End If
        If mudtKey.intREGNO > 0 Then
            mstrSQL = mstrSQL & "   AND REGNO  = " & mudtKey.intREGNO
        End If
        If mudtKey.intKUBN > 0 Then
            mstrSQL = mstrSQL & "   AND KUBN   = " & mudtKey.intKUBN
        End If
        If mudtKey.lngKYAKU > 0 Then
            mstrSQL = mstrSQL & "   AND KYAKU  = " & mudtKey.lngKYAKU
        End If
        If mudtKey.intDDATE > 0 Then
            mstrSQL = mstrSQL & "   AND DDATE  = " & mudtKey.intDDATE
        End If
        If mudtKey.intDENP > 0 Then
            mstrSQL = mstrSQL & "   AND DENP   = " & mudtKey.intDENP
        End If
        If blnGYO_Chk = True Then
            mstrSQL = mstrSQL & "   AND GYO  = " & mintGyo
            mstrSQL = mstrSQL & "   AND BGYO = 0 "
        End If
        mstrSQL = mstrSQL & "   AND DELDATE = 0 "

        If fncSQL_Read_Exec() = True Then
            With mdrdMate
                If .Read Then
                    ' The COUNT(*) value is converted to Integer by late binding.
                    FncURTZ_Check = .Item(0)
                Else
                    FncURTZ_Check = 0        'ＤＢ無し
                End If
            End With
        Else
            FncURTZ_Check = -1               'ＤＢエラー
        End If

        If mdrdMate IsNot Nothing Then
            mdrdMate.Close()
        End If
    End Function
    ''' <summary>
    ''' Works like FncURTZ_Check, but lKYAKU is never used as a filter, so the customer number does
    ''' not change the count.
    ''' </summary>
    Public Function FncURTZ_CheckPos(ByVal blnGYO_Chk As Boolean) As Integer

        mstrSQL = " SELECT "
        mstrSQL = mstrSQL & "    COUNT(*) "
        If blnGYO_Chk = True Then
            mstrSQL = mstrSQL & "  FROM URTZM "
        Else
            mstrSQL = mstrSQL & "  FROM URTZT "
        End If
        mstrSQL = mstrSQL & " WHERE "
        mstrSQL = mstrSQL & "       KAISYA = " & mintKaisya
        If mudtKey.intS_DATE > 0 Then
            mstrSQL = mstrSQL & "   AND S_DATE = " & mudtKey.intS_DATE
        End If
        If mudtKey.intTENPO > 0 Then
            mstrSQL = mstrSQL & "   AND TENPO  = " & mudtKey.intTENPO
        End If
        If mudtKey.intREGNO > 0 Then
            mstrSQL = mstrSQL & "   AND REGNO  = " & mudtKey.intREGNO
        End If
        If mudtKey.intKUBN > 0 Then
            mstrSQL = mstrSQL & "   AND KUBN   = " & mudtKey.intKUBN
        End If
        If mudtKey.intDDATE > 0 Then
            mstrSQL = mstrSQL & "   AND DDATE  = " & mudtKey.intDDATE
        End If
        If mudtKey.intDENP > 0 Then
            mstrSQL = mstrSQL & "   AND DENP   = " & mudtKey.intDENP
        End If
        If blnGYO_Chk = True Then
            mstrSQL = mstrSQL & "   AND GYO  = " & mintGyo
            mstrSQL = mstrSQL & "   AND BGYO = 0 "
        End If
        mstrSQL = mstrSQL & "   AND DELDATE = 0 "

        If fncSQL_Read_Exec() = True Then
            With mdrdMate
                If .Read Then
                    FncURTZ_CheckPos = .Item(0)
                Else
                    FncURTZ_CheckPos = 0        'ＤＢ無し
                End If
            End With
        Else
            FncURTZ_CheckPos = -1               'ＤＢエラー
        End If

        If mdrdMate IsNot Nothing Then
            mdrdMate.Close()
        End If
    End Function

    ''' <summary>
    ''' Counts live URTZT rows for the key. The DKUBN filter is added only when a slip number (DENP)
    ''' is given.
    ''' </summary>
    Public Function FncURTZT_Dkubn_Check(ByVal intDKUBN As Integer) As Integer
        mstrSQL = " SELECT "
        mstrSQL = mstrSQL & "    COUNT(*) "
        mstrSQL = mstrSQL & "  FROM URTZT "
        mstrSQL = mstrSQL & " WHERE "
        mstrSQL = mstrSQL & "       KAISYA = " & mintKaisya
        If mudtKey.intS_DATE > 0 Then
            mstrSQL = mstrSQL & "   AND S_DATE = " & mudtKey.intS_DATE
        End If
        If mudtKey.intTENPO > 0 Then
            mstrSQL = mstrSQL & "   AND TENPO  = " & mudtKey.intTENPO
        End If
        If mudtKey.intREGNO > 0 Then
            mstrSQL = mstrSQL & "   AND REGNO  = " & mudtKey.intREGNO
        End If
        If mudtKey.intKUBN > 0 Then
            mstrSQL = mstrSQL & "   AND KUBN   = " & mudtKey.intKUBN
        End If
        If mudtKey.lngKYAKU > 0 Then
            mstrSQL = mstrSQL & "   AND KYAKU  = " & mudtKey.lngKYAKU
        End If
        If mudtKey.intDDATE > 0 Then
            mstrSQL = mstrSQL & "   AND DDATE  = " & mudtKey.intDDATE
        End If
        If mudtKey.intDENP > 0 Then
            mstrSQL = mstrSQL & "   AND DENP   = " & mudtKey.intDENP
        End If
        If mudtKey.intDENP > 0 Then
            '存在しない場合は追加する為要キー
            mstrSQL = mstrSQL & "   AND DKUBN  = " & intDKUBN
        End If

        mstrSQL = mstrSQL & "   AND DELDATE = 0 "

        If fncSQL_Read_Exec() = True Then
            With mdrdMate
                If .Read Then
                    FncURTZT_Dkubn_Check = .Item(0)
                Else
                    FncURTZT_Dkubn_Check = 0        'ＤＢ無し
                End If
            End With
        Else
            FncURTZT_Dkubn_Check = -1               'ＤＢエラー
        End If

        If mdrdMate IsNot Nothing Then
            mdrdMate.Close()
        End If
    End Function

    '一覧の削除ボタンから
    Public Function FncURTZ_Delete_Syori() As Boolean
        ' The commit is done here; use the Boolean overload to leave the commit to the caller.
        Return FncURTZ_Delete_Syori(True)
    End Function

    ''' <summary>
    ''' Deletes the slip in order: lines, then totals, then the reversal of stock for the barcode
    ''' rows. Each step needs the one before it to succeed, and the transaction is committed only
    ''' when blnCommit is True.
    ''' </summary>
    Public Function FncURTZ_Delete_Syori(ByVal blnCommit As Boolean) As Boolean
        Dim blnRtn As Boolean = True
        Dim i As Integer

        ' Resets the counters and reloads mintZaikoUp and the locks, so mudtKey must be set before
        ' this call.
        Call sub初期設定()

        If mintZaikoUp = 1 Then
            ' The barcode rows are read before the transaction and before any row is deleted.
            Call SubBara_Data_Get()
        End If

        mblnPackFlag = FncPACKFLAG_Check()

        ' The product helper shares this transaction, so product changes are committed or rolled
        ' back together with the sales rows.
        mtrnOracle = mcnnMate.BeginTransaction()
        mobjSyohn.mtrnOracle = mtrnOracle

        If FncURTZM_BGyo_Delete() = True Then
            For i = 1 To mintM_udt_Max
                ' The sign is worked out again for each line; the stock reversal inside
                ' FncURTZM_Delete_SUB reads it.
                Call subSign_Check()
                If FncURTZM_Delete_SUB(i) = True Then
                    ' Each deleted line is logged in the line history with mode 3 before the next
                    ' line is processed.
                    If Fnc売上明細履歴_Write_Syori(3, 3, i) = False Then
                        blnRtn = False
                        Exit For
                    End If
                Else
                    blnRtn = False
                    Exit For
                End If
            Next

            If blnRtn = True Then
                If FncURTZT_Delete() = True Then
                    For i = 1 To mintT_udt_Max
                        If Fnc売上合計履歴_Write_Syori(3, i) = False Then
                            blnRtn = False
                            Exit For
                        End If
                    Next
                Else
                    blnRtn = False
                End If
            End If

            If blnRtn = True Then
                If FncMakeSQL_Delete_Bara() = False Then
                    blnRtn = False
                End If
            End If

            If blnRtn = True Then
                ' When blnCommit is False, or when any step fails, the transaction stays open in
                ' mtrnOracle, and nothing here rolls it back.
                If blnCommit = True Then
                    mtrnOracle.Commit()
                End If

                With mobjcommDB
                    .psbログ出力("clsURTZ ,売上登録  ,売上日付 : " & Format(mudtKey.intS_DATE, "0000/00/00") & _
                                " ,売上店舗 : " & mudtKey.intTENPO & _
                                " ,売上レジ : " & mudtKey.intREGNO & _
                                " ,売上伝票番号 : " & mudtKey.intDENP & _
                                " ,担当者 : " & Format(mlngTANTO, "#############0") & _
                                " ," & mintDel_Co & "件削除登録しました。")
                End With

                ' Both counters were reset in sub初期設定, so a non-zero value comes only from work
                ' done after that reset.
                If mintSyohn_Add <> 0 Then
                    mobjcommDB.psbログ出力("clsURTZ ,売上登録で商品を  ," & mintSyohn_Add & " 件追加登録しました。")
                End If
                If mintSyohn_Chg <> 0 Then
                    mobjcommDB.psbログ出力("clsURTZ ,売上登録で商品を     ," & mintSyohn_Chg & " 件変更登録しました。")
                End If
            End If
        Else
            blnRtn = False
        End If

        Return blnRtn
    End Function

    ''' <summary>
    ''' Deletes one line and counts it. Stock for that line is then reversed with mode 3.
    ''' </summary>
    Private Function FncURTZM_Delete_SUB(ByVal intLine As Integer) As Boolean
        Dim blnRtn As Boolean = True

        Call subMakeSQL_Delete_M(True, intLine)
        If FncSQL_Write_Exec() = True Then
            mintDel_Co = mintDel_Co + 1
            ' MATE 2 reverses stock for every deleted line. Any other MATE value reverses it only
            ' when mintZaikoUp is 1.
            If mintMATE = 2 Then
                If Fnc商品マスター在庫処理(mudtM(intLine), 3) = False Then
                    blnRtn = False
                End If
            Else
                If mintZaikoUp = 1 Then
                    If Fnc商品マスター在庫処理(mudtM(intLine), 3) = False Then
                        blnRtn = False
                    End If
                End If
            End If
        Else
            blnRtn = False
        End If

        Return blnRtn
    End Function

    ''' <summary>
    ''' Reads the totals and then the lines. Each read leaves its row count in mintMax, so the count
    ''' is copied right after each call, before the next read overwrites it.
    ''' </summary>
    Public Function FncURTZ_DATA_Get() As Boolean
        If FncURTZT_Data_Get() = True Then
            mintT_Raed_Max = mintMax
            ' The total rows leave mintSign as the last one set it; the lines take the slip's sign.
            Call subSign_Check()
            If FncURTZM_Data_Get() = True Then
                mintM_Raed_Max = mintMax
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function

    Public Function FncURTZ_Update_Syori() As Boolean
        ' Passes True, so this update overload commits its own work.
        Return FncURTZ_Update_Syori(True)
    End Function
#End Region

End Class
