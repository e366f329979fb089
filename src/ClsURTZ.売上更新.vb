' Saves one sales slip's detail and total rows inside a single Oracle transaction, and updates the
' product master, stock differences and trade dates that go with them. FncURTZ_Update_Syori drives
' the whole job: it goes through the detail rows in mudtM, inserts, updates or deletes each one,
' and writes a history record for each change. It then deletes all total rows and inserts them
' again from the total array, after the Bara insert and before the Bara delete. The class fields
' are shared state: mtrnOracle holds the transaction, the mint*_Co counters count rows, mintSign
' sets the stock direction, and mintLast_GYO holds the last line number. Two further public
' helpers read consignment sales rows into a DataTable and switch SENDFLAG on detail rows.
Option Strict Off
Option Explicit On

Imports System.Data.OracleClient

Partial Public Class ClsURTZ

    '------------------------------------------------
    '変数宣言
    '------------------------------------------------

    '------------------------------------------------
    '定数宣言
    '------------------------------------------------
    Private Const C_PGMID As String = "clsURTZ"

    '******************************************************************************
    Public Function FncURTZ_Update_Syori(ByVal blnCommit As Boolean) As Boolean
        ' blnRitan starts True and becomes False at the first failing step. Every later stage
        ' checks it, so one failure skips the remaining writes, the commit and the log lines.
        Dim blnRitan As Boolean = True

        ' When blnCommit is True this method owns the transaction: it initialises first, then
        ' begins and commits the transaction itself. When it is False, whatever transaction is
        ' already in mtrnOracle is used, and nothing is committed here.
        If blnCommit = True Then
            Call sub初期設定()
            '呼び出し条件のセット
        End If
        ' mintudtGyo gets indexes 0 to 1000 and is filled by row index in FncURTZM_Update_SUB. A
        ' mintM_udt_Max above 1000 would therefore run out of range.
        ReDim mintudtGyo(1000)

        '売上ファイル更新＆（商品マスター処理＆商品在庫処理＆NNS取引日付処理）
        If mintZaikoUp = 1 Then
            ' The Bara data read here feeds FncMakeSQL_Insert_Bara and FncMakeSQL_Delete_Bara
            ' further down.
            Call SubBara_Data_Get()
        End If
        ' If the last line number cannot be read, nothing is written at all and the method returns
        ' False.
        If FncURTZMLast_Gyo_Get() = True Then

            ' The transaction begun or inherited here is also handed to mobjSyohn. This way the
            ' product master and stock writes join the same commit as the sales rows.
            If blnCommit = True Then
                'トランザクションのスタート
                mtrnOracle = mcnnMate.BeginTransaction
            End If

            '呼出し先に 2013/06/06
            Me.mobjSyohn.mtrnOracle = mtrnOracle
            '呼出し先に 2013/06/06

            If FncURTZM_BGyo_Delete() = True Then
                Dim i As Integer
                Dim intPrc_Flag As Integer
                ' Each row is routed by two fields. intGYO > 0 marks a row already stored, which
                ' is updated when intchkDelete is 0 and deleted otherwise. intGYO <= 0 marks a new
                ' row, which is inserted only when intchkDelete is 0. A new row that is also
                ' marked deleted is skipped without any SQL.
                For i = 1 To mintM_udt_Max 'ここから
                    ' subSign_Check runs again for every row, before that row's stock work reads
                    ' mintSign.
                    Call subSign_Check()
                    If mudtM(i).intGYO > 0 Then
                        If mudtM(i).intchkDelete = 0 Then
                            ' When intPACKFLAG is 0, intBGYO is cleared to 0 before the update SQL
                            ' is built from the row.
                            If mudtM(i).intPACKFLAG = 0 Then
                                mudtM(i).intBGYO = 0
                            End If
                            'UPDATEの場合
                            If FncURTZM_Update_SUB(i) = True Then
                                ' intPrc_Flag tells the history writer what was done to the row: 1
                                ' means insert, 2 update, 3 delete. The first argument is always 2
                                ' here.
                                intPrc_Flag = 2
                                If Fnc売上明細履歴_Write_Syori(2, intPrc_Flag, i) = False Then
                                    blnRitan = False
                                    ' Exit For stops at the first failed row, so the rows after it
                                    ' are never touched.
                                    Exit For
                                End If
                            Else
                                blnRitan = False
                                Exit For
                            End If
                        Else
                            'その他の場合
                            If FncURTZM_Delete_SUB(i) = True Then
                                intPrc_Flag = 3
                                If Fnc売上明細履歴_Write_Syori(2, intPrc_Flag, i) = False Then
                                    blnRitan = False
                                    Exit For
                                End If
                            Else
                                blnRitan = False
                                Exit For
                            End If
                        End If
                    Else
                        ' New line numbers continue from mintLast_GYO. For example, if it holds 5,
                        ' the next two new rows get intGYO 6 and 7, and mintLast_GYO ends at 7.
                        If mudtM(i).intchkDelete = 0 Then
                            '新しい行番号を頭から採番する
                            mintLast_GYO = mintLast_GYO + 1
                            mudtM(i).intGYO = mintLast_GYO
                            mudtM(i).intBGYO = 0
                            'INSERTの場合
                            If FncURTZM_Insert_SUB(i) = True Then
                                intPrc_Flag = 1
                                If Fnc売上明細履歴_Write_Syori(2, intPrc_Flag, i) = False Then
                                    blnRitan = False
                                    Exit For
                                End If
                            Else
                                blnRitan = False
                                Exit For
                            End If
                        End If
                    End If
                Next i
                ' The Bara insert runs only after every detail row has succeeded.
                If blnRitan = True Then
                    If FncMakeSQL_Insert_Bara() = False Then
                        blnRitan = False
                    End If
                End If
                If blnRitan = True Then
                    '売上合計ファイルは無条件で削除してから
                    If FncURTZT_Delete() = True Then
                        ' The total rows are always deleted first. They are inserted again only if
                        ' at least one detail row was inserted or updated. If the run only deleted
                        ' rows, the slip is left with no total rows.
                        If Not (mintIns_Co = 0 And mintUpd_Co = 0) Then
                            ' Each total row gets its own INSERT and then its own history record.
                            ' The loop stops at the first failure of either.
                            For i = 1 To mintT_udt_Max
                                Call subMakeSQL_Insert_T(i)
                                If FncSQL_Write_Exec() = True Then
                                    If Fnc売上合計履歴_Write_Syori(2, i) = False Then
                                        blnRitan = False
                                        Exit For
                                    End If
                                Else
                                    blnRitan = False
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        blnRitan = False
                    End If
                End If
            Else
                blnRitan = False
            End If
        Else
            '画面情報の取得エラーの場合
            blnRitan = False
        End If

        ' The Bara delete runs last, once the detail, Bara insert and total stages have all
        ' succeeded.
        If blnRitan = True Then
            If FncMakeSQL_Delete_Bara() = False Then
                blnRitan = False
            End If
        End If

        ' The commit and the log lines happen only on full success. A failed run returns False
        ' without committing.
        If blnRitan = True Then
            'コミットは条件関係なくここで
            If blnCommit = True Then
                ' The commit happens only when this call began the transaction (blnCommit True).
                ' Otherwise the caller still has to commit the writes.
                mtrnOracle.Commit()
            End If

            '処理件数の出力
            mobjcommDB.psbログ出力("clsURTZ ,売上登録  ,売上日付 : " & Format(mudtKey.intS_DATE, "0000/00/00") & " ,売上店舗 : " & mudtKey.intTENPO & " ,売上レジ : " & mudtKey.intREGNO & " ,売上伝票番号 : " & mudtKey.intDENP & " ,担当者 : " & Format(mlngTANTO, "#############0") & " ," & mintIns_Co & "件追加登録しました。" & " ," & mintUpd_Co & "件変更登録しました。" & " ," & mintDel_Co & "件削除登録しました。")

            '追加登録 、変更登録された商品の出力
            If mintSyohn_Add <> 0 Then
                ' The product counters are logged only when they are non-zero. They are raised by
                ' Fnc商品マスター_新規 and Fnc商品マスター_変更.
                mobjcommDB.psbログ出力("clsURTZ ,売上登録で商品を  ," & mintSyohn_Add & " 件追加登録しました。")
            End If

            If mintSyohn_Chg <> 0 Then
                mobjcommDB.psbログ出力("clsURTZ ,売上登録で商品を     ," & mintSyohn_Chg & " 件変更登録しました。")
            End If
        End If

        ' True only if every stage that ran succeeded.
        FncURTZ_Update_Syori = blnRitan
    End Function

    '******************************************************************************
    Private Function FncURTZM_Update_SUB(ByVal intLine As Integer) As Boolean
        ' Updates one stored detail row and then carries the change into the product master, stock
        ' and trade date. Any failure makes the result False.
        Dim blnRitan As Boolean = True

        Call subMakeSQL_UpDate_M(intLine)

        ' After the row's SQL succeeds, its line number is recorded in mintudtGyo and the update
        ' counter goes up, even if a later product or stock step fails.
        If FncSQL_Write_Exec() = True Then
            mintudtGyo(intLine) = mudtM(intLine).intGYO
            mintUpd_Co = mintUpd_Co + 1

            '商品マスター処理＆商品在庫処理
            If Fnc商品マスター処理(mudtM(intLine)) = True Then
                ' Stock is updated in mode 2 (new values in, old values out) whenever mintMATE is
                ' 2. For any other mintMATE value, it is updated only when mintZaikoUp is 1.
                If mintMATE = 2 Then
                    If Fnc商品マスター在庫処理(mudtM(intLine), 2) = False Then
                        blnRitan = False
                    End If
                Else
                    '在庫処理が１の時のみ
                    If mintZaikoUp = 1 Then
                        If Fnc商品マスター在庫処理(mudtM(intLine), 2) = False Then
                            blnRitan = False
                        End If
                    End If
                End If
            Else
                blnRitan = False
            End If
        Else
            blnRitan = False
        End If

        '取引日付処理（ＮＮＳ専用バージョン）
        If blnRitan = True Then
            With mudtM(intLine)
                ' The trade date call is made only for a positive JAN. A row with JAN 0 keeps
                ' blnRitan as it is and skips the call.
                If .lngJAN > 0 Then
                    blnRitan = mobjSyohn.Fnc取引日付_Syori(34, mudtKey.intS_DATE, mintKaisya, mudtKey.intTENPO, .lngJAN, mintSysDate, mintSysTime)
                End If
            End With
        End If

        FncURTZM_Update_SUB = blnRitan
    End Function

