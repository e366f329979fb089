' Builds the text of SQL statements for the URTZM detail table into the shared field mstrSQL: an
' INSERT for one detail line, an UPDATE for one existing line, and a logical delete that stamps
' DELDATE. Each builder takes the slip key from mudtKey, the company from mintKaisya and the line
' values from either a passed Data_M or the array mudtM. None of these routines runs the
' statement, and each overwrites mstrSQL, so the caller has to run one statement before building
' the next. Optional columns are added only when their flag is set, and each flag guards both the
' column name and its value. Values are written as literals; strings have their single quotes
' doubled.
Option Strict Off
Option Explicit On

Imports System.Data.OracleClient

Partial Public Class ClsURTZ

#Region " SQL文作成処理 "

    '----------------------------------------------------------------------
    '機能         ：納品テーブル f
    '返り値       ：None
    '機能説明     ：f書込文字（SQL）作成
    '備考         ：None
    '----------------------------------------------------------------------
    Private Sub subMakeSQL_Insert_M(ByVal Item As Data_M)
        ' These locals hold the shortened size and colour names; only they, not Item's own fields,
        ' are written to SSIZE and COLOR further down.
        Dim strCOLONAME As String = ""
        Dim strSIZENAME As String = ""

        ' Both names go through Fncバイトカット with a limit of 10 before quoting. Item's fields are not
        ' assigned here, so the caller's data keeps the full names.
        strCOLONAME = Fncバイトカット(Item.strCOLONAME, 10)             '更新時にはバイトカットした値を格納するよう変更
        strSIZENAME = Fncバイトカット(Item.strSIZENAME, 10)             '更新時にはバイトカットした値を格納するよう変更

        ' Both checks run again on every call and store their results in class fields. This
        ' ensures the column list and the VALUES list built below are decided by the same results
        ' within this call.
        mblnSendFlag = Fnc送信フラグ_Check()        '処理対象店が送信フラグを持っているかチェック
        mblnPackFlag = FncPACKFLAG_Check()          '処理対象店がPACKFLAGを持っているかチェック

        ' Clearing mstrSQL discards whatever statement the previous builder left there.
        mstrSQL = ""
        mstrSQL = mstrSQL & " INSERT   INTO  URTZM  ( "
        mstrSQL = mstrSQL & "  KAISYA  "       '会社CD   00
        mstrSQL = mstrSQL & " ,S_DATE  "       '単位日付 00
        mstrSQL = mstrSQL & " ,TENPO   "       '店        00
        mstrSQL = mstrSQL & " ,REGNO   "       'REGNo     00
        mstrSQL = mstrSQL & " ,KUBN    "       '処理区分  00
        mstrSQL = mstrSQL & " ,KYAKU   "       '客        00
        mstrSQL = mstrSQL & " ,DDATE   "       '伝票日付  00
        mstrSQL = mstrSQL & " ,DENP    "       '伝票      00
        mstrSQL = mstrSQL & " ,MKUBN      "
        mstrSQL = mstrSQL & " ,CCD        "
        mstrSQL = mstrSQL & " ,GYO        "
        mstrSQL = mstrSQL & " ,BGYO       "
        mstrSQL = mstrSQL & " ,TANTO      "    'LNT005
        mstrSQL = mstrSQL & " ,SIIRE      "    'LNT005
        mstrSQL = mstrSQL & " ,MAKER      "    'LNT005
        mstrSQL = mstrSQL & " ,BUMON      "    'LNT005
        mstrSQL = mstrSQL & " ,KYKSU      "    'LNT005
        mstrSQL = mstrSQL & " ,JAN        "
        mstrSQL = mstrSQL & " ,MIX        "
        mstrSQL = mstrSQL & " ,ITAK       "    'LNT005
        mstrSQL = mstrSQL & " ,TOKUBAI    "    'LNT005
        mstrSQL = mstrSQL & " ,TAXKUBN    "    'LNT005
        mstrSQL = mstrSQL & " ,KOSU       "
        mstrSQL = mstrSQL & " ,DKIN       "
        mstrSQL = mstrSQL & " ,DKINS      "    'LNT005
        mstrSQL = mstrSQL & " ,UKIN       "
        mstrSQL = mstrSQL & " ,UKINS      "    'LNT005
        mstrSQL = mstrSQL & " ,URKIN      "
        mstrSQL = mstrSQL & " ,URKINS     "    'LNT005
        mstrSQL = mstrSQL & " ,DKEI       "
        mstrSQL = mstrSQL & " ,DKEIS      "    'LNT005
        mstrSQL = mstrSQL & " ,UKEI       "
        mstrSQL = mstrSQL & " ,UKEIS      "    'LNT005
        mstrSQL = mstrSQL & " ,URKEI      "
        mstrSQL = mstrSQL & " ,URKEIS     "    'LNT005
        mstrSQL = mstrSQL & " ,NKUBN      "    'LNT005
        mstrSQL = mstrSQL & " ,NEBK       "
        mstrSQL = mstrSQL & " ,NEBKS      "    'LNT005
        mstrSQL = mstrSQL & " ,SKEIANBN   "    'LNT005
        mstrSQL = mstrSQL & " ,MIXANBN    "
        mstrSQL = mstrSQL & " ,TAXANBN    "    'LNT005
        mstrSQL = mstrSQL & " ,KYKSO      "    'LNT005
        mstrSQL = mstrSQL & " ,KYKSO1     "
        mstrSQL = mstrSQL & " ,UTIME      "
        mstrSQL = mstrSQL & " ,ZKOSIN     "    'LNT005
        mstrSQL = mstrSQL & " ,SETDATE "
        mstrSQL = mstrSQL & " ,HENDATE "
        mstrSQL = mstrSQL & " ,DELDATE "
        mstrSQL = mstrSQL & " ,KOSDATE "
        mstrSQL = mstrSQL & " ,KOSTIME "
        mstrSQL = mstrSQL & " ,TNMTNO  "
        mstrSQL = mstrSQL & " ,PGMID   "
        mstrSQL = mstrSQL & " ,HINBAN  "       'LNT007
        mstrSQL = mstrSQL & " ,COLONO  "
        mstrSQL = mstrSQL & " ,SIZENO  "
        mstrSQL = mstrSQL & " ,KISETU  "
        mstrSQL = mstrSQL & "  ,SSIZE "
        mstrSQL = mstrSQL & "  ,COLOR "
        ' Each optional column added here must have a value added at the same position in VALUES
        ' under the same test; otherwise the column and value counts no longer match.
        If mblnSendFlag = True Then
            mstrSQL = mstrSQL & " ,SENDFLAG "
        End If
        If mblnPackFlag = True Then
            mstrSQL = mstrSQL & " ,PACKFLAG "
        End If
        ' mblnLidea is only read here and is not re-evaluated by this routine. Its six columns
        ' match the six values added by the two String.Format calls further down, in the same
        ' order.
        If mblnLidea = True Then
            mstrSQL = mstrSQL & ",PROMOTE,RMOM,STORECD_MAIN"
            mstrSQL = mstrSQL & ",CHARGECB,DATEPAIED,APPLYPOINT"
        End If
        mstrSQL = mstrSQL & " ,MENKUBN"
        mstrSQL = mstrSQL & " ,MEN_KIN"
        mstrSQL = mstrSQL & " ,MEN_STATE"
        mstrSQL = mstrSQL & " ,MEN_STATE_CD"
        ' mbln売変フラグ is also only read here. BAIHENFLAG is the last optional column, so its value
        ' must also stay last in VALUES.
        If mbln売変フラグ = True Then
            mstrSQL = mstrSQL & "  ,BAIHENFLAG "
        End If
        mstrSQL = mstrSQL & "     )  VALUES (  "
        ' Numbers are concatenated directly with &, and Option Strict Off allows the implicit
        ' conversion to text. The column order above decides which value lands in which column.
        mstrSQL = mstrSQL & "   " & mintKaisya                      '会社CD
        mstrSQL = mstrSQL & " , " & mudtKey.intS_DATE               '単位日付
        mstrSQL = mstrSQL & " , " & mudtKey.intTENPO                '店
        mstrSQL = mstrSQL & " , " & mudtKey.intREGNO                'REGNo
        mstrSQL = mstrSQL & " , " & mudtKey.intKUBN                 '処理区分
        mstrSQL = mstrSQL & " , " & mudtKey.lngKYAKU                '客
        mstrSQL = mstrSQL & " , " & mudtKey.intDDATE                '伝票日付
        mstrSQL = mstrSQL & " , " & mudtKey.intDENP                 '納品№
        mstrSQL = mstrSQL & " , " & Item.intMKUBN                   '明細区分
        ' CCD comes from the slip key, not from the line, so every line of one slip gets the same
        ' code.
        mstrSQL = mstrSQL & " , " & mudtKey.lngCCD                  'コード
        mstrSQL = mstrSQL & " , " & Item.intGYO                     '行№
        mstrSQL = mstrSQL & " , " & Item.intBGYO                    '分類行№
        mstrSQL = mstrSQL & " , " & mlngTANTO                       '担当者               'LNT005
        mstrSQL = mstrSQL & " , " & Item.intSIIRE                   '仕入先               'LNT005
        mstrSQL = mstrSQL & " , " & Item.intMAKER                   'メーカー             'LNT005
        mstrSQL = mstrSQL & " , " & Item.intBUMON                   '部門                 'LNT005
        mstrSQL = mstrSQL & " , " & Item.intKYKSU                   '許容数               'LNT005
        mstrSQL = mstrSQL & " , " & Item.lngJAN                     'JAN
        mstrSQL = mstrSQL & " , " & Item.intMIX                     'ミックスフラグ
        mstrSQL = mstrSQL & " , " & Item.intITAK                    '委託区分             'LNT005
        mstrSQL = mstrSQL & " , " & Item.intTOKUBAI                 '特売区分             'LNT005
        mstrSQL = mstrSQL & " , " & Item.intTAXKUBN                 '税込区分             'LNT005
        ' mintSign is applied to the quantity and to the total columns, but not to the unit
        ' amounts DKIN, UKIN and URKIN. For example, KOSU 3 with mintSign -1 is stored as -3.
        mstrSQL = mstrSQL & " , " & Item.decKOSU * mintSign         '個数
        mstrSQL = mstrSQL & " , " & Item.decDKIN                    '原価金額
        mstrSQL = mstrSQL & " , " & Item.decDKINS                   '原価税金額           'LNT005
        mstrSQL = mstrSQL & " , " & Item.decUKIN                    '売上金額
        mstrSQL = mstrSQL & " , " & Item.decUKINS                   '売上税金額           'LNT005
        mstrSQL = mstrSQL & " , " & Item.decURKIN                   '売上売変金額
        mstrSQL = mstrSQL & " , " & Item.decURKINS                  '売上売変税金額       'LNT005
        mstrSQL = mstrSQL & " , " & Item.decDKEI * mintSign         '原価計
        mstrSQL = mstrSQL & " , " & Item.decDKEIS * mintSign        '原価税金額計         'LNT005
        mstrSQL = mstrSQL & " , " & Item.decUKEI * mintSign         '売上計
        mstrSQL = mstrSQL & " , " & Item.decUKEIS * mintSign        '売上税込計           'LNT005
        mstrSQL = mstrSQL & " , " & Item.decURKEN * mintSign        '売上売変合計         'LNT005
        mstrSQL = mstrSQL & " , " & Item.decURKES * mintSign        '売上売変税込合計     'LNT005
        mstrSQL = mstrSQL & " , " & Item.intNKUBN                   '値入計算区分         'LNT005
        ' The markdown and apportion amounts get an extra factor of -1. NEBK 50 is stored as -50
        ' when mintSign is 1, and as 50 when mintSign is -1.
        mstrSQL = mstrSQL & " , " & Item.decNEBK * mintSign * -1    '値入額(マイナス)
        mstrSQL = mstrSQL & " , " & Item.decNEBKS * mintSign * -1   '値入税込額(マイナス)     'LNT005
        mstrSQL = mstrSQL & " , " & Item.decSKEIANBN * mintSign * -1  '値入計算区分集計結果   'LNT005
        mstrSQL = mstrSQL & " , " & Item.decMIXANBN * mintSign * -1 '値入計算区分集計結果
        mstrSQL = mstrSQL & " , " & Item.decTAXANBN * mintSign * -1 '値入計算区分集計結果     'LNT005
        mstrSQL = mstrSQL & " , " & Item.intKYKSO                   '許容数総数           'LNT005
        mstrSQL = mstrSQL & " , " & Item.intKYKSO1                  '許容数総数           'LNT005
        mstrSQL = mstrSQL & " , " & Item.intUTIME                   '売上時点             'LNT005
        mstrSQL = mstrSQL & " , " & Item.intZKOSIN                  '在庫更新             'LNT005
        ' SETDATE and KOSDATE both get the system date at insert time, while HENDATE starts at 0.
        mstrSQL = mstrSQL & " , " & mintSysDate                     'データセット日
        mstrSQL = mstrSQL & " , 0 "                                 '変換日
        ' For a KUBN from 91 through 94 inclusive, the row is inserted already carrying today's
        ' DELDATE. Because the UPDATE and delete builders match only DELDATE = 0, such rows are
        ' never reached by them.
        If 91 <= mudtKey.intKUBN And _
            mudtKey.intKUBN <= 94 Then
            mstrSQL = mstrSQL & " , " & mintSysDate                   '削除日
        Else
            mstrSQL = mstrSQL & " , 0 "                               '削除日
        End If
        mstrSQL = mstrSQL & " , " & mintSysDate                     '更新日
        mstrSQL = mstrSQL & " , " & mintSysTime                     '更新時刻
        mstrSQL = mstrSQL & " , " & mintTNMTNO                      '端末№
        ' Doubling each single quote keeps the value inside one SQL literal; O'B becomes 'O''B'.
        ' The same rule is used for every string value in this file.
        mstrSQL = mstrSQL & " , '" & Replace(mstrPGMID, "'", "''") & "'"                'プログラムID
        mstrSQL = mstrSQL & " , '" & Replace(Item.strHINBAN, "'", "''") & "'"           '品番
        mstrSQL = mstrSQL & " , " & Item.intCOLONO                  'カラーNO
        mstrSQL = mstrSQL & " , " & Item.intSIZENO                  'サイズNO
        mstrSQL = mstrSQL & " , " & Item.intKISETU                  '季節
        ' The size name is written before the colour name, which matches the SSIZE, COLOR order in
        ' the column list.
        mstrSQL = mstrSQL & " ,'" & Replace(strSIZENAME, "'", "''") & "'"       'サイズ名称
        mstrSQL = mstrSQL & " ,'" & Replace(strCOLONAME, "'", "''") & "'"       'カラー名称
        If mblnSendFlag = True Then
            mstrSQL = mstrSQL & " , " & Item.intSENDFLAG                '送信フラグ
        End If
        If mblnPackFlag = True Then
            mstrSQL = mstrSQL & " , " & Item.intPACKFLAG                'PACKFLAG
        End If
        If mblnLidea = True Then
            ' String.Format writes each value with a leading comma and no spaces. This gives three
            ' values per call, matching PROMOTE, RMOM, STORECD_MAIN and then CHARGECB, DATEPAIED,
            ' APPLYPOINT.
            mstrSQL &= String.Format(",{0},{1},{2}", Item.intPromote, Item.intRmOm, Item.intStoreCdMain)
            mstrSQL &= String.Format(",{0},{1},{2}", Item.lngChargeDb, Item.intDatePaid, Item.lngApplyPoint)
        End If
        ' The tax-free columns are always present, whatever the flags. MEN_STATE is the only one
        ' quoted as a string.
        mstrSQL = mstrSQL & " , " & Item.intMENKUBN                  '免税区分
        mstrSQL = mstrSQL & " , " & Item.intMEN_KIN                  '免税金額
        mstrSQL = mstrSQL & " , '" & Replace(Item.strMEN_STATE, "'", "''") & "'"         '免税時状態
        mstrSQL = mstrSQL & " , " & Item.intMEN_STATE_CD             '免税時状態コード
        If mbln売変フラグ = True Then
            mstrSQL = mstrSQL & " , " & Item.intBAIHENFLAG       '売変フラグ
        End If
        ' This closes the VALUES list. The statement is complete only once this line has run.
        mstrSQL = mstrSQL & "     ) "

    End Sub

    '----------------------------------------------------------------------
    '機能         ：納品テーブル f
    '返り値       ：None
    '機能説明     ：f書込文字（SQL）作成
    '備考         ：None
    '----------------------------------------------------------------------
    Private Sub subMakeSQL_UpDate_M(ByVal intLine As Integer)

        ' As in the insert builder, these locals receive the shortened names. Here the line comes
        ' from mudtM(intLine), so intLine must be a valid index into that array.
        Dim strCOLONAME As String = ""
        Dim strSIZENAME As String = ""

        strCOLONAME = Fncバイトカット(mudtM(intLine).strCOLONAME, 10)    '更新時にはバイトカットした値を格納するよう変更
        strSIZENAME = Fncバイトカット(mudtM(intLine).strSIZENAME, 10)    '更新時にはバイトカットした値を格納するよう変更


        ' The flags are recomputed so that the optional SET assignments below follow the current
        ' store.
        mblnSendFlag = Fnc送信フラグ_Check()        '処理対象店が送信フラグを持っているかチェック
        mblnPackFlag = FncPACKFLAG_Check()          '処理対象店がPACKFLAGを持っているかチェック

        ' The SET list leaves out the key columns, SETDATE, DELDATE and TNMTNO, so the row keeps
        ' its identity, creation date and terminal number. Only HENDATE, KOSDATE and KOSTIME
        ' record the change.
        mstrSQL = " UPDATE URTZM SET "
        mstrSQL = mstrSQL & "  MKUBN   = " & mudtM(intLine).intMKUBN
        ' GYO is assigned the same value the WHERE clause matches on, so a line's number does not
        ' change through this statement.
        mstrSQL = mstrSQL & " ,CCD     = " & mudtKey.lngCCD
        mstrSQL = mstrSQL & " ,GYO     = " & mudtM(intLine).intGYO
        mstrSQL = mstrSQL & " ,BGYO    = " & mudtM(intLine).intBGYO
        mstrSQL = mstrSQL & " ,TANTO   = " & mlngTANTO                  'LNT005
        mstrSQL = mstrSQL & " ,SIIRE   = " & mudtM(intLine).intSIIRE     'LNT005
        mstrSQL = mstrSQL & " ,MAKER   = " & mudtM(intLine).intMAKER     'LNT005
        mstrSQL = mstrSQL & " ,BUMON   = " & mudtM(intLine).intBUMON     'LNT005
        mstrSQL = mstrSQL & " ,KYKSU   = " & mudtM(intLine).intKYKSU     'LNT005
        mstrSQL = mstrSQL & " ,JAN     = " & mudtM(intLine).lngJAN
        mstrSQL = mstrSQL & " ,MIX     = " & mudtM(intLine).intMIX
        mstrSQL = mstrSQL & " ,ITAK    = " & mudtM(intLine).intITAK      'LNT005
        mstrSQL = mstrSQL & " ,TOKUBAI = " & mudtM(intLine).intTOKUBAI   'LNT005
        mstrSQL = mstrSQL & " ,TAXKUBN = " & mudtM(intLine).intTAXKUBN   'LNT005
        ' The sign rules are the same as in the insert: quantity and totals are multiplied by
        ' mintSign, unit amounts are left as they are, and the markdown and apportion amounts are
        ' also negated.
        mstrSQL = mstrSQL & " ,KOSU    = " & mudtM(intLine).decKOSU * mintSign
        mstrSQL = mstrSQL & " ,DKIN    = " & mudtM(intLine).decDKIN
        mstrSQL = mstrSQL & " ,DKINS   = " & mudtM(intLine).decDKINS     'LNT005
        mstrSQL = mstrSQL & " ,UKIN    = " & mudtM(intLine).decUKIN
        mstrSQL = mstrSQL & " ,UKINS   = " & mudtM(intLine).decUKINS     'LNT005
        mstrSQL = mstrSQL & " ,URKIN   = " & mudtM(intLine).decURKIN
        mstrSQL = mstrSQL & " ,URKINS  = " & mudtM(intLine).decURKINS    'LNT005
        mstrSQL = mstrSQL & " ,DKEI    = " & mudtM(intLine).decDKEI * mintSign
        mstrSQL = mstrSQL & " ,DKEIS   = " & mudtM(intLine).decDKEIS * mintSign      'LNT005
        mstrSQL = mstrSQL & " ,UKEI    = " & mudtM(intLine).decUKEI * mintSign
        mstrSQL = mstrSQL & " ,UKEIS   = " & mudtM(intLine).decUKEIS * mintSign      'LNT005
        mstrSQL = mstrSQL & " ,URKEI   = " & mudtM(intLine).decURKEN * mintSign      'LNT005
        mstrSQL = mstrSQL & " ,URKEIS  = " & mudtM(intLine).decURKES * mintSign      'LNT005
        mstrSQL = mstrSQL & " ,NKUBN   = " & mudtM(intLine).intNKUBN     'LNT005
        mstrSQL = mstrSQL & " ,NEBK    = " & mudtM(intLine).decNEBK * mintSign * -1
        mstrSQL = mstrSQL & " ,NEBKS   = " & mudtM(intLine).decNEBKS * mintSign * -1     'LNT005
        mstrSQL = mstrSQL & " ,SKEIANBN = " & mudtM(intLine).decSKEIANBN * mintSign * -1     'LNT005
        mstrSQL = mstrSQL & " ,MIXANBN = " & mudtM(intLine).decMIXANBN * mintSign * -1
        mstrSQL = mstrSQL & " ,TAXANBN = " & mudtM(intLine).decTAXANBN * mintSign * -1   'LNT005
        mstrSQL = mstrSQL & " ,KYKSO   = " & mudtM(intLine).intKYKSO     'LNT005
        mstrSQL = mstrSQL & " ,KYKSO1  = " & mudtM(intLine).intKYKSO1
        mstrSQL = mstrSQL & " ,UTIME   = " & mudtM(intLine).intUTIME     'LNT005
        mstrSQL = mstrSQL & " ,ZKOSIN  = " & mudtM(intLine).intZKOSIN    'LNT005
        ' The system date goes into both HENDATE and KOSDATE, and the time into KOSTIME, so an
        ' updated row records when it was last changed.
        mstrSQL = mstrSQL & " ,HENDATE    = " & mintSysDate
        mstrSQL = mstrSQL & " ,KOSDATE    = " & mintSysDate
        mstrSQL = mstrSQL & " ,KOSTIME    = " & mintSysTime
        mstrSQL = mstrSQL & " ,PGMID      = '" & Replace(mstrPGMID, "'", "''") & "'"
        mstrSQL = mstrSQL & " ,HINBAN     = '" & Replace(mudtM(intLine).strHINBAN, "'", "''") & "'"
        mstrSQL = mstrSQL & " ,COLONO     = " & mudtM(intLine).intCOLONO
        mstrSQL = mstrSQL & " ,SIZENO     = " & mudtM(intLine).intSIZENO
        mstrSQL = mstrSQL & " ,KISETU     = " & mudtM(intLine).intKISETU
        ' The shortened names are quoted here in the same way as in the insert.
        mstrSQL = mstrSQL & " ,SSIZE    = '" & Replace(strSIZENAME, "'", "''") & "'"
        mstrSQL = mstrSQL & " ,COLOR    = '" & Replace(strCOLONAME, "'", "''") & "'"
        If mblnSendFlag = True Then
            mstrSQL = mstrSQL & " ,SENDFLAG     = " & mudtM(intLine).intSENDFLAG
        End If
        If mblnPackFlag = True Then
            mstrSQL = mstrSQL & " ,PACKFLAG     = " & mudtM(intLine).intPACKFLAG
        End If
        ' These are the same six optional columns as in the insert, written as name=value pairs.
        ' They are joined by commas without spaces.
        If mblnLidea = True Then
            mstrSQL &= String.Format(",PROMOTE={0},RMOM={1},STORECD_MAIN={2}", _
                              mudtM(intLine).intPromote, _
                              mudtM(intLine).intRmOm, _
                              mudtM(intLine).intStoreCdMain)
            mstrSQL &= String.Format(",CHARGECB={0},DATEPAIED={1},APPLYPOINT={2}", _
                              mudtM(intLine).lngChargeDb, _
                              mudtM(intLine).intDatePaid, _
                              mudtM(intLine).lngApplyPoint)
        End If
        ' The tax-free columns are assigned on every update, whatever the flags.
        mstrSQL = mstrSQL & " ,MENKUBN = " & mudtM(intLine).intMENKUBN
        mstrSQL = mstrSQL & " ,MEN_KIN  = " & mudtM(intLine).intMEN_KIN
        mstrSQL = mstrSQL & " ,MEN_STATE = '" & Replace(mudtM(intLine).strMEN_STATE, "'", "''") & "'"
        mstrSQL = mstrSQL & " ,MEN_STATE_CD  = " & mudtM(intLine).intMEN_STATE_CD
        If mbln売変フラグ = True Then
            mstrSQL = mstrSQL & " ,BAIHENFLAG  = " & mudtM(intLine).intBAIHENFLAG     '売変フラグ
        End If
        ' The row is matched by the full slip key plus the line's GYO, and only while DELDATE is
        ' 0. If no live row has that key, the statement changes nothing and raises no error at
        ' this point.
        mstrSQL = mstrSQL & " WHERE "
        mstrSQL = mstrSQL & "       KAISYA = " & mintKaisya
        mstrSQL = mstrSQL & "   AND S_DATE = " & mudtKey.intS_DATE
        mstrSQL = mstrSQL & "   AND TENPO  = " & mudtKey.intTENPO
        mstrSQL = mstrSQL & "   AND REGNO  = " & mudtKey.intREGNO
        mstrSQL = mstrSQL & "   AND KUBN   = " & mudtKey.intKUBN
        mstrSQL = mstrSQL & "   AND KYAKU  = " & mudtKey.lngKYAKU
        mstrSQL = mstrSQL & "   AND DDATE  = " & mudtKey.intDDATE
        mstrSQL = mstrSQL & "   AND DENP   = " & mudtKey.intDENP
        mstrSQL = mstrSQL & "   AND GYO    = " & mudtM(intLine).intGYO
        mstrSQL = mstrSQL & "   AND DELDATE= 0 "


    End Sub

    '----------------------------------------------------------------------
    '機能         ：納品テーブル f
    '返り値       ：None
    '機能説明     ：fDelete文字（SQL）作成
    '備考         ：None
    '----------------------------------------------------------------------
    Private Sub subMakeSQL_Delete_M(ByVal blnGYO_Delete As Boolean, ByVal intLine As Integer)
        ' Rows are not removed. Instead, deletion is recorded by stamping DELDATE, together with
        ' the change date and time.
        mstrSQL = " UPDATE URTZM SET "
        mstrSQL = mstrSQL & "  DELDATE    = " & mintSysDate
        mstrSQL = mstrSQL & " ,KOSDATE    = " & mintSysDate
        mstrSQL = mstrSQL & " ,KOSTIME    = " & mintSysTime
        mstrSQL = mstrSQL & " WHERE "
        ' The WHERE clause uses the same slip key as the UPDATE builder, so both statements target
        ' the same rows of a slip.
        mstrSQL = mstrSQL & "       KAISYA = " & mintKaisya
        mstrSQL = mstrSQL & "   AND S_DATE = " & mudtKey.intS_DATE
        mstrSQL = mstrSQL & "   AND TENPO  = " & mudtKey.intTENPO
        mstrSQL = mstrSQL & "   AND REGNO  = " & mudtKey.intREGNO
        mstrSQL = mstrSQL & "   AND KUBN   = " & mudtKey.intKUBN
        mstrSQL = mstrSQL & "   AND KYAKU  = " & mudtKey.lngKYAKU
        mstrSQL = mstrSQL & "   AND DDATE  = " & mudtKey.intDDATE
        mstrSQL = mstrSQL & "   AND DENP   = " & mudtKey.intDENP
        ' When blnGYO_Delete is True, only the line mudtM(intLine) is marked. When it is False,
        ' every live line of the slip is marked and intLine is not read.
        If blnGYO_Delete = True Then
            mstrSQL = mstrSQL & "  AND GYO  = " & mudtM(intLine).intGYO
        End If
        ' Rows that are already deleted are excluded, so a repeat call does not overwrite their
        ' original DELDATE.
        mstrSQL = mstrSQL & "  AND DELDATE  = 0 "

    End Sub


#End Region

End Class
