' Saves a sales slip's detail rows to URTZM and its total rows to URTZT, and reads the slip's
' parent detail rows back into mudtM. An insert first takes the highest existing line number,
' deletes the slip's child rows and writes each remaining entry through FncURTZM_Insert_SUB. That
' function also updates the product master, the stock and the transaction date. Totals are then
' deleted and rewritten, with a history row after each detail and total insert. Every step builds
' SQL in the shared mstrSQL before FncSQL_Write_Exec or fncSQL_Read_Exec runs it, and reads go
' through the shared mdrdMate reader. The slip key comes from mudtKey, and numbering and counts
' are carried in mintLast_GYO and mintIns_Co.
Option Strict Off
Option Explicit On
Partial Public Class ClsURTZ

#Region " フィールド "

#End Region


    ''' <summary>
    ''' blnCommit set to True makes this function run sub初期設定, open its own transaction on mcnnMate
    ''' and commit it, but only when every step succeeds. blnOnlyT set to True forces the totals to
    ''' be rewritten even when no detail row was inserted. The result turns False at the first
    ''' failing step, and the remaining steps are then skipped.
    ''' </summary>
    Private Function FncURTZ_Insert_Syori_Main(ByVal blnOnlyT As Boolean, ByVal blnCommit As Boolean) As Boolean
        FncURTZ_Insert_Syori_Main = True
        If blnCommit = True Then
            sub初期設定()
        End If

        ' FncURTZM_Insert_SUB stores the GYO it assigned at the entry's own index here, so entry
        ' indexes 0 to 1000 fit.
        ReDim mintudtGyo(1000)
        'LAST行の取得
        If FncURTZMLast_Gyo_Get() = True Then
            ' With blnCommit False, mtrnOracle is used as it already stands, so a caller can keep
            ' control of the transaction.
            If blnCommit = True Then
                mtrnOracle = mcnnMate.BeginTransaction()
            End If
            ' The product object is given the same transaction, so its master, stock and date
            ' updates commit together with the sales rows.
            mobjSyohn.mtrnOracle = mtrnOracle
            ' Child rows (BGYO > 0) of this slip are removed before the entries are written again,
            ' so stored children do not remain beside the new ones.
            If FncURTZM_BGyo_Delete() = True Then
                Dim i As Integer
                For i = 1 To mintM_udt_Max
                    Call subSign_Check()
                    ' Entries flagged in intchkDelete are skipped entirely: they get no insert, no
                    ' history row and no line number.
                    If mudtM(i).intchkDelete = 0 Then

                        'PACKFLAG=4以外は行カウントアップ
                        If mudtM(i).intPACKFLAG <> 4 Then
                            ' Rows with PACKFLAG 4 reuse the current line number instead of taking
                            ' a new one. For example, with a stored maximum of 5 and entries
                            ' flagged 0, 4, 0, the GYO values become 6, 6 and 7.
                            mintLast_GYO = mintLast_GYO + 1
                        End If
                        mudtM(i).intGYO = mintLast_GYO
                        'REM 20020304
                        If mudtM(i).intPACKFLAG = 0 Then
                            ' A PACKFLAG 0 entry is always saved as a parent row (BGYO 0). Other
                            ' flags keep whatever BGYO the entry already carries.
                            mudtM(i).intBGYO = 0
                        End If
                        'REM 20020403    END-----------
                        If FncURTZM_Insert_SUB(i) = True Then
                            ' A history row is written for each detail inserted. The first failure
                            ' of either the insert or its history stops the loop, and later
                            ' entries are not written.
                            If Fnc売上明細履歴_Write_Syori(1, 1, i) = False Then
                                FncURTZ_Insert_Syori_Main = False
                                Exit For
                            End If
                        Else
                            FncURTZ_Insert_Syori_Main = False
                            Exit For
                        End If
                    End If
                Next
                If FncURTZ_Insert_Syori_Main = True Then
                    ' The extra inserts from FncMakeSQL_Insert_Bara run only after every detail
                    ' entry succeeded.
                    If FncMakeSQL_Insert_Bara() = False Then
                        FncURTZ_Insert_Syori_Main = False
                    End If
                End If
                If FncURTZ_Insert_Syori_Main = True Then
                    ' The totals are rebuilt only if at least one detail insert was counted by
                    ' FncURTZM_Insert_SUB, or if the caller forces it with blnOnlyT.
                    If mintIns_Co > 0 Or blnOnlyT = True Then
                        ' Existing totals for the slip are deleted first. Then each total entry
                        ' from 1 to mintT_udt_Max is built by subMakeSQL_Insert_T into mstrSQL and
                        ' executed, followed by its history row.
                        If FncURTZT_Delete() = True Then
                            For i = 1 To mintT_udt_Max
                                Call subMakeSQL_Insert_T(i)
                                If FncSQL_Write_Exec() = True Then
                                    If Fnc売上合計履歴_Write_Syori(1, i) = False Then
                                        FncURTZ_Insert_Syori_Main = False
                                        Exit For
                                    End If
                                Else
                                    FncURTZ_Insert_Syori_Main = False
                                    Exit For
                                End If
                            Next
                        Else
                            FncURTZ_Insert_Syori_Main = False
                        End If
                    End If
                End If
            Else
                FncURTZ_Insert_Syori_Main = False
            End If
        Else
            FncURTZ_Insert_Syori_Main = False
        End If
        '10/01桁溢れ修正---------------------------------
        If FncURTZ_Insert_Syori_Main = True Then
            If blnCommit = True Then
                ' The commit happens only here, when this function opened the transaction itself
                ' and no step failed.
                mtrnOracle.Commit()
            End If
            ' The "0000/00/00" format splits the eight-digit date number into 4, 2 and 2 digit
            ' groups. Separate lines log the product add and change counts, each only when it is
            ' nonzero.
            mobjcommDB.psbログ出力("clsURTZ ,売上登録  ,売上日付 : " & Format(mudtKey.intS_DATE, "0000/00/00") & " ,売上店舗 : " & mudtKey.intTENPO & " ,売上レジ : " & mudtKey.intREGNO & " ,売上伝票番号 : " & mudtKey.intDENP & " ,担当者 : " & Format(mlngTANTO, "#############0") & " ," & mintIns_Co & "件追加登録しました。")
            If mintSyohn_Add <> 0 Then
                mobjcommDB.psbログ出力("clsURTZ ,売上登録で商品を  ," & mintSyohn_Add & " 件追加登録しました。")
            End If
            If mintSyohn_Chg <> 0 Then
                mobjcommDB.psbログ出力("clsURTZ ,売上登録で商品を     ," & mintSyohn_Chg & " 件変更登録しました。")
            End If
        End If
    End Function
    ''' <summary>
    ''' Inserts the detail entry at intLine and then applies its side effects. The insert count
    ''' rises as soon as the row itself is written, even if a later step fails. After a failed
    ''' product master step, the stock and date steps are skipped.
    ''' </summary>
    Private Function FncURTZM_Insert_SUB(ByVal intLine As Integer) As Boolean
        FncURTZM_Insert_SUB = True
        Call subMakeSQL_Insert_M(mudtM(intLine))
        If FncSQL_Write_Exec() = True Then
            mintudtGyo(intLine) = mudtM(intLine).intGYO
            mintIns_Co = mintIns_Co + 1
            If Fnc商品マスター処理(mudtM(intLine)) = True Then
                ' When mintMATE is 2, stock is always updated. For any other value, stock is
                ' updated only when mintZaikoUp is 1.
                Select Case mintMATE
                    Case 2
                        If Fnc商品マスター在庫処理(mudtM(intLine), 1) = False Then
                            FncURTZM_Insert_SUB = False
                        End If
                    Case Else
                        If mintZaikoUp = 1 Then
                            If Fnc商品マスター在庫処理(mudtM(intLine), 1) = False Then
                                FncURTZM_Insert_SUB = False
                            End If
                        End If
                End Select
            Else
                FncURTZM_Insert_SUB = False
            End If
            If FncURTZM_Insert_SUB = True Then
                With mudtM(intLine)
                    If .lngJAN > 0 Then
                        ' The date processing runs only for entries with a positive JAN, and its
                        ' result becomes the function's result. The first argument, 34, is passed
                        ' as it stands.
                        FncURTZM_Insert_SUB = mobjSyohn.Fnc取引日付_Syori(34, mudtKey.intS_DATE, mintKaisya, mudtKey.intTENPO, .lngJAN, mintSysDate, mintSysTime)
                    End If
                End With
            End If
        Else
            FncURTZM_Insert_SUB = False
        End If
    End Function
    ''' <summary>
    ''' Works like FncURTZ_Insert_Syori_Main for a caller that owns the transaction, and it neither
    ''' initializes, begins nor commits. It skips the maximum line lookup, and the totals are
    ''' rewritten only when at least one detail row was inserted, because there is no blnOnlyT here.
    ''' </summary>
    Public Function FncURTZ_Insert_Syori_Main_NoCommit() As Boolean
        Dim blnURTZ_Insert_Syori_Main As Boolean
        Dim i As Integer

        blnURTZ_Insert_Syori_Main = True
        ReDim mintudtGyo(1000)

        ' Numbering restarts at zero instead of continuing from the stored maximum, so the first
        ' counted entry gets GYO 1.
        mintLast_GYO = 0

        ' The caller must already have set mtrnOracle, because it is handed to the product object
        ' without being opened here.
        mobjSyohn.mtrnOracle = mtrnOracle
        If FncURTZM_BGyo_Delete() = True Then

            For i = 1 To mintM_udt_Max
                Call subSign_Check()
                If mudtM(i).intchkDelete = 0 Then

                    'PACKFLAG=4以外は行カウントアップ
                    If mudtM(i).intPACKFLAG <> 4 Then
                        mintLast_GYO = mintLast_GYO + 1
                    End If
                    mudtM(i).intGYO = mintLast_GYO
                    'REM 20020304
                    If mudtM(i).intPACKFLAG = 0 Then
                        mudtM(i).intBGYO = 0
                    End If
                    'REM 20020403    END-----------
                    If FncURTZM_Insert_SUB(i) = True Then
                        If Fnc売上明細履歴_Write_Syori(1, 1, i) = False Then
                            blnURTZ_Insert_Syori_Main = False
                            Exit For
                        End If
                    Else
                        blnURTZ_Insert_Syori_Main = False
                        Exit For
                    End If
                End If
            Next
            If blnURTZ_Insert_Syori_Main = True Then
                If FncMakeSQL_Insert_Bara() = False Then
                    blnURTZ_Insert_Syori_Main = False
                End If
            End If
            If blnURTZ_Insert_Syori_Main = True Then
                If mintIns_Co > 0 Then
                    If FncURTZT_Delete() = True Then
                        For i = 1 To mintT_udt_Max
                            Call subMakeSQL_Insert_T(i)
                            If FncSQL_Write_Exec() = True Then
                                If Fnc売上合計履歴_Write_Syori(1, i) = False Then
                                    blnURTZ_Insert_Syori_Main = False
                                    Exit For
                                End If
                            Else
                                blnURTZ_Insert_Syori_Main = False
                                Exit For
                            End If
                        Next
                    Else
                        blnURTZ_Insert_Syori_Main = False
                    End If
                End If
            End If
        Else
            blnURTZ_Insert_Syori_Main = False
        End If
        '10/01桁溢れ修正---------------------------------
        If blnURTZ_Insert_Syori_Main = True Then
            mobjcommDB.psbログ出力("clsURTZ ,売上登録  ,売上日付 : " & Format(mudtKey.intS_DATE, "0000/00/00") & " ,売上店舗 : " & mudtKey.intTENPO & " ,売上レジ : " & mudtKey.intREGNO & " ,売上伝票番号 : " & mudtKey.intDENP & " ,担当者 : " & Format(mlngTANTO, "#############0") & " ," & mintIns_Co & "件追加登録しました。")
            If mintSyohn_Add <> 0 Then
                mobjcommDB.psbログ出力("clsURTZ ,売上登録で商品を  ," & mintSyohn_Add & " 件追加登録しました。")
            End If
            If mintSyohn_Chg <> 0 Then
                mobjcommDB.psbログ出力("clsURTZ ,売上登録で商品を     ," & mintSyohn_Chg & " 件変更登録しました。")
            End If
        End If
        ' The local flag is returned only at the end, so the logging above sees the final outcome.
        FncURTZ_Insert_Syori_Main_NoCommit = blnURTZ_Insert_Syori_Main
    End Function
    ''' <summary>
    ''' Loads the parent rows (BGYO 0, DELDATE 0) that match the key into mudtM, rebuilt from index
    ''' 1 with a count in mintMax. It returns False and leaves mudtM untouched if the query fails.
    ''' </summary>
    Private Function FncURTZM_Data_Get() As Boolean
        FncURTZM_Data_Get = True

        mblnSendFlag = Fnc送信フラグ_Check()
        mblnPackFlag = FncPACKFLAG_Check()

        FncIsLideaOption()

        '2006/02/14 ADD
        '動的生成SQL文が、33,258文字とOracle 10gの32,767の文字数を超えているので、
        '作成方法を修正する。
        mstrSQL = ""
        ' Every column is wrapped in NVL, with a default of 0, or a space for text columns, so the
        ' field reads below never meet DBNull.
        mstrSQL = " SELECT "
        mstrSQL &= "   NVL(MKUBN   ,0 ) AS MKUBN  "
        mstrSQL &= "  ,NVL(GYO     ,0 ) AS GYO    "
        mstrSQL &= "  ,NVL(BGYO    ,0 ) AS BGYO   "
        mstrSQL &= "  ,NVL(TANTO   ,0 ) AS TANTO  "
        mstrSQL &= "  ,NVL(SIIRE   ,0 ) AS SIIRE  "
        mstrSQL &= "  ,NVL(MAKER   ,0 ) AS MAKER  "
        mstrSQL &= "  ,NVL(BUMON   ,0 ) AS BUMON  "
        mstrSQL &= "  ,NVL(KYKSU   ,0 ) AS KYKSU  "
        mstrSQL &= "  ,NVL(JAN     ,0 ) AS JAN    "
        mstrSQL &= "  ,NVL(MIX     ,0 ) AS MIX    "
        mstrSQL &= "  ,NVL(ITAK    ,0 ) AS ITAK   "
        mstrSQL &= "  ,NVL(TOKUBAI ,0 ) AS TOKUBAI"
        mstrSQL &= "  ,NVL(TAXKUBN ,0 ) AS TAXKUBN"
        mstrSQL &= "  ,NVL(KOSU    ,0 ) AS KOSU   "
        mstrSQL &= "  ,NVL(DKIN    ,0 ) AS DKIN   "
        mstrSQL &= "  ,NVL(DKINS   ,0 ) AS DKINS  "
        mstrSQL &= "  ,NVL(UKIN    ,0 ) AS UKIN   "
        mstrSQL &= "  ,NVL(UKINS   ,0 ) AS UKINS  "
        mstrSQL &= "  ,NVL(URKIN   ,0 ) AS URKIN  "
        mstrSQL &= "  ,NVL(URKINS  ,0 ) AS URKINS "
        mstrSQL &= "  ,NVL(DKEI    ,0 ) AS DKEI   "
        mstrSQL &= "  ,NVL(DKEIS   ,0 ) AS DKEIS  "
        mstrSQL &= "  ,NVL(UKEI    ,0 ) AS UKEI   "
        mstrSQL &= "  ,NVL(UKEIS   ,0 ) AS UKEIS  "
        mstrSQL &= "  ,NVL(URKEI   ,0 ) AS URKEI  "
        mstrSQL &= "  ,NVL(URKEIS  ,0 ) AS URKEIS "
        mstrSQL &= "  ,NVL(NKUBN   ,0 ) AS NKUBN  "
        mstrSQL &= "  ,NVL(NEBK    ,0 ) AS NEBK   "
        mstrSQL &= "  ,NVL(NEBKS   ,0 ) AS NEBKS  "
        mstrSQL &= "  ,NVL(SKEIANBN,0 ) AS SKEIANBN"
        mstrSQL &= "  ,NVL(MIXANBN ,0 ) AS MIXANBN"
        mstrSQL &= "  ,NVL(TAXANBN ,0 ) AS TAXANBN"
        mstrSQL &= "  ,NVL(KYKSO   ,0 ) AS KYKSO  "
        mstrSQL &= "  ,NVL(KYKSO1  ,0 ) AS KYKSO1 "
        mstrSQL &= "  ,NVL(UTIME   ,0 ) AS UTIME  "
        mstrSQL &= "  ,NVL(ZKOSIN  ,0 ) AS ZKOSIN "
        mstrSQL &= "  ,NVL(HINBAN  ,0 ) AS HINBAN "
        mstrSQL &= "  ,NVL(COLONO  ,0 ) AS COLONO "
        mstrSQL &= "  ,NVL(SIZENO  ,0 ) AS SIZENO "
        mstrSQL &= "  ,NVL(KISETU  ,0 ) AS KISETU "
        mstrSQL &= "  ,NVL(SSIZE      , ' ') AS SSIZE "
        mstrSQL &= "  ,NVL(COLOR      , ' ') AS COLOR "


        ' The optional columns are selected only when their flag is set, and the read loop tests
        ' the same flags. mbln売変フラグ is not set in this function, so its current value decides both
        ' places.
        If mblnSendFlag = True Then
            mstrSQL = mstrSQL & "  ," & "NVL(SENDFLAG  ,0 ) AS SENDFLAG "
        End If
        If mblnPackFlag = True Then
            mstrSQL = mstrSQL & "  ," & "NVL(PACKFLAG  ,0 ) AS PACKFLAG "

        End If

        ' mblnLidea adds six extra columns here, and the same flag decides whether they are read
        ' below.
        If mblnLidea Then
            mstrSQL &= ",NVL(PROMOTE,0) AS PROMOTE,NVL(RMOM,0) AS RMOM,NVL(STORECD_MAIN,0) AS STORECD_MAIN"
            mstrSQL &= ",NVL(CHARGECB,0) AS CHARGECB,NVL(DATEPAIED,0) AS DATEPAIED,NVL(APPLYPOINT,0) AS APPLYPOINT"
        End If

        mstrSQL = mstrSQL & "  ," & "NVL(MENKUBN ,0 ) AS MENKUBN"
        mstrSQL = mstrSQL & "  ," & "NVL(MEN_KIN ,0 ) AS MEN_KIN "
        mstrSQL = mstrSQL & "  ," & "NVL(MEN_STATE , ' ' ) AS MEN_STATE   "
        mstrSQL = mstrSQL & "  ," & "NVL(MEN_STATE_CD ,0 ) AS MEN_STATE_CD"
        If mbln売変フラグ Then
            mstrSQL = mstrSQL & "  ," & "NVL(BAIHENFLAG ,0 ) AS BAIHENFLAG "
        End If


        mstrSQL = mstrSQL & " FROM URTZM "
        mstrSQL = mstrSQL & " WHERE "
        ' Only KAISYA and the parent/undeleted conditions are always applied. Each key field is
        ' filtered only when it is greater than zero, so a zero key field matches every value.
        mstrSQL = mstrSQL & "       KAISYA = " & mintKaisya
        mstrSQL = mstrSQL & "   AND BGYO   =  0 "
        mstrSQL = mstrSQL & "   AND DELDATE = 0 "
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
        ' The ordering by slip key and then GYO makes mudtM follow line order within each slip.
        mstrSQL = mstrSQL & " ORDER BY S_DATE , TENPO , REGNO , DENP , GYO "
        If fncSQL_Read_Exec() = True Then
            mintMax = 0
            ' ReDim to -1 empties the array, and each row then grows it by one, so index 0 holds
            ' an empty entry and data starts at 1.
            ReDim mudtM(-1)
            While mdrdMate.Read
                mintMax = mintMax + 1
                ReDim Preserve mudtM(mintMax)
                With mudtM(mintMax)
                    .intMKUBN = mdrdMate("MKUBN")
                    .intGYO = mdrdMate("GYO")
                    .intBGYO = mdrdMate("BGYO")
                    .lngTANTO = mdrdMate("TANTO")
                    .intSIIRE = mdrdMate("SIIRE")
                    .intMAKER = mdrdMate("MAKER")
                    .intBUMON = mdrdMate("BUMON")
                    .intKYKSU = mdrdMate("KYKSU")
                    .lngJAN = mdrdMate("JAN")
                    .intMIX = mdrdMate("MIX")
                    .intITAK = mdrdMate("ITAK")
                    .intTOKUBAI = mdrdMate("TOKUBAI")
                    .intTAXKUBN = mdrdMate("TAXKUBN")
                    ' Quantity and totals are multiplied by mintSign. For example, KOSU 3 with a
                    ' mintSign of -1 gives -3.
                    .decKOSU = CDec(mdrdMate("KOSU")) * mintSign
                    .decDKIN = mdrdMate("DKIN")
                    .decDKINS = mdrdMate("DKINS")
                    .decUKIN = mdrdMate("UKIN")
                    .decUKINS = mdrdMate("UKINS")
                    .decURKIN = mdrdMate("URKIN")
                    .decURKINS = mdrdMate("URKINS")
                    .decDKEI = CDec(mdrdMate("DKEI")) * mintSign
                    .decDKEIS = CDec(mdrdMate("DKEIS")) * mintSign
                    .decUKEI = CDec(mdrdMate("UKEI")) * mintSign
                    .decUKEIS = CDec(mdrdMate("UKEIS")) * mintSign
                    .decURKEN = CDec(mdrdMate("URKEI")) * mintSign
                    .decURKES = CDec(mdrdMate("URKEIS")) * mintSign
                    .intNKUBN = mdrdMate("NKUBN")
                    ' The discount and apportioned amounts are negated on top of the sign. NEBK
                    ' 100 gives -100 when mintSign is 1 and 100 when mintSign is -1.
                    .decNEBK = CDec(mdrdMate("NEBK")) * mintSign * -1
                    .decNEBKS = CDec(mdrdMate("NEBKS")) * mintSign * -1
                    .decSKEIANBN = CDec(mdrdMate("SKEIANBN")) * mintSign * -1
                    .decMIXANBN = CDec(mdrdMate("MIXANBN")) * mintSign * -1
                    .decTAXANBN = CDec(mdrdMate("TAXANBN")) * mintSign * -1
                    .intKYKSO = CInt(mdrdMate("KYKSO"))
                    .intKYKSO1 = CInt(mdrdMate("KYKSO1"))
                    .intUTIME = CInt(mdrdMate("UTIME"))
                    .intZKOSIN = mdrdMate("ZKOSIN")
                    .strHINBAN = mdrdMate("HINBAN")
                    .intCOLONO = mdrdMate("COLONO")
                    .intSIZENO = mdrdMate("SIZENO")
                    .intKISETU = mdrdMate("KISETU")
                    .strCOLONAME = mdrdMate("COLOR")
                    .strSIZENAME = mdrdMate("SSIZE")
                    If mblnSendFlag = True Then
                        .intSENDFLAG = mdrdMate("SENDFLAG")
                    End If
                    If mblnPackFlag = True Then
                        .intPACKFLAG = mdrdMate("PACKFLAG")
                    End If
                    If mblnLidea Then
                        .intPromote = mdrdMate("PROMOTE")
                        .intRmOm = mdrdMate("RMOM")
                        .intStoreCdMain = mdrdMate("STORECD_MAIN")
                        .lngChargeDb = mdrdMate("CHARGECB")
                        .intDatePaid = mdrdMate("DATEPAIED")
                        .lngApplyPoint = mdrdMate("APPLYPOINT")
                    End If

                    .intMENKUBN = mdrdMate("MENKUBN")
                    .intMEN_KIN = mdrdMate("MEN_KIN")
                    .strMEN_STATE = mdrdMate("MEN_STATE")
                    .intMEN_STATE_CD = mdrdMate("MEN_STATE_CD")

                    If mbln売変フラグ Then
                        .intBAIHENFLAG = mdrdMate("BAIHENFLAG")
                    End If

                End With
            End While
            FncURTZM_Data_Get = True
        Else
            FncURTZM_Data_Get = False
        End If
        ' The reader is closed whether or not the query succeeded, as long as one was created.
        If mdrdMate IsNot Nothing Then
            mdrdMate.Close()
        End If
    End Function
    ''' <summary>
    ''' Sets mintLast_GYO to the highest parent-row GYO for the exact slip key. Unlike
    ''' FncURTZM_Data_Get, every key field is compared here, zeros included.
    ''' </summary>
    Private Function FncURTZMLast_Gyo_Get() As Boolean
        FncURTZMLast_Gyo_Get = True

        mblnSendFlag = Fnc送信フラグ_Check()

        mstrSQL = " SELECT "
        mstrSQL = mstrSQL & "    MAX(NVL(GYO ,0 )) AS GYO"
        mstrSQL = mstrSQL & "   FROM URTZM "
        mstrSQL = mstrSQL & " WHERE "
        mstrSQL = mstrSQL & "       KAISYA = " & mintKaisya
        mstrSQL = mstrSQL & "   AND S_DATE = " & mudtKey.intS_DATE
        mstrSQL = mstrSQL & "   AND TENPO  = " & mudtKey.intTENPO
        mstrSQL = mstrSQL & "   AND REGNO  = " & mudtKey.intREGNO
        mstrSQL = mstrSQL & "   AND KUBN   = " & mudtKey.intKUBN
        mstrSQL = mstrSQL & "   AND KYAKU  = " & mudtKey.lngKYAKU
        mstrSQL = mstrSQL & "   AND DDATE  = " & mudtKey.intDDATE
        mstrSQL = mstrSQL & "   AND DENP   = " & mudtKey.intDENP
        mstrSQL = mstrSQL & "   AND BGYO    = 0 "
        ' MAX over no matching rows still returns one row, holding NULL, which becomes 0. When the
        ' query fails, the result is False and mintLast_GYO keeps its previous value.
        If fncSQL_Read_Exec() = True Then
            With mdrdMate
                If .Read Then
                    If IsDBNull(.Item("GYO")) = True Then
                        mintLast_GYO = 0
                    Else
                        mintLast_GYO = .Item("GYO")
                    End If
                Else
                    mintLast_GYO = 0
                End If
            End With
        Else
            FncURTZMLast_Gyo_Get = False
        End If
        If mdrdMate IsNot Nothing Then
            mdrdMate.Close()
        End If
    End Function
    ''' <summary>
    ''' Deletes the slip's child rows (BGYO &gt; 0) for the exact key, and the parent rows are left
    ''' in place. When the PACKFLAG column exists, only children with PACKFLAG 0 are deleted.
    ''' mblnPackFlag is not refreshed here, so its last set value applies.
    ''' </summary>
    Private Function FncURTZM_BGyo_Delete() As Boolean
        FncURTZM_BGyo_Delete = True
        mstrSQL = "DELETE " & " FROM " & " URTZM "
        mstrSQL = mstrSQL & " WHERE "
        mstrSQL = mstrSQL & "       KAISYA = " & mintKaisya
        mstrSQL = mstrSQL & "   AND S_DATE = " & mudtKey.intS_DATE
        mstrSQL = mstrSQL & "   AND TENPO  = " & mudtKey.intTENPO
        mstrSQL = mstrSQL & "   AND REGNO  = " & mudtKey.intREGNO
        mstrSQL = mstrSQL & "   AND KUBN   = " & mudtKey.intKUBN
        mstrSQL = mstrSQL & "   AND KYAKU  = " & mudtKey.lngKYAKU
        mstrSQL = mstrSQL & "   AND DDATE  = " & mudtKey.intDDATE
        mstrSQL = mstrSQL & "   AND DENP   = " & mudtKey.intDENP
        mstrSQL = mstrSQL & "   AND BGYO    > 0 "
        If mblnPackFlag = True Then
            mstrSQL = mstrSQL & "   AND PACKFLAG = 0"
        End If
        ' The result follows the write alone. Matching zero rows is not treated as a failure here.
        If FncSQL_Write_Exec() = True Then
        Else
            FncURTZM_BGyo_Delete = False
        End If
    End Function
End Class