#Region "商品マスター処理"

    '***********************************************************
    '     機能　　：商品マスター処理
    '***********************************************************
    Private Function Fnc商品マスター処理(ByVal Item As Data_M) As Boolean
        Dim blnRitan As Boolean = True
        ' intJAN_Flag 1 updates the product, and 2 deletes it and inserts it again. Any other
        ' value leaves the master alone. The send file step runs only after the master write has
        ' succeeded.
        Select Case Item.intJAN_Flag
            Case 1  '変更行
                If Fnc商品マスター_変更(Item) = True Then
                    mobjSyohn.Fnc送信商品ファイル処理(1)
                End If
            Case 2 '新規
                If Fnc商品マスター_新規(Item) = True Then
                    mobjSyohn.Fnc送信商品ファイル処理(1)
                End If
        End Select

        Return blnRitan
    End Function
    '***********************************************************
    'プロシージャ 機能　：商品マスターの削除
    '　引数       機能
    '***********************************************************
    Private Function Fnc商品マスター_削除(ByVal Item As Data_M) As Boolean
        Dim blnRitan As Boolean = True
        Dim intSyohn_Tenpo As Integer
        Dim strSQL As String = ""
        ' When mintSyohnTenpoLock is 1, products are kept under store 0 instead of the slip's
        ' store. The same choice is repeated in each master and stock routine.
        If mintSyohnTenpoLock = 1 Then
            intSyohn_Tenpo = 0
        Else
            intSyohn_Tenpo = mudtKey.intTENPO
        End If
        If Item.intJAN_Flag > 0 Then
            With mobjSyohn
                ' The flag array is resized to 0 to 80 and then cleared along with the other
                ' product buffers. No flag from an earlier call carries over.
                ReDim .mbln有効(80)
                .sub商品_Clear_All()
                '******************************
                '処理日付・時刻は　強制的に作り直す
                .mobjcommDB.mintSYSDATE = CInt(Format(Now, "yyyyMMdd"))
                .mobjcommDB.mintSYSDATE_Time = CInt(Format(Now, "HHmmss"))
                .mudtSYOHN(0).mintKAISYA = mintKaisya
                .mudtSYOHN(0).mintTENPO = intSyohn_Tenpo
                .mudtSYOHN(0).mlngCD = Item.lngJAN
                ' The product is removed by stamping DELDATE with today's date through the update
                ' SQL builder, not with a DELETE statement.
                .mudtSYOHN(0).mintDELDATE = CInt(Format(Now, "yyyyMMdd"))
                Call .subSYOHN_UpDate_SQL(strSQL)

                blnRitan = mobjSyohn.FncSQL_write_Exec_No(strSQL)
                ' mintSyohn_Del goes up once the SQL has been executed, whatever the result of
                ' that execution.
                mintSyohn_Del = mintSyohn_Del + 1
            End With
        End If
        Return blnRitan
    End Function

    '***********************************************************
    'プロシージャ 機能　：商品マスターへの新規
    '　引数       機能
    '***********************************************************
    Private Function Fnc商品マスター_新規(ByVal Item As Data_M) As Boolean
        Dim blnRitan As Boolean = True
        Dim strSQL As String = ""

        ' The colour and size names are passed through Fncバイトカット with a limit of 10 before they
        ' are stored.
        Dim strCOLONAME As String = Fncバイトカット(Item.strCOLONAME, 10)    '色名
        Dim strSIZENAME As String = Fncバイトカット(Item.strSIZENAME, 10)    'サイズ名
        Dim intSyohn_Tenpo As Integer
        If mintSyohnTenpoLock = 1 Then
            intSyohn_Tenpo = 0
        Else
            intSyohn_Tenpo = mudtKey.intTENPO
        End If

        With mobjSyohn
            .mintKaisya = mintKaisya
            .mintTenpo = intSyohn_Tenpo
            .mlngCd = Item.lngJAN
            ' The product row for this company, store and code is deleted first. The insert below
            ' is attempted only if that delete statement succeeds, so the row is in effect
            ' replaced.
            Call .subSYOHN_Delete_SQL(strSQL)
        End With
        If mobjSyohn.FncSQL_write_Exec_No(strSQL) = True Then

            With mobjSyohn
                '各種変数の初期設定
                Call .sub商品_Clear_All()
                '******************************
                '処理日付・時刻は　強制的に作り直す
                .mobjcommDB.mintSYSDATE = CInt(Format(Now, "yyyyMMdd"))
                .mobjcommDB.mintSYSDATE_Time = CInt(Format(Now, "HHmmss"))
            End With
            With mobjSyohn
                .mudtSYOHN(0).mintKAISYA = mintKaisya
                .mudtSYOHN(0).mintTENPO = intSyohn_Tenpo
                .mudtSYOHN(0).mintSIIRE = Item.intSIIRE
                .mudtSYOHN(0).mlngCD = Item.lngJAN
                .mudtSYOHN(0).mlngSCD = Item.lngJAN
                .mudtSYOHN(0).mstrNM = Item.strNAME
                .mudtSYOHN(0).mintBUMON = Item.intBUMON
                .mudtSYOHN(0).mintMAKER = Item.intMAKER
                .mudtSYOHN(0).mstrHINBAN = Item.strHINBAN
                .mudtSYOHN(0).mstrCOLOR = strCOLONAME     'カットした物
                .mudtSYOHN(0).mstrSSIZE = strSIZENAME     'カットした物
                ' URITAX is always set to 9 here, whatever the sales row holds.
                .mudtSYOHN(0).mintURITAX = 9
                .mudtSYOHN(0).mintSIRTAX = Item.intSIRTAX
                .mudtSYOHN(0).mintITAK = Item.intITAK
                .mudtSYOHN(0).mlngTANTO = mlngTANTO
                .mudtSYOHN(0).mdecUKINS = Item.decUKINS
                .mudtSYOHN(0).mdecUKIN = Item.decUKIN
                .mudtSYOHN(0).mdecDKINS = Item.decDKINS
                .mudtSYOHN(0).mdecDKIN = Item.decDKIN
                .mudtSYOHN(0).mintTNMTNO = mintTNMTNO
                .mudtSYOHN(0).mstrPGMID = mstrPGMID
                .mudtSYOHN(0).mintCOLONO = Item.intCOLONO
                .mudtSYOHN(0).mintSIZENO = Item.intSIZENO
                .mudtSYOHN(0).mintKISETU = Item.intKISETU
                .mudtSYOHN(0).mintGENKA = Item.intGENKA
                .mudtSYOHN(0).mintPRES = Item.intPRES
                .mudtSYOHN(0).mintKIKAKCD1 = Item.intKIKAKCD1
                .mudtSYOHN(0).mintKIKAKCD2 = Item.intKIKAKCD2
                .mudtSYOHN(0).mintKIKAKCD3 = Item.intKIKAKCD3
                .mudtSYOHN(0).mintKIKAKCD4 = Item.intKIKAKCD4
                .mudtSYOHN(0).mintKIKAKCD5 = Item.intKIKAKCD5
                .mudtSYOHN(0).mintKIKAKCD6 = Item.intKIKAKCD6
                .mudtSYOHN(0).mintHINKUBN1 = Item.intHINKUBN1
                .mudtSYOHN(0).mintHINKUBN2 = Item.intHINKUBN2

                Call .subSYOHN_Insert_SQL(strSQL)
                blnRitan = .FncSQL_write_Exec_No(strSQL)
                ' mintSyohn_Add goes up after the insert has been executed, whatever its result.
                mintSyohn_Add = mintSyohn_Add + 1
            End With
        Else
            blnRitan = False
        End If

        Return blnRitan
    End Function

    '***********************************************************
    'プロシージャ 機能　：商品マスターの変更→ＵＰＤＡＴＥ
    '　引数       機能
    '***********************************************************
    Private Function Fnc商品マスター_変更(ByVal Item As Data_M) As Boolean
        Dim blnRitan As Boolean = True
        Dim strSQL As String = ""

        Dim strCOLONAME As String                               '色名
        Dim strSIZENAME As String                               'サイズ名
        Dim intSyohn_Tenpo As Integer                           'Syohn_Tenpo 商品店舗

        ' A fresh array, all False, with indexes 0 to 80. Each flag set below is placed next to
        ' the field it goes with, and the update builder receives only this flag set.
        mobjSyohn.mbln有効 = New Boolean(80) {}

        strCOLONAME = Fncバイトカット(Item.strCOLONAME, 10)    '色名
        strSIZENAME = Fncバイトカット(Item.strSIZENAME, 10)    'サイズ名

        If mintSyohnTenpoLock = 1 Then
            intSyohn_Tenpo = 0
        Else
            intSyohn_Tenpo = mudtKey.intTENPO
        End If


        With mobjSyohn
            '各種変数の初期設定
            .sub商品_Clear_All()
            '******************************
            '処理日付・時刻は　強制的に作り直す
            .mobjcommDB.mintSYSDATE = CInt(Format(Now, "yyyyMMdd"))
            .mobjcommDB.mintSYSDATE_Time = CInt(Format(Now, "HHmmss"))
        End With

        With mobjSyohn
            .mudtSYOHN(0).mintKAISYA = mintKaisya
            .mudtSYOHN(0).mintTENPO = intSyohn_Tenpo
            ' The flags set are 4, 5, 8, 9, 12 to 17, 32 to 36 and 57 to 69. TNMTNO and PGMID are
            ' assigned without their own flag.
            .mbln有効(32) = True
            .mudtSYOHN(0).mintSIIRE = Item.intSIIRE
            .mudtSYOHN(0).mlngCD = Item.lngJAN
            .mbln有効(4) = True
            .mudtSYOHN(0).mlngSCD = Item.lngJAN
            .mbln有効(5) = True
            .mudtSYOHN(0).mstrNM = Item.strNAME
            .mbln有効(8) = True
            .mudtSYOHN(0).mintBUMON = Item.intBUMON
            .mbln有効(9) = True
            .mudtSYOHN(0).mintMAKER = Item.intMAKER
            .mbln有効(12) = True
            .mudtSYOHN(0).mstrHINBAN = Item.strHINBAN
            .mbln有効(13) = True
            .mudtSYOHN(0).mstrCOLOR = strCOLONAME     'カットした物
            .mbln有効(14) = True
            .mudtSYOHN(0).mstrSSIZE = strSIZENAME     'カットした物
            .mbln有効(15) = True
            .mudtSYOHN(0).mintURITAX = 9

            .mbln有効(16) = True
            .mudtSYOHN(0).mintSIRTAX = Item.intSIRTAX
            .mbln有効(17) = True
            .mudtSYOHN(0).mintITAK = Item.intITAK
            .mbln有効(33) = True
            .mudtSYOHN(0).mdecUKINS = Item.decUKINS
            .mbln有効(34) = True
            .mudtSYOHN(0).mdecUKIN = Item.decUKIN
            .mbln有効(35) = True
            .mudtSYOHN(0).mdecDKINS = Item.decDKINS
            .mbln有効(36) = True
            .mudtSYOHN(0).mdecDKIN = Item.decDKIN
            .mudtSYOHN(0).mintTNMTNO = mintTNMTNO
            .mudtSYOHN(0).mstrPGMID = mstrPGMID
            .mbln有効(57) = True
            .mudtSYOHN(0).mintCOLONO = Item.intCOLONO
            .mbln有効(58) = True
            .mudtSYOHN(0).mintSIZENO = Item.intSIZENO
            .mbln有効(59) = True
            .mudtSYOHN(0).mintKISETU = Item.intKISETU
            .mbln有効(60) = True
            .mudtSYOHN(0).mintGENKA = Item.intGENKA
            .mbln有効(61) = True
            .mudtSYOHN(0).mintPRES = Item.intPRES
            .mbln有効(62) = True
            .mudtSYOHN(0).mintKIKAKCD1 = Item.intKIKAKCD1
            .mbln有効(63) = True
            .mudtSYOHN(0).mintKIKAKCD2 = Item.intKIKAKCD2
            .mbln有効(64) = True
            .mudtSYOHN(0).mintKIKAKCD3 = Item.intKIKAKCD3
            .mbln有効(65) = True
            .mudtSYOHN(0).mintKIKAKCD4 = Item.intKIKAKCD4
            .mbln有効(66) = True
            .mudtSYOHN(0).mintKIKAKCD5 = Item.intKIKAKCD5
            .mbln有効(67) = True
            .mudtSYOHN(0).mintKIKAKCD6 = Item.intKIKAKCD6
            .mbln有効(68) = True
            .mudtSYOHN(0).mintHINKUBN1 = Item.intHINKUBN1
            .mbln有効(69) = True
            .mudtSYOHN(0).mintHINKUBN2 = Item.intHINKUBN2

            Call .subSYOHN_UpDate_SQL(strSQL)
            blnRitan = .FncSQL_write_Exec_No(strSQL)
            ' mintSyohn_Chg goes up after the update has been executed, whatever its result.
            mintSyohn_Chg = mintSyohn_Chg + 1
        End With

        Return blnRitan
    End Function
