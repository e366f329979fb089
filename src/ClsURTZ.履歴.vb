' Writes audit copies of sales slip data into history tables, and counts matching sales rows. The
' two write functions build an INSERT in the shared mstrSQL from class state and run it with
' FncSQL_Write_Exec. That state is the slip key mudtKey, one element of the detail array mudtM or
' the total array mudtT, the sign in mintSign, and stamps such as mintSysDate and mintTNMTNO. Both
' writers return True without building SQL when the history setting Xml履歴実行 is off. The total
' writer sets mintSign itself, while the detail writer uses whatever mintSign already holds. The
' count function builds a SELECT from the input range fields, reads it through mdrdMate, and
' closes that reader before returning.
Option Strict Off
Option Explicit On

Imports System.Data.OracleClient

Partial Public Class ClsURTZ

    ' -------------------------------------------------------------------------------
    '   履歴テーブル（売上明細）書き込み処理
    '   　履歴データ登録
    '       URPRM  （売上明細データＣＳＶ出力処理　　用）
    '       URPRTW （売上データワーク出力処理        　用）
    ' -------------------------------------------------------------------------------
    Function Fnc売上明細履歴_Write_Syori(ByVal intMODE As Integer, ByVal intTYPE As Integer, _
                                        ByVal intLine As Integer) As Boolean
        ' strCOLONAME and strSIZENAME hold the colour and size names after they pass through
        ' Fncバイトカット with a limit of 10. These locals, not the raw record fields, are what the
        ' INSERT writes.
        Dim strCOLONAME As String
        Dim strSIZENAME As String

        '　戻り値初期化
        Fnc売上明細履歴_Write_Syori = True

        ' intLine indexes mudtM directly, so every dotted name in this block reads that one detail
        ' element. The key columns such as S_DATE, TENPO and DENP come from mudtKey, which is
        ' shared by all lines of the slip.
        With mudtM(intLine)

            ''***ADD 2012/09/28 数字損失対策 START *****************************
            strCOLONAME = Fncバイトカット(.strCOLONAME, 10)
            strSIZENAME = Fncバイトカット(.strSIZENAME, 10)
            ''***ADD 2012/09/28 数字損失対策  END  *****************************

            mblnMoniter = mobjcommDB.Xml初期設定.Xml履歴実行
            ' When history is off, the function returns its initial True, so callers see a skipped
            ' write as success. The Fncバイトカット calls above have already run by then, but no SQL is
            ' built.
            If mblnMoniter = False Then
                '　履歴実行しない場合、処理せず　(正常終了)
                Exit Function
            End If

            '　INSERT用　 SQL 編集
            mstrSQL = ""
            ' mstrSQL is reset just above so that text left from a statement built earlier by
            ' another method of the class is not carried into this INSERT.
            mstrSQL = mstrSQL & " INSERT   INTO  URPRM  ( "
            mstrSQL = mstrSQL & "  PR_SEQ    "            'モニターシーケンスⅠ
            mstrSQL = mstrSQL & " ,PR_MODE    "            'モード
            mstrSQL = mstrSQL & " ,PR_TYPE    "            '履歴タイプ
            mstrSQL = mstrSQL & " ,KAISYA  "              '会社
            mstrSQL = mstrSQL & " ,S_DATE  "              '送信生成日
            mstrSQL = mstrSQL & " ,TENPO   "              '店舗
            mstrSQL = mstrSQL & " ,REGNO   "              'レジ
            mstrSQL = mstrSQL & " ,KUBN    "              '区分（URTZT用)
            mstrSQL = mstrSQL & " ,KYAKU   "              '客№
            mstrSQL = mstrSQL & " ,DDATE   "              '伝票日付
            mstrSQL = mstrSQL & " ,DENP    "              '伝票№
            mstrSQL = mstrSQL & " ,MKUBN      "           'データ区分 (URTZTD用)
            mstrSQL = mstrSQL & " ,CCD        "           '客№(詳細単位） (URTZTD用)
            mstrSQL = mstrSQL & " ,GYO        "           '行NO
            mstrSQL = mstrSQL & " ,BGYO       "           '部門行NO
            mstrSQL = mstrSQL & " ,TANTO      "           '担当者ＣＤ
            mstrSQL = mstrSQL & " ,SIIRE      "           '仕入先
            mstrSQL = mstrSQL & " ,MAKER      "           'メーカー
            mstrSQL = mstrSQL & " ,BUMON      "           '部門
            mstrSQL = mstrSQL & " ,KYKSU      "           '行数
            mstrSQL = mstrSQL & " ,JAN        "           'JANコード
            mstrSQL = mstrSQL & " ,MIX        "           'ミックス
            mstrSQL = mstrSQL & " ,ITAK       "           '委託区分
            mstrSQL = mstrSQL & " ,TOKUBAI    "           '特売フラグ
            mstrSQL = mstrSQL & " ,TAXKUBN    "           '消費税区分
            mstrSQL = mstrSQL & " ,KOSU       "           '個数
            mstrSQL = mstrSQL & " ,DKIN       "           '伝票金額
            mstrSQL = mstrSQL & " ,DKINS      "           '伝票金額（消費税抜き
            mstrSQL = mstrSQL & " ,UKIN       "           '売上金額
            mstrSQL = mstrSQL & " ,UKINS      "           '売上金額（消費税抜き）
            mstrSQL = mstrSQL & " ,URKIN      "           '売上返品金額
            mstrSQL = mstrSQL & " ,URKINS     "           '売上返品金額（消費税抜き）
            mstrSQL = mstrSQL & " ,DKEI       "           '伝票計
            mstrSQL = mstrSQL & " ,DKEIS      "           '伝票計（消費税抜き）
            mstrSQL = mstrSQL & " ,UKEI       "           '売上計
            mstrSQL = mstrSQL & " ,UKEIS      "           '売上計（消費税抜き）
            mstrSQL = mstrSQL & " ,URKEI      "           '売上返品計
            mstrSQL = mstrSQL & " ,URKEIS     "           '売上返品計（消費税抜き）
            mstrSQL = mstrSQL & " ,NKUBN      "           '値引率区分
            mstrSQL = mstrSQL & " ,NEBK       "           '値引額(客)
            mstrSQL = mstrSQL & " ,NEBKS      "           '値引額(客・消費税抜き）
            mstrSQL = mstrSQL & " ,SKEIANBN   "           '値引額案分（伝票計）
            mstrSQL = mstrSQL & " ,MIXANBN    "           '値引額案分（ミックス）
            mstrSQL = mstrSQL & " ,TAXANBN    "           '値引額案分（非課税）
            mstrSQL = mstrSQL & " ,KYKSO      "           '行相対区分
            mstrSQL = mstrSQL & " ,KYKSO1     "           '行相対グループ№
            mstrSQL = mstrSQL & " ,UTIME      "           '登録時間
            mstrSQL = mstrSQL & " ,ZKOSIN     "           '前回更新日
            mstrSQL = mstrSQL & " ,SETDATE "
            mstrSQL = mstrSQL & " ,HENDATE "
            mstrSQL = mstrSQL & " ,DELDATE "
            mstrSQL = mstrSQL & " ,KOSDATE "
            mstrSQL = mstrSQL & " ,KOSTIME "
            mstrSQL = mstrSQL & " ,TNMTNO  "
            mstrSQL = mstrSQL & " ,PGMID   "
            mstrSQL = mstrSQL & " ,HINBAN  "              '品番
            mstrSQL = mstrSQL & " ,COLONO  "              'カラーNo
            mstrSQL = mstrSQL & " ,SIZENO  "              'サイズNo
            mstrSQL = mstrSQL & " ,KISETU  "              'シーズンNo
            mstrSQL = mstrSQL & "  ,SSIZE "                '商品サイズ
            mstrSQL = mstrSQL & "  ,COLOR "                '商品カラー
            ' Each optional column added here needs its value added under the same flag and in the
            ' same position in the value list below. If the two lists get out of step, the INSERT
            ' fails or fills the wrong columns.
            If mblnSendFlag Then
                ' The column list has 65 fixed columns. The optional ones are SENDFLAG, PACKFLAG,
                ' the six Lidea columns and BAIHENFLAG, each added only when its flag is True, so
                ' a full statement has up to 74 columns.
                mstrSQL = mstrSQL & " ,SENDFLAG "
            End If
            If mblnPackFlag Then
                mstrSQL = mstrSQL & " ,PACKFLAG "
            End If
            If mblnLidea Then
                ' These six columns must stay in the same order as their values below: PROMOTE,
                ' RMOM, STORECD_MAIN, then CHARGECB, DATEPAIED, APPLYPOINT.
                mstrSQL &= ",PROMOTE,RMOM,STORECD_MAIN"
                mstrSQL &= ",CHARGECB,DATEPAIED,APPLYPOINT"
            End If
            mstrSQL = mstrSQL & " ,MENKUBN "              '免税区分
            mstrSQL = mstrSQL & " ,MEN_KIN"               '免税不足金額
            mstrSQL = mstrSQL & " ,MEN_STATE"             '免税支払状況
            mstrSQL = mstrSQL & " ,MEN_STATE_CD"          '免税支払状況コード
            ' BAIHENFLAG is the last optional column and follows the four tax-free columns, so its
            ' value must likewise follow MEN_STATE_CD on the value side.
            If mbln売変フラグ Then
                mstrSQL = mstrSQL & " ,BAIHENFLAG"
            End If
            mstrSQL = mstrSQL & "     )  VALUES (  "
            ' PR_SEQ receives mintMoniterSEQ as it stands. Neither writer in this file changes it,
            ' so rows written between changes made elsewhere share the same sequence number.
            mstrSQL = mstrSQL & "   " & mintMoniterSEQ
            mstrSQL = mstrSQL & " , " & intMODE
            mstrSQL = mstrSQL & " , " & intTYPE
            mstrSQL = mstrSQL & " , " & mintKaisya
            mstrSQL = mstrSQL & " , " & mudtKey.intS_DATE
            mstrSQL = mstrSQL & " , " & mudtKey.intTENPO
            mstrSQL = mstrSQL & " , " & mudtKey.intREGNO
            mstrSQL = mstrSQL & " , " & mudtKey.intKUBN
            mstrSQL = mstrSQL & " , " & mudtKey.lngKYAKU
            mstrSQL = mstrSQL & " , " & mudtKey.intDDATE
            mstrSQL = mstrSQL & " , " & mudtKey.intDENP
            mstrSQL = mstrSQL & " , " & .intMKUBN
            ' CCD takes the slip-level mudtKey.lngCCD, not a field of the detail line, even though
            ' it sits among the detail columns.
            mstrSQL = mstrSQL & " , " & mudtKey.lngCCD
            mstrSQL = mstrSQL & " , " & .intGYO
            mstrSQL = mstrSQL & " , " & .intBGYO
            mstrSQL = mstrSQL & " , " & mlngTANTO
            mstrSQL = mstrSQL & " , " & .intSIIRE
            mstrSQL = mstrSQL & " , " & .intMAKER
            mstrSQL = mstrSQL & " , " & .intBUMON
            mstrSQL = mstrSQL & " , " & .intKYKSU
            mstrSQL = mstrSQL & " , " & .lngJAN
            mstrSQL = mstrSQL & " , " & .intMIX
            mstrSQL = mstrSQL & " , " & .intITAK
            mstrSQL = mstrSQL & " , " & .intTOKUBAI
            mstrSQL = mstrSQL & " , " & .intTAXKUBN
            ' Quantity and the DKEI, UKEI and URKEI totals are multiplied by mintSign, while DKIN,
            ' DKINS, UKIN, UKINS, URKIN and URKINS are written as stored. With mintSign = -1, a
            ' quantity of 3 is written as -3. URKEI and URKEIS are fed from decURKEN and decURKES.
            mstrSQL = mstrSQL & " , " & .decKOSU * mintSign
            mstrSQL = mstrSQL & " , " & .decDKIN
            mstrSQL = mstrSQL & " , " & .decDKINS
            mstrSQL = mstrSQL & " , " & .decUKIN
            mstrSQL = mstrSQL & " , " & .decUKINS
            mstrSQL = mstrSQL & " , " & .decURKIN
            mstrSQL = mstrSQL & " , " & .decURKINS
            mstrSQL = mstrSQL & " , " & .decDKEI * mintSign
            mstrSQL = mstrSQL & " , " & .decDKEIS * mintSign
            mstrSQL = mstrSQL & " , " & .decUKEI * mintSign
            mstrSQL = mstrSQL & " , " & .decUKEIS * mintSign
            mstrSQL = mstrSQL & " , " & .decURKEN * mintSign
            mstrSQL = mstrSQL & " , " & .decURKES * mintSign
            mstrSQL = mstrSQL & " , " & .intNKUBN
            ' The discount and apportioned amounts are negated after the sign is applied. With
            ' decNEBK = 100, the column gets -100 when mintSign is 1 and 100 when mintSign is -1.
            mstrSQL = mstrSQL & " , " & (.decNEBK * mintSign * -1)
            mstrSQL = mstrSQL & " , " & (.decNEBKS * mintSign * -1)
            mstrSQL = mstrSQL & " , " & (.decSKEIANBN * mintSign * -1)
            mstrSQL = mstrSQL & " , " & (.decMIXANBN * mintSign * -1)
            mstrSQL = mstrSQL & " , " & (.decTAXANBN * mintSign * -1)
            mstrSQL = mstrSQL & " , " & .intKYKSO
            mstrSQL = mstrSQL & " , " & .intKYKSO1
            mstrSQL = mstrSQL & " , " & .intUTIME
            mstrSQL = mstrSQL & " , " & .intZKOSIN
            ' SETDATE and KOSDATE both receive mintSysDate and KOSTIME receives mintSysTime, while
            ' HENDATE and DELDATE are written as 0. A newly written history row therefore carries
            ' no change or delete date.
            mstrSQL = mstrSQL & " , " & mintSysDate
            mstrSQL = mstrSQL & " , 0 "
            mstrSQL = mstrSQL & " , 0 "
            mstrSQL = mstrSQL & " , " & mintSysDate
            mstrSQL = mstrSQL & " , " & mintSysTime
            mstrSQL = mstrSQL & " , " & mintTNMTNO
            ' Text values are wrapped in single quotes with any embedded single quote doubled. A
            ' program ID or part number containing an apostrophe therefore still forms one SQL
            ' string literal.
            mstrSQL = mstrSQL & " , '" & Replace(mstrPGMID, "'", "''") & "'"
            mstrSQL = mstrSQL & " , '" & Replace(.strHINBAN, "'", "''") & "'"
            mstrSQL = mstrSQL & " , " & .intCOLONO
            mstrSQL = mstrSQL & " , " & .intSIZENO
            mstrSQL = mstrSQL & " , " & .intKISETU
            ' SSIZE receives the size name and COLOR the colour name, matching the column order
            ' above.
            mstrSQL = mstrSQL & " ,'" & Replace(strSIZENAME, "'", "''") & "'"
            mstrSQL = mstrSQL & " ,'" & Replace(strCOLONAME, "'", "''") & "'"
            ' The value side tests the same flag fields as the column side, and nothing between
            ' the two changes them, so both lists include the same optional entries.
            If mblnSendFlag Then
                mstrSQL = mstrSQL & " , " & .intSENDFLAG
            End If
            If mblnPackFlag Then
                mstrSQL = mstrSQL & " , " & .intPACKFLAG
            End If
            If mblnLidea Then
                ' String.Format prefixes each value with a comma and writes it with default
                ' formatting. PROMOTE, RMOM and STORECD_MAIN receive intPromote, intRmOm and
                ' intStoreCdMain.
                mstrSQL &= String.Format(",{0},{1},{2}", .intPromote,
                                        .intRmOm,
                                        .intStoreCdMain)
                ' CHARGECB is fed from lngChargeDb, DATEPAIED from intDatePaid and APPLYPOINT from
                ' lngApplyPoint.
                mstrSQL &= String.Format(",{0},{1},{2}", .lngChargeDb,
                                        .intDatePaid,
                                        .lngApplyPoint)
            End If
            mstrSQL = mstrSQL & " , " & .intMENKUBN
            mstrSQL = mstrSQL & " , " & .intMEN_KIN
            ' MEN_STATE is the only quoted value among the four tax-free columns; the other three
            ' are written as bare numbers.
            mstrSQL = mstrSQL & " , '" & Replace(.strMEN_STATE, "'", "''") & "'"
            mstrSQL = mstrSQL & " , " & .intMEN_STATE_CD
            If mbln売変フラグ Then
                mstrSQL = mstrSQL & " , " & .intBAIHENFLAG
            End If
            ' The result of FncSQL_Write_Exec replaces the initial True, so a failed INSERT is
            ' reported to the caller as whatever that function returns.
            mstrSQL = mstrSQL & "     ) "
            '　SQL 実行
            Fnc売上明細履歴_Write_Syori = FncSQL_Write_Exec()

        End With     ' mudtM(intLine) END

    End Function

    ' -------------------------------------------------------------------------------
    '   履歴テーブル（売上合計）書き込み処理
    '   　履歴データ登録
    '       URPRT  （売上金額データＣＳＶ出力処理　　用）
    '       URPRTW （売上データワーク出力処理        用）
    ' -------------------------------------------------------------------------------
    Function Fnc売上合計履歴_Write_Syori(ByVal intMODE As Integer, ByVal intLine As Integer) As Boolean
        ' Writes one URPRT history row for mudtT(intLine), setting mintSign from the slip kind
        ' first.
        ' 戻り値初期化
        Fnc売上合計履歴_Write_Syori = True

        ' The history check comes before mintSign is touched. When history is off, mintSign keeps
        ' its previous value and no row is built.
        mblnMoniter = mobjcommDB.Xml初期設定.Xml履歴実行
        If mblnMoniter = False Then
            '　履歴実行しない場合、処理せず　(正常終了)
            Exit Function
        End If

        ' 計数符号判定
        '（伝票区分＝１～１０は計上金額なので符号－.売上データ補正件数のマイナス件数は処理しない）
        If mudtT(intLine).intDKUBN <= 10 Then
            ' For DKUBN of 10 or less, the sign is left to subSign_Check. Above 10 it is forced to
            ' 1, so a DKUBN of 12 with DecDATA1 = 500 writes 500. Because mintSign is a class
            ' field, the value chosen here remains after the call, and a later detail write
            ' multiplies by it.
            subSign_Check()
        Else
            mintSign = 1
        End If

        ' Unlike the detail writer, the history check and sign choice happen before the With
        ' block, and no text is trimmed before building the INSERT.
        With mudtT(intLine)
            'INSERT用　 SQL 編集
            mstrSQL = ""
            mstrSQL = mstrSQL & " INSERT   INTO  URPRT  ( "
            mstrSQL = mstrSQL & "  PR_SEQ    "            'モニターシーケンスⅠ
            mstrSQL = mstrSQL & " ,PR_MODE   "            'モード
            mstrSQL = mstrSQL & " ,KAISYA  "              '会社
            mstrSQL = mstrSQL & " ,S_DATE  "              '送信生成日
            mstrSQL = mstrSQL & " ,TENPO   "              '店舗
            mstrSQL = mstrSQL & " ,REGNO   "              'レジ
            mstrSQL = mstrSQL & " ,KUBN    "              '区分（URTZT用)
            mstrSQL = mstrSQL & " ,KYAKU   "              '客№
            mstrSQL = mstrSQL & " ,CCD     "              '客№(詳細単位)
            mstrSQL = mstrSQL & " ,DDATE   "              '伝票日付
            mstrSQL = mstrSQL & " ,DENP    "              '伝票№
            mstrSQL = mstrSQL & " ,GYO     "              '行NO
            mstrSQL = mstrSQL & " ,TANTO   "              '担当者ＣＤ
            mstrSQL = mstrSQL & " ,KYKSO   "              '行相対区分
            mstrSQL = mstrSQL & " ,UTIME   "              '登録時間
            mstrSQL = mstrSQL & " ,DKUBN   "              '伝票区分
            mstrSQL = mstrSQL & " ,DATA1   "              '売上金額データ１
            mstrSQL = mstrSQL & " ,DATA2   "              '売上金額データ２
            mstrSQL = mstrSQL & " ,DATA3   "              '売上金額データ３
            mstrSQL = mstrSQL & " ,DATA4   "              '売上金額データ４
            mstrSQL = mstrSQL & " ,DATA5   "              '売上金額データ５
            mstrSQL = mstrSQL & " ,DATA6   "              '売上金額データ６
            mstrSQL = mstrSQL & " ,DATA7   "              '売上金額データ７
            mstrSQL = mstrSQL & " ,DATA8   "              '売上金額データ８
            mstrSQL = mstrSQL & " ,DATA9   "              '売上金額データ９
            mstrSQL = mstrSQL & " ,DATA10  "              '売上金額データ10
            mstrSQL = mstrSQL & " ,DATA11  "              '売上金額データ11
            mstrSQL = mstrSQL & " ,DATA12  "              '売上金額データ12
            mstrSQL = mstrSQL & " ,DATA13  "              '売上金額データ13
            mstrSQL = mstrSQL & " ,MEMO1         "        '売上金額データ付属項目１
            mstrSQL = mstrSQL & " ,MEMO2         "        '売上金額データ付属項目２
            mstrSQL = mstrSQL & " ,SETDATE       "        '仮登録日付
            mstrSQL = mstrSQL & " ,HENDATE       "        '変更登録日付
            mstrSQL = mstrSQL & " ,DELDATE       "        '削除登録日付
            mstrSQL = mstrSQL & " ,KOSDATE       "        '更新日付
            mstrSQL = mstrSQL & " ,KOSTIME       "        '更新時間
            mstrSQL = mstrSQL & " ,TNMTNO        "        '端末№
            mstrSQL = mstrSQL & " ,PGMID         "        'プログラムID
            mstrSQL = mstrSQL & "     )  Values (  "
            mstrSQL = mstrSQL & "   " & mintMoniterSEQ
            mstrSQL = mstrSQL & " , " & intMODE
            mstrSQL = mstrSQL & " , " & mintKaisya
            mstrSQL = mstrSQL & " , " & mudtKey.intS_DATE
            mstrSQL = mstrSQL & " , " & mudtKey.intTENPO
            mstrSQL = mstrSQL & " , " & mudtKey.intREGNO
            mstrSQL = mstrSQL & " , " & mudtKey.intKUBN
            mstrSQL = mstrSQL & " , " & mudtKey.lngKYAKU
            mstrSQL = mstrSQL & " , " & mudtKey.lngCCD
            mstrSQL = mstrSQL & " , " & mudtKey.intDDATE
            mstrSQL = mstrSQL & " , " & mudtKey.intDENP
            ' GYO receives intLine itself, the index into mudtT, rather than a line number field
            ' of the total record.
            mstrSQL = mstrSQL & " , " & intLine
            mstrSQL = mstrSQL & " , " & mlngTANTO
            mstrSQL = mstrSQL & " , " & .intKYKSO
            mstrSQL = mstrSQL & " , " & .intUTIME
            mstrSQL = mstrSQL & " , " & .intDKUBN
            ' All thirteen amounts DATA1 to DATA13 are multiplied by the same mintSign, so with
            ' mintSign = -1 every amount in the row flips sign together.
            mstrSQL = mstrSQL & " , " & .DecDATA1 * mintSign
            mstrSQL = mstrSQL & " , " & .DecDATA2 * mintSign
            mstrSQL = mstrSQL & " , " & .DecDATA3 * mintSign
            mstrSQL = mstrSQL & " , " & .DecDATA4 * mintSign
            mstrSQL = mstrSQL & " , " & .DecDATA5 * mintSign
            mstrSQL = mstrSQL & " , " & .DecDATA6 * mintSign
            mstrSQL = mstrSQL & " , " & .DecDATA7 * mintSign
            mstrSQL = mstrSQL & " , " & .DecDATA8 * mintSign
            mstrSQL = mstrSQL & " , " & .DecDATA9 * mintSign
            mstrSQL = mstrSQL & " , " & .DecDATA10 * mintSign
            mstrSQL = mstrSQL & " , " & .DecDATA11 * mintSign
            mstrSQL = mstrSQL & " , " & .DecDATA12 * mintSign
            mstrSQL = mstrSQL & " , " & .DecDATA13 * mintSign
            ' MEMO1 and MEMO2 get the same quote doubling as the other text values.
            mstrSQL = mstrSQL & " , '" & Replace(.strMEMO1, "'", "''") & "'"
            mstrSQL = mstrSQL & " , '" & Replace(.strMEMO2, "'", "''") & "'"
            ' The stamps follow the detail writer: SETDATE and KOSDATE get the system date,
            ' HENDATE and DELDATE get 0, and KOSTIME gets the system time.
            mstrSQL = mstrSQL & " , " & mintSysDate
            mstrSQL = mstrSQL & " , 0 "
            mstrSQL = mstrSQL & " , 0 "
            mstrSQL = mstrSQL & " , " & mintSysDate
            mstrSQL = mstrSQL & " , " & mintSysTime
            mstrSQL = mstrSQL & " , " & mintTNMTNO
            mstrSQL = mstrSQL & " , '" & Replace(mstrPGMID, "'", "''") & "'"
            mstrSQL = mstrSQL & "     ) "

            '　SQL 実行
            Fnc売上合計履歴_Write_Syori = FncSQL_Write_Exec()

        End With     ' mudtT(intLine) END

    End Function

    ' -------------------------------------------------------------------------------
    '   売上データのレコード数チェック処理
    '       引数      ： なし
    '       返り値    ： 件数（SQLエラー時は -1）
    '       機能説明  ： URTZTにデータが存在しないこと(表示用)
    '   変更場所 ::  ADD 2015/04/24
    ' -------------------------------------------------------------------------------
    Function Fnc売上_Data_Chk() As Integer

        ' The result is the count of matching URTZT rows, 0 when there are none, and -1 when the
        ' read itself fails.
        Fnc売上_Data_Chk = 0


        ' URTZT Read SQL 編集
        mstrSQL = ""

        mstrSQL = mstrSQL & " SELECT "
        mstrSQL = mstrSQL & "    COUNT(*) AS COUNT"
        mstrSQL = mstrSQL & "   FROM URTZT "
        mstrSQL = mstrSQL & " WHERE "

        ' Only rows of the current company are counted. DELDATE = 0 drops rows that carry a delete
        ' date, DKUBN = 0 keeps only the sales amount rows, and KUBN must be 1 or 2.
        mstrSQL = mstrSQL & "       KAISYA  = " & mintKaisya
        mstrSQL = mstrSQL & "   AND DELDATE = 0 " '  削除データを除く。
        mstrSQL = mstrSQL & "   AND DKUBN   = 0 " '  売上データ（売上金額）分
        mstrSQL = mstrSQL & "   AND KUBN in ( 1 , 2 ) "

        ' Each BETWEEN includes both ends, so equal from and to values select exactly that value.
        ' A from value above its to value matches nothing and yields 0. The range fields must be
        ' filled before calling.
        mstrSQL = mstrSQL & "   AND S_DATE BETWEEN  " & intInS_Date_F & " AND " & intInS_Date_T
        mstrSQL = mstrSQL & "   AND TENPO  BETWEEN  " & intInTENPO_F & " AND " & intInTENPO_T
        mstrSQL = mstrSQL & "   AND REGNO  BETWEEN  " & intInREGNO_F & " AND " & intInREGNO_T
        mstrSQL = mstrSQL & "   AND KYAKU  BETWEEN  " & lngInKYAKU_F & " AND " & lngInKYAKU_T
        mstrSQL = mstrSQL & "   AND DENP   BETWEEN  " & intInDENP_F & " AND " & intInDENP_T
        mstrSQL = mstrSQL & "   AND TANTO  BETWEEN  " & lngInTANTO_F & " AND " & lngInTANTO_T

        ' A successful fncSQL_Read_Exec leaves the result in mdrdMate, which is read here.
        If fncSQL_Read_Exec() = True Then

            If mdrdMate.Read Then

                ' COUNT(*) gives one row, and a null value or a missing row both return 0, the
                ' same as no matching data.
                If IsDBNull(mdrdMate("COUNT")) Then
                    Fnc売上_Data_Chk = 0 '-- 存在しない場合

                Else
                    Fnc売上_Data_Chk = CInt(mdrdMate("COUNT"))

                End If

            Else
                Fnc売上_Data_Chk = 0
            End If

        Else
            ' The -1 lets a caller tell a failed query from zero rows, so it must be tested before
            ' the result is used as a count.
            Fnc売上_Data_Chk = -1
        End If

        ' キーバッファがカーソルオープン中の場合、クローズする
        If Not (mdrdMate Is Nothing) Then
            ' The reader is closed on every path, including after a failed read if a reader
            ' exists. The next statement run through the shared mdrdMate then starts with no open
            ' cursor.
            If mdrdMate.IsClosed = False Then
                mdrdMate.Close()
            End If
        End If

    End Function


End Class