#End Region

#Region "商品在庫処理"

    '***********************************************************
    'プロシージャ 機能　：商品在庫処理
    'intMode　
    '***********************************************************
    Private Function Fnc商品マスター在庫処理(ByVal Item As Data_M, ByVal intMode As Integer) As Boolean

        ' Every early exit below returns True, so a skipped stock update never counts as a
        ' failure.
        Dim blnRitan As Boolean = True
        '担当場所コードが一倉庫の時は処理はしない
        If Item.intMKUBN = 1 Then
            Return blnRitan
        End If
        '棚卸日より前の時は在庫更新はしない
        If mudtKey.intS_DATE <= mintTENPO_TanaDate Then
            Return blnRitan
        End If

        '次の時は在庫更新はしない⇒商品在庫システムでＮＮＳで更新
        If mintSysDate < mudtKey.intS_DATE Then
            Return blnRitan
        End If
        ' Mode 1 only applies the new values. Mode 2 applies the new values and then, if an old
        ' JAN exists, reverses the old ones. Mode 3 only reverses the old values. Any other mode
        ' does nothing and returns True.
        Select Case intMode
            Case Is = 1         '新規時のみ(1なし)
                blnRitan = Fnc商品在庫_New(Item)
            Case Is = 2         'UPDATE(1,3)
                If Fnc商品在庫_New(Item) = False Then
                    blnRitan = False
                Else
                    If Item.lngJan_Old > 0 Then
                        blnRitan = Fnc商品在庫_OLD(Item)
                    End If
                End If
            Case Is = 3         '(3なし)
                blnRitan = Fnc商品在庫_OLD(Item)
        End Select
        Return blnRitan

    End Function

    '***********************************************************
    'プロシージャ 機能　：新データの処理
    '***********************************************************
    Private Function Fnc商品在庫_New(ByVal Item As Data_M) As Boolean
        ' Adds the row's current quantity and amounts to stock as a difference, with the sign
        ' turned around.
        Dim blnRitan As Boolean = True

        Dim intSyohn_Tenpo As Integer                           'Syohn_Tenpo 商品店舗

        If mintSyohnTenpoLock = 1 Then
            intSyohn_Tenpo = 0
        Else
            intSyohn_Tenpo = mudtKey.intTENPO
        End If

        '各種変数の初期設定
        If Item.lngJAN > 0 Then
            With mobjSyohn
                .mintKaisya = mintKaisya
                .mintTenpo = intSyohn_Tenpo
                .mlngCd = Item.lngJAN
                ' The difference is value × mintSign × −1. With decKOSU 3 and mintSign 1, stock
                ' quantity changes by −3.
                .mdecZKOSU_Sa = Item.decKOSU * mintSign * -1
                .mdecZDKEI_Sa = Item.decDKEI * mintSign * -1
                .mdecZUKEI_sa = Item.decUKEI * mintSign * -1
                blnRitan = .Fnc在庫差分追加()
            End With
            '共通店舗⇒店舗をザイコマへ転送
            If (blnRitan = True) Then
                ' When both product store lock and stock lock are 1, the same difference is also
                ' written for the slip's own store through Fnc店舗固定_Insert. This happens in
                ' addition to the store 0 write above.
                If mintSyohnTenpoLock = 1 Then
                    If mintSyohnTenpoLock_Zaiko = 1 Then
                        '共通在庫の場合は  一度消してから新規に挿入する
                        With mobjSyohn
                            .sub商品_Clear_All()
                            .mudtSYOHN(0).mintKAISYA = mintKaisya
                            .mudtSYOHN(0).mintTENPO = mudtKey.intTENPO
                            .mudtSYOHN(0).mlngCD = Item.lngJAN
                            .mudtSYOHN(0).mintTNMTNO = mintTNMTNO
                            .mudtSYOHN(0).mstrPGMID = mstrPGMID

                            .mdecZKOSU_Sa = Item.decKOSU * mintSign * -1
                            .mdecZDKEI_Sa = Item.decDKEI * mintSign * -1
                            .mdecZUKEI_sa = Item.decUKEI * mintSign * -1

                            blnRitan = .Fnc店舗固定_Insert(True)

                        End With
                    End If
                End If
            End If

        End If


        Return blnRitan
    End Function
    '***********************************************************
    'プロシージャ 機能　：現データの処理
    '***********************************************************
    Private Function Fnc商品在庫_OLD(ByVal Item As Data_M) As Boolean
        ' Reverses the stock effect of the values the row held before this edit, using the old
        ' JAN.
        Dim blnRitan As Boolean = True

        Dim intSyohn_Tenpo As Integer                           'Syohn_Tenpo 商品店舗

        If mintSyohnTenpoLock = 1 Then
            intSyohn_Tenpo = 0
        Else
            intSyohn_Tenpo = mudtKey.intTENPO
        End If

        If Item.lngJan_Old > 0 Then
            With mobjSyohn
                .mintKaisya = mintKaisya
                .mintTenpo = intSyohn_Tenpo
                .mlngCd = Item.lngJan_Old
                ' The old values are not negated. Continuing the example above, if the old
                ' quantity was 2, this adds +2, so editing a line from 2 to 3 changes stock by −1
                ' overall.
                .mdecZKOSU_Sa = Item.decZKOSU_Old * mintSign
                .mdecZDKEI_Sa = Item.decZDKEI_Old * mintSign
                .mdecZUKEI_sa = Item.decZUKEI_Old * mintSign
                blnRitan = .Fnc在庫差分追加()
            End With
            '共通店舗⇒店舗をザイコマへ転送
            If (blnRitan = True) Then
                If mintSyohnTenpoLock = 1 Then
                    If mintSyohnTenpoLock_Zaiko = 1 Then
                        '共通在庫の場合は  一度消してから新規に挿入する
                        With mobjSyohn
                            .sub商品_Clear_All()
                            .mudtSYOHN(0).mintKAISYA = mintKaisya
                            .mudtSYOHN(0).mintTENPO = mudtKey.intTENPO
                            .mudtSYOHN(0).mlngCD = Item.lngJan_Old
                            .mudtSYOHN(0).mintTNMTNO = mintTNMTNO
                            .mudtSYOHN(0).mstrPGMID = mstrPGMID

                            .mdecZKOSU_Sa = Item.decZKOSU_Old * mintSign
                            .mdecZDKEI_Sa = Item.decZDKEI_Old * mintSign
                            .mdecZUKEI_sa = Item.decZUKEI_Old * mintSign

                            blnRitan = .Fnc店舗固定_Insert(True)

                        End With
                    End If
                End If
            End If

        End If


        Return blnRitan
    End Function

#End Region

#Region "その他"
    '***********************************************************
    '機能　：委託から売上に移した商品を持ってくる
    '引数　：
    '***********************************************************
    Public Function Fnc委託売上仕入_URTZM_Get(ByRef dtbURTZ As DataTable, ByVal intTENPO As Integer, ByVal intTNMNO As Integer) As Boolean
        ' Loads detail rows with ITAK 1 whose store and supplier match a KAURKAN entry for the
        ' given store and TNMTNO, together with supplier and product attributes.
        Fnc委託売上仕入_URTZM_Get = True

        '売上ファイルの情報をデータテーブル化
        mstrSQL = ""
        mstrSQL = mstrSQL & " SELECT "
        mstrSQL = mstrSQL & "  NVL(A.SIIRE   , 0 ) AS SIIRE "
        mstrSQL = mstrSQL & " ,NVL(A.TENPO   , 0 ) AS TENPO "
        mstrSQL = mstrSQL & " ,NVL(A.S_DATE  , 0 ) AS SDATE "
        mstrSQL = mstrSQL & " ,NVL(A.JAN     , 0 ) AS JAN " & vbNewLine
        mstrSQL = mstrSQL & " ,NVL(A.KUBN    , 0 ) AS KUBN "
        mstrSQL = mstrSQL & " ,NVL(A.KOSU    , 0 ) AS KOSU "
        mstrSQL = mstrSQL & " ,NVL(A.DKIN    , 0 ) AS DKIN " & vbNewLine
        mstrSQL = mstrSQL & " ,NVL(A.DKINS   , 0 ) AS DKINS "
        mstrSQL = mstrSQL & " ,NVL(A.DKEI    , 0 ) AS DKEI "
        mstrSQL = mstrSQL & " ,NVL(A.DKEIS   , 0 ) AS DKEIS "
        mstrSQL = mstrSQL & " ,NVL(A.UKIN    , 0 ) AS UKIN " & vbNewLine
        mstrSQL = mstrSQL & " ,NVL(A.UKINS   , 0 ) AS UKINS "
        mstrSQL = mstrSQL & " ,NVL(A.UKEI    , 0 ) AS UKEI "
        mstrSQL = mstrSQL & " ,NVL(A.UKEIS   , 0 ) AS UKEIS "
        mstrSQL = mstrSQL & " ,NVL(A.TOKUBAI , 0 ) AS TOKUBAI " & vbNewLine
        mstrSQL = mstrSQL & " ,NVL(A.TAXKUBN , 0 ) AS TAXKUBN "
        mstrSQL = mstrSQL & " ,NVL(A.TANTO   , 0 ) AS TANTO "
        mstrSQL = mstrSQL & " ,NVL(C.SOUGAKU , 0 ) AS SOUGAKU "
        mstrSQL = mstrSQL & " ,NVL(C.CYOUAI  , 0 ) AS CYOUAI "
        mstrSQL = mstrSQL & " ,NVL(C.TAXKUBN , 0 ) AS STAXKUBN "
        mstrSQL = mstrSQL & " ,NVL(D.BUMON   , 0 ) AS BUMON "
        mstrSQL = mstrSQL & " ,NVL(D.MAKER   , 0 ) AS MAKER " & vbNewLine
        mstrSQL = mstrSQL & " ,NVL(D.HINBAN  ,' ') AS HINBAN "
        mstrSQL = mstrSQL & " ,NVL(D.COLOR   ,' ') AS COLOR "
        mstrSQL = mstrSQL & " ,NVL(D.SSIZE   ,' ') AS SSIZE "
        mstrSQL = mstrSQL & " ,NVL(D.COLONO  , 0 ) AS COLONO "
        mstrSQL = mstrSQL & " ,NVL(D.SIZENO  , 0 ) AS SIZENO " & vbNewLine
        mstrSQL = mstrSQL & " ,NVL(D.KISETU  , 0 ) AS KISETU "
        mstrSQL = mstrSQL & " ,NVL(D.URITAX  , 0 ) AS URITAX "
        mstrSQL = mstrSQL & " ,NVL(D.SIRTAX  , 0 ) AS SIRTAX "
        mstrSQL = mstrSQL & " FROM URTZM A , SIIRE C , SYOHN D " & vbNewLine
        ' The values are joined straight into the SQL text. Z keeps only the KAURKAN rows for this
        ' company, store and TNMTNO.
        mstrSQL = mstrSQL & " ,(SELECT Y.CD as ZSIIRE , Y.TTENPO as ZTTENPO , Y.SDATE as ZSDATE , Y.EDATE as ZEDATE　FROM KAURKAN Y "
        mstrSQL = mstrSQL & " WHERE Y.KAISYA = " & mintKaisya & vbNewLine
        mstrSQL = mstrSQL & "   AND Y.TENPO  = " & intTENPO
        mstrSQL = mstrSQL & "   AND Y.TNMTNO = " & intTNMNO & " ) Z" & vbNewLine
        mstrSQL = mstrSQL & " WHERE A.KAISYA = " & mintKaisya
        mstrSQL = mstrSQL & "   AND A.KUBN    IN( 1 , 2 ) "
        mstrSQL = mstrSQL & "   AND A.MKUBN   IN( 0 , 1 ) "
        mstrSQL = mstrSQL & "   AND A.DELDATE = 0 " & vbNewLine
        mstrSQL = mstrSQL & "   AND A.ITAK = 1 "
        mstrSQL = mstrSQL & "   AND Z.ZTTENPO  = A.TENPO "
        mstrSQL = mstrSQL & "   AND Z.ZSIIRE   = A.SIIRE "
        ' The date test is open at the start and closed at the end: S_DATE must be after ZSDATE
        ' and on or before ZEDATE.
        mstrSQL = mstrSQL & "   AND Z.ZSDATE   < A.S_DATE " & vbNewLine
        mstrSQL = mstrSQL & "   AND Z.ZEDATE  >= A.S_DATE "
        ' The (+) marks make SIIRE and SYOHN outer joins. A sales row with no matching supplier or
        ' product is still returned, and the NVL defaults fill those columns with 0 or a blank.
        mstrSQL = mstrSQL & "   AND " & mintKaisya & " = C.KAISYA(+) "
        mstrSQL = mstrSQL & "   AND A.SIIRE      = C.CD(+) " & vbNewLine
        mstrSQL = mstrSQL & "   AND " & mintKaisya & " = D.KAISYA(+) "
        mstrSQL = mstrSQL & "   AND A.TENPO  = D.TENPO(+) "
        mstrSQL = mstrSQL & "   AND A.JAN    = D.CD(+) " & vbNewLine
        'データの取得
        dtbURTZ.Clear()
        ' Only a return value of −1 from the executor counts as failure. Any other count,
        ' including zero rows, gives True.
        If FncSQL_DataTable_EXEC(mstrSQL, dtbURTZ) = -1 Then
            Fnc委託売上仕入_URTZM_Get = False
            Exit Function
        End If

        Return Fnc委託売上仕入_URTZM_Get
    End Function
    '***************************************************************************************************
    Public Function FncSend_Flag_Set(ByVal intWhere As Integer, ByVal intSet As Integer, ByVal blnAuto As Boolean) As Integer
        ' Returns the number of rows updated, or −1 if the statement throws.
        Dim intSQL As Integer = -1

        ' Changes SENDFLAG from intWhere to intSet on every live detail row of the company with
        ' KUBN below 90 and MKUBN 0 or 1. No slip key is used, so rows from all slips are
        ' affected.
        mstrSQL = " UPDATE URTZM SET "
        mstrSQL = mstrSQL & "  SENDFLAG     = " & intSet
        mstrSQL = mstrSQL & " WHERE "
        mstrSQL = mstrSQL & "       KAISYA   = " & mintKaisya
        mstrSQL = mstrSQL & "   AND KUBN < 90 "
        mstrSQL = mstrSQL & "   AND MKUBN IN ( 0 , 1 ) "
        mstrSQL = mstrSQL & "   AND DELDATE  =  0 "
        mstrSQL = mstrSQL & "   AND SENDFLAG =  " & intWhere
        Try
            ' The command is attached to mtrnOracle, so the update stays uncommitted until the
            ' owner of that transaction commits it.
            mcmdMate.Transaction = mtrnOracle
            With mcmdMate
                .CommandType = CommandType.Text
                .Connection = mcnnMate
                .CommandText = mstrSQL
            End With
            intSQL = mcmdMate.ExecuteNonQuery()
        Catch ex As Exception
            ' An error rolls back the whole shared transaction, not only this update, so any
            ' earlier uncommitted writes on it are lost too.
            mtrnOracle.Rollback()
            ' When blnAuto is True, the SQL goes to the plain log. Otherwise it goes to the error
            ' log, tagged with C_PGMID.
            If blnAuto = True Then
                mobjcommDB.psbログ出力(mstrSQL)
            Else
                mobjcommDB.psbログ出力ERR(C_PGMID, mstrSQL, Nothing)
            End If
            intSQL = -1
        End Try
        Return intSQL

    End Function

#End Region

End Class
