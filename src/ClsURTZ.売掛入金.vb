' Reads, inserts, updates and soft-deletes rows of the URTZT table for one company, held in
' mudtKey and the mudtT line array, by building SQL text in mstrSQL and running it through
' fncSQL_Read_Exec (reads) or FncSQL_Write_Exec (writes inside mtrnOracle). Rows with KUBN 0 and
' DKUBN 100 act as a balance record kept in mudtT(0), while rows with KUBN 30 are slip lines
' numbered by GYO and kept in mudtT(1) onward. The public slip methods each read the system date
' and time into mintSysDate and mintSysTime, begin a transaction, and write. They commit and log
' only when every write succeeds. Deletion never removes rows: it sets DELDATE to the current date
' and KUBN to 99, so the row no longer matches any filter here that requires DELDATE = 0 or KUBN
' 30.
Option Strict Off
Option Explicit On
Imports System.Data.OracleClient

Partial Public Class ClsURTZ

    'データセットの件数用（最終データ）
    'データセットの件数用

    '　WINDOWS日付、時刻 

    Public Function fncCheak(ByRef decReturn As Decimal) As Boolean

        'データ数を返す
        Dim blnReturn As Boolean
        ' Stays False unless the count row is read, so a caller can tell a completed query from a
        ' failed one through the return value alone.
        blnReturn = False

        'レコードデータを取得する
        mstrSQL = ""
        mstrSQL = " SELECT "
        mstrSQL = mstrSQL & " COUNT(*) "
        mstrSQL = mstrSQL & "  FROM URTZT "
        mstrSQL = mstrSQL & "  WHERE "
        ' The key values are numeric and are written straight into the SQL text, so no quoting is
        ' needed for them.
        mstrSQL = mstrSQL & "       KAISYA = " & CStr(mintKaisya)
        mstrSQL = mstrSQL & "   AND S_DATE = " & CStr(mudtKey.intS_DATE)
        mstrSQL = mstrSQL & "   AND TENPO  = " & CStr(mudtKey.intTENPO)
        mstrSQL = mstrSQL & "   AND REGNO  = " & CStr(mudtKey.intREGNO)
        mstrSQL = mstrSQL & "   AND KUBN   =  0"
        mstrSQL = mstrSQL & "   AND KYAKU  = " & CStr(mudtKey.lngKYAKU)
        mstrSQL = mstrSQL & "   AND DDATE  = " & CStr(mudtKey.intDDATE)
        mstrSQL = mstrSQL & "   AND DELDATE  =  0"
        mstrSQL = mstrSQL & "   AND DKUBN  =  100"

        ' COUNT(*) always yields one row, so after a successful query Read is True and decReturn
        ' holds the count, for example 0 when no balance row exists yet.
        If fncSQL_Read_Exec() = True Then
            With mdrdMate
                If .Read = True Then
                    decReturn = CLng(.Item(0))
                    blnReturn = True
                Else
                    decReturn = 0 'データなし=0
                End If
            End With
        Else
            ' -1 in decReturn marks a failed query, which is kept apart from a real count of 0.
            decReturn = -1
            blnReturn = False
        End If
        ' fncSQL_Read_Exec leaves the reader open, so each caller must close it here before
        ' mcmdMate is used again.
        If mdrdMate IsNot Nothing Then
            mdrdMate.Close()
        End If

        Return blnReturn

    End Function

    ''' <summary>
    ''' Loads the live balance row (KUBN 0, DKUBN 100, DELDATE 0) for the current key into mudtKey
    ''' and mudtT(0), and returns True only when a row was found.
    ''' </summary>
    Public Function fncFIND() As Boolean

        'データ数を返す
        Dim blnReturn As Boolean
        ' Shrinks mudtT to the single element 0, discarding any slip lines held from index 1
        ' upward, so only balance data remains after this call.
        ReDim mudtT(0)

        blnReturn = False

        'レコードデータを取得する
        mstrSQL = ""
        mstrSQL = " SELECT "
        ' NVL turns NULL columns into 0, so the CInt, CLng and CDec conversions below never
        ' receive DBNull.
        mstrSQL = mstrSQL & "  NVL(S_DATE  , 0  ) AS  S_DATE "
        mstrSQL = mstrSQL & " ,NVL(TENPO   , 0  ) AS  TENPO "
        mstrSQL = mstrSQL & " ,NVL(REGNO   , 0  ) AS  REGNO"
        mstrSQL = mstrSQL & " ,NVL(KUBN    , 0  ) AS  KUBN"
        mstrSQL = mstrSQL & " ,NVL(KYAKU   , 0  ) AS  KYAKU"
        mstrSQL = mstrSQL & " ,NVL(CCD     , 0  ) AS  CCD"
        mstrSQL = mstrSQL & " ,NVL(DDATE   , 0  ) AS  DDATE "
        mstrSQL = mstrSQL & " ,NVL(DENP    , 0  ) AS  DENP "
        mstrSQL = mstrSQL & " ,NVL(GYO     , 0  ) AS  GYO"
        mstrSQL = mstrSQL & " ,NVL(TANTO   , 0  ) AS  TANTO"
        mstrSQL = mstrSQL & " ,NVL(DATA1   , 0  ) AS  DATA1"
        mstrSQL = mstrSQL & "  FROM URTZT "
        mstrSQL = mstrSQL & "  WHERE "
        mstrSQL = mstrSQL & "       KAISYA = " & CStr(mintKaisya)
        mstrSQL = mstrSQL & "   AND S_DATE = " & CStr(mudtKey.intS_DATE)
        mstrSQL = mstrSQL & "   AND TENPO  = " & CStr(mudtKey.intTENPO)
        mstrSQL = mstrSQL & "   AND REGNO  = " & CStr(mudtKey.intREGNO)
        mstrSQL = mstrSQL & "   AND KUBN   =  0"
        mstrSQL = mstrSQL & "   AND KYAKU  = " & CStr(mudtKey.lngKYAKU)
        mstrSQL = mstrSQL & "   AND DDATE  = " & CStr(mudtKey.intDDATE)
        mstrSQL = mstrSQL & "   AND DKUBN  =  100"
        mstrSQL = mstrSQL & "   AND DELDATE   =  0"

        If fncSQL_Read_Exec() = True Then

            With mdrdMate
                If .Read = True Then
                    ' On a hit, mudtKey is overwritten with the stored values, including CCD, DENP
                    ' and GYO. fncUPde_Zandaka later places DENP and GYO in its WHERE clause.
                    mudtKey.intS_DATE = CInt(.Item(0))
                    mudtKey.intTENPO = CInt(.Item(1))
                    mudtKey.intREGNO = CInt(.Item(2))
                    mudtKey.intKUBN = CInt(.Item(3))
                    mudtKey.lngKYAKU = CLng(.Item(4))
                    mudtKey.lngCCD = CLng(.Item(5))
                    mudtKey.intDDATE = CInt(.Item(6))
                    mudtKey.intDENP = CInt(.Item(7))
                    mudtT(0).intGYO = CInt(.Item(8))
                    mudtT(0).lngTANTO = CLng(.Item(9))
                    mudtT(0).DecDATA1 = CDec(.Item(10))
                    blnReturn = True
                Else
                    ' With no row, only DATA1 is reset. GYO and TANTO stay at the defaults from
                    ' the ReDim above.
                    mudtT(0).DecDATA1 = 0 'データなし=0
                End If
            End With
        Else
            blnReturn = False
        End If
        If mdrdMate IsNot Nothing Then
            mdrdMate.Close()
        End If

        Return blnReturn

    End Function
    'URTZT登録
    Public Sub fncINS_Zandaka()

        ' REGNO and KUBN are forced to 0 so the new row matches the REGNO and KUBN = 0 filters of
        ' fncCheak and fncFIND. This also changes mudtKey for any later call.
        mudtKey.intREGNO = 0
        mudtKey.intKUBN = 0

        ' Only builds the INSERT text in mstrSQL. It is executed by fncURTZT_Create_Syori, which
        ' calls FncSQL_Write_Exec right after this.
        mstrSQL = ""
        mstrSQL = mstrSQL & " INSERT   INTO  URTZT  ( "
        mstrSQL = mstrSQL & "  KAISYA  "
        mstrSQL = mstrSQL & " ,S_DATE  "
        mstrSQL = mstrSQL & " ,TENPO   "
        mstrSQL = mstrSQL & " ,REGNO   "
        mstrSQL = mstrSQL & " ,KUBN    "
        mstrSQL = mstrSQL & " ,KYAKU   "
        mstrSQL = mstrSQL & " ,CCD     "
        mstrSQL = mstrSQL & " ,DDATE   "
        mstrSQL = mstrSQL & " ,DENP    "
        mstrSQL = mstrSQL & " ,GYO     "
        mstrSQL = mstrSQL & " ,TANTO   "
        mstrSQL = mstrSQL & " ,KYKSO   "
        mstrSQL = mstrSQL & " ,UTIME   "
        mstrSQL = mstrSQL & " ,DKUBN   "
        mstrSQL = mstrSQL & " ,DATA1   "
        mstrSQL = mstrSQL & " ,DATA2   "
        mstrSQL = mstrSQL & " ,DATA3   "
        mstrSQL = mstrSQL & " ,DATA4   "
        mstrSQL = mstrSQL & " ,DATA5   "
        mstrSQL = mstrSQL & " ,DATA6   "
        mstrSQL = mstrSQL & " ,DATA7   "
        mstrSQL = mstrSQL & " ,DATA8   "
        mstrSQL = mstrSQL & " ,DATA9   "
        mstrSQL = mstrSQL & " ,DATA10  "
        mstrSQL = mstrSQL & " ,DATA11  "
        mstrSQL = mstrSQL & " ,DATA12  "
        mstrSQL = mstrSQL & " ,DATA13  "
        mstrSQL = mstrSQL & " ,MEMO1         "
        mstrSQL = mstrSQL & " ,MEMO2         "
        mstrSQL = mstrSQL & " ,SETDATE       "
        mstrSQL = mstrSQL & " ,HENDATE       "
        mstrSQL = mstrSQL & " ,DELDATE       "
        mstrSQL = mstrSQL & " ,KOSDATE       "
        mstrSQL = mstrSQL & " ,KOSTIME       "
        mstrSQL = mstrSQL & " ,TNMTNO        "
        mstrSQL = mstrSQL & " ,PGMID         "
        mstrSQL = mstrSQL & "     )  Values (  "
        'KAISYA
        mstrSQL = mstrSQL & "   " & CStr(mintKaisya)
        'S_DATE
        mstrSQL = mstrSQL & " , " & CStr(mudtKey.intS_DATE)
        'TENPO
        mstrSQL = mstrSQL & " , " & CStr(mudtKey.intTENPO)
        'REGNO
        mstrSQL = mstrSQL & " , " & CStr(mudtKey.intREGNO)
        'KUBN
        mstrSQL = mstrSQL & " , " & CStr(mudtKey.intKUBN)
        'KYAKU
        mstrSQL = mstrSQL & " , " & CStr(mudtKey.lngKYAKU)
        'CCD
        mstrSQL = mstrSQL & " , " & CStr(mudtKey.lngCCD)
        'DDATE
        mstrSQL = mstrSQL & " , " & CStr(mudtKey.intDDATE)
        'DENP
        mstrSQL = mstrSQL & " , " & CStr(mudtKey.intDENP)
        'GYO 
        mstrSQL = mstrSQL & " , " & CStr(mudtT(0).intGYO)
        'TANTO"
        mstrSQL = mstrSQL & " , " & CStr(mudtT(0).lngTANTO)
        'KYKSO
        mstrSQL = mstrSQL & " , 0"
        'UTIME
        mstrSQL = mstrSQL & " , 0"
        'DKUBN
        mstrSQL = mstrSQL & " , 100 "
        'DATA1
        mstrSQL = mstrSQL & " , " & CStr(mudtT(0).DecDATA1)
        'DATA2
        mstrSQL = mstrSQL & " , 0 "
        'DATA3
        mstrSQL = mstrSQL & " , 0 "
        'DATA4
        mstrSQL = mstrSQL & " , 0 "
        'DATA5
        mstrSQL = mstrSQL & " , 0 "
        'DATA6
        mstrSQL = mstrSQL & " , 0 "
        'DATA7
        mstrSQL = mstrSQL & " , 0 "
        'DATA8
        mstrSQL = mstrSQL & " , 0 "
        'DATA9 
        mstrSQL = mstrSQL & " , 0 "
        'DATA10
        mstrSQL = mstrSQL & " , 0 "
        'DATA11
        mstrSQL = mstrSQL & " , 0 "
        'DATA12 
        mstrSQL = mstrSQL & " , 0 "
        'DATA13
        mstrSQL = mstrSQL & " , 0 "
        'MEMO1
        mstrSQL = mstrSQL & " , '売掛残高'"
        'MEMO2
        mstrSQL = mstrSQL & " , ' '"

        'SETDATE     
        mstrSQL = mstrSQL & " , " & CStr(mintSysDate)
        'HENDATE
        mstrSQL = mstrSQL & " , 0 "
        'DELDATE
        mstrSQL = mstrSQL & " , 0 "
        'KOSDATE     
        mstrSQL = mstrSQL & " , " & CStr(mintSysDate)
        'KOSTIME
        mstrSQL = mstrSQL & " , " & CStr(mintSysTime)
        'TNMTNO    
        mstrSQL = mstrSQL & " , " & CStr(mintTNMTNO)
        'PGMID     
        mstrSQL = mstrSQL & " , '" & mstrPGMID & "'"
        ' The value list must stay in the same order and count as the column list above. Columns
        ' not taken from state get fixed values: DKUBN 100, DATA2 to DATA13 zero, and DELDATE 0 so
        ' the row counts as live.
        mstrSQL = mstrSQL & "     ) "


    End Sub
    '売掛残高更新
    Public Sub fncUPde_Zandaka()

        ' Sets the same zeros as the insert, so REGNO in both SET and WHERE is 0 whatever the
        ' caller had set.
        mudtKey.intREGNO = 0
        mudtKey.intKUBN = 0

        ' Only builds the UPDATE text, which fncURTZT_Create_Syori then executes.
        mstrSQL = " UPDATE URTZT SET "
        mstrSQL = mstrSQL & " KAISYA  = " & CStr(mintKaisya)
        mstrSQL = mstrSQL & " ,S_DATE = " & CStr(mudtKey.intS_DATE)
        mstrSQL = mstrSQL & " ,TENPO  = " & CStr(mudtKey.intTENPO)
        mstrSQL = mstrSQL & " ,REGNO  = " & CStr(mudtKey.intREGNO)
        mstrSQL = mstrSQL & " ,KUBN   = " & CStr(mudtKey.intKUBN)
        mstrSQL = mstrSQL & " ,KYAKU  = " & CStr(mudtKey.lngKYAKU)
        mstrSQL = mstrSQL & " ,CCD    = " & CStr(mudtKey.lngCCD)
        mstrSQL = mstrSQL & " ,DDATE  = " & CStr(mudtKey.intDDATE)
        mstrSQL = mstrSQL & " ,DENP   = " & CStr(mudtKey.intDENP)
        mstrSQL = mstrSQL & " ,GYO    = " & CStr(mudtT(0).intGYO)
        mstrSQL = mstrSQL & " ,TANTO  = " & CStr(mudtT(0).lngTANTO)
        mstrSQL = mstrSQL & "  ,DATA1         = " & CStr(mudtT(0).DecDATA1)
        mstrSQL = mstrSQL & "  ,HENDATE       = " & CStr(mintSysDate)
        mstrSQL = mstrSQL & "  ,KOSDATE       = " & CStr(mintSysDate)
        mstrSQL = mstrSQL & "  ,KOSTIME       = " & CStr(mintSysTime)
        mstrSQL = mstrSQL & "  ,PGMID         = '" & mstrPGMID & "'"
        mstrSQL = mstrSQL & " WHERE "
        mstrSQL = mstrSQL & "       KAISYA = " & CStr(mintKaisya)
        mstrSQL = mstrSQL & "   AND S_DATE = " & CStr(mudtKey.intS_DATE)
        mstrSQL = mstrSQL & "   AND TENPO  = " & CStr(mudtKey.intTENPO)
        mstrSQL = mstrSQL & "   AND REGNO  = " & CStr(mudtKey.intREGNO)
        mstrSQL = mstrSQL & "   AND KUBN   =  0"
        mstrSQL = mstrSQL & "   AND KYAKU  = " & CStr(mudtKey.lngKYAKU)
        mstrSQL = mstrSQL & "   AND DDATE  = " & CStr(mudtKey.intDDATE)
        ' The WHERE also matches DENP and GYO. The row is found only if mudtKey.intDENP and
        ' mudtT(0).intGYO still hold the stored values, as fncFIND loads them.
        mstrSQL = mstrSQL & "   AND DENP   = " & CStr(mudtKey.intDENP)
        mstrSQL = mstrSQL & "   AND GYO   =  " & CStr(mudtT(0).intGYO)
        mstrSQL = mstrSQL & "   AND DKUBN  =  100"
        mstrSQL = mstrSQL & "   AND DELDATE = 0 "

    End Sub

    '売掛残高INS
    Public Function fncURTZT_Create_Syori(ByVal intMODE As Integer) As Boolean
        ' Mode 0 inserts a new balance row, and any other value updates the existing one. A caller
        ' can pick the mode from fncCheak's count, for example 0 rows means insert.
        If intMODE = 0 Then
            '売掛残高テーブルに登録
            Call fncINS_Zandaka()
        Else
            '売掛残高テーブル更新
            Call fncUPde_Zandaka()
        End If
        ' The write runs inside mtrnOracle, but this method neither begins nor commits a
        ' transaction, so the caller must have begun one and must commit it.
        Return FncSQL_Write_Exec()


    End Function

    ''' <summary>
    ''' Inserts every slip line from mudtT(1) to mudtT(mintT_udt_Max) whose DATA12 is zero,
    ''' numbering GYO from 1 in one transaction, and commits only if all inserts succeed.
    ''' </summary>
    Public Function fnc入金伝票_Insert() As Boolean

        Dim blnReturn As Boolean = True 'デフォルトYES
        ' Takes the system date and time once, so every row written in this call carries the same
        ' SETDATE, KOSDATE and KOSTIME.
        Call mobjcommDB.pfcGetSysdate()

        mintSysDate = mobjcommDB.mintSYSDATE
        mintSysTime = mobjcommDB.mintSYSDATE_Time

        mtrnOracle = mcnnMate.BeginTransaction    'トランザクション

        ' GYO restarts at 1 here because this method writes a new slip, unlike the update path,
        ' which continues from the stored maximum.
        mintLast_GYO = 0    '最終行

        mintIns_Co = 0
        Dim j As Integer
        With Me
            For j = 1 To .mintT_udt_Max
                ' Lines with a nonzero DATA12 are skipped and take no number, so GYO stays
                ' contiguous. For example, DATA12 values 0, 5, 0, 0 in entries 1 to 4 give entries
                ' 1, 3 and 4 the GYO values 1, 2 and 3.
                If .mudtT(j).DecDATA12 = Decimal.Zero Then
                    mintLast_GYO = mintLast_GYO + 1
                    Call subMakeSQL_Insert_T(j, mintLast_GYO)
                    If FncSQL_Write_Exec() = True Then
                        mintIns_Co = mintIns_Co + 1
                    Else
                        ' FncSQL_Write_Exec has already rolled back the transaction on failure, so
                        ' the loop stops and no commit is attempted.
                        blnReturn = False
                        Exit For
                    End If
                End If
            Next
        End With


        If blnReturn = True Then
            mtrnOracle.Commit()
            Call mobjcommDB.psbログ出力("clsURTZ ,入金伝票登録  ,入金伝票番号 : " & CStr(mudtKey.intDENP) & " ," & mintIns_Co & "件追加登録しました。")
        End If

        Return blnReturn

    End Function


    '入金時の更新処理
    Public Function fnc入金伝票_Update() As Boolean

        ' Applies the edited slip lines against the stored ones. Entries up to mintT_Raed_Max are
        ' updated or soft-deleted by GYO, and entries after that are appended with new GYO
        ' numbers.
        Dim blnReturn As Boolean = True 'デフォルトYES
        Dim intCase As Integer
        Dim j As Integer

        Call mobjcommDB.pfcGetSysdate()

        mintSysDate = mobjcommDB.mintSYSDATE
        mintSysTime = mobjcommDB.mintSYSDATE_Time

        mintIns_Co = 0
        mintUpd_Co = 0
        mintDel_Co = 0

        '更新前に売掛残高ﾃｰﾌﾞﾙ指定条件の行数取得

        If Me.fnc入金伝票_LastGyo_Get = True Then

            mtrnOracle = mcnnMate.BeginTransaction    'トランザクション
            With Me
                For j = 1 To .mintT_udt_Max
                    ' mintT_Raed_Max is the number of lines loaded by fnc入金伝票_DATA_Get, so entries
                    ' within it already exist in URTZT and are addressed by their own intGYO.
                    If j <= .mintT_Raed_Max Then
                        '更新+追加
                        If .mudtT(j).DecDATA12 = Decimal.Zero Then
                            Call sub入金伝票MakeSQL_UpDate(j)
                            mintUpd_Co = mintUpd_Co + 1
                            intCase = 2
                        Else
                            '値段が０でない場合、削除
                            Call sub入金伝票MakeSQL_Delete(.mudtT(j).intGYO)
                            mintDel_Co = mintDel_Co + 1
                            intCase = 3

                        End If
                    Else
                        If .mudtT(j).DecDATA12 = Decimal.Zero Then

                            ' New lines continue after the stored maximum. For example, with a
                            ' stored maximum of 3, Raed_Max 3 and udt_Max 5, entry 4 gets GYO 4.
                            ' If entry 5 has a nonzero DATA12, it is skipped.
                            mintLast_GYO = mintLast_GYO + 1
                            '末尾追加
                            Call subMakeSQL_Insert_T(j, mintLast_GYO)
                            mintIns_Co = mintIns_Co + 1
                            intCase = 1
                        Else
                            ' Continue For skips the write below, because no SQL was built for
                            ' this entry and mstrSQL still holds the previous statement.
                            Continue For
                        End If

                    End If

                    ' Every branch that reaches here has just built one statement in mstrSQL, and
                    ' it runs in the transaction begun above.
                    If FncSQL_Write_Exec() = True Then

                    Else
                        blnReturn = False
                        Exit For
                    End If
                Next
            End With
        Else
            blnReturn = False
        End If
        If blnReturn = True Then
            ' The three counters are logged only after a full commit, so the log reflects what was
            ' actually saved.
            mtrnOracle.Commit()
            Call mobjcommDB.psbログ出力("clsURTZ 入金伝票登録  ,入金伝票番号 : " & CStr(mudtKey.intDENP) & " ," & mintIns_Co & "件追加登録しました。 ," & mintUpd_Co & "件変更登録しました。 ," & mintDel_Co & "件削除登録しました。")
        End If


        Return blnReturn

    End Function

    ''' <summary>
    ''' Builds an UPDATE for one live KUBN 30 line, matched by slip key and the entry's GYO. It
    ''' rewrites TANTO, DKUBN, DATA1 and MEMO1 and stamps the change date and time.
    ''' </summary>
    Private Sub sub入金伝票MakeSQL_UpDate(ByVal intLine As Integer)
        mstrSQL = " UPDATE URTZT SET "
        mstrSQL = mstrSQL & "  TANTO = " & mudtT(intLine).lngTANTO.ToString
        mstrSQL = mstrSQL & " ,UTIME = " & mintSysTime.ToString
        mstrSQL = mstrSQL & " ,DKUBN = " & mudtT(intLine).intDKUBN.ToString
        mstrSQL = mstrSQL & " ,DATA1 = " & mudtT(intLine).DecDATA1.ToString
        ' Single quotes in MEMO1 are doubled so the text stays one SQL string literal; for
        ' example, O'K is written as 'O''K'.
        mstrSQL = mstrSQL & " ,MEMO1 =  '" & Replace(mudtT(intLine).strMEMO1, "'", "''") & "'"
        mstrSQL = mstrSQL & " ,HENDATE    = " & mintSysDate.ToString
        mstrSQL = mstrSQL & " ,KOSDATE    = " & mintSysDate.ToString
        mstrSQL = mstrSQL & " ,KOSTIME    = " & mintSysTime.ToString
        mstrSQL = mstrSQL & " ,PGMID      = '" & mstrPGMID & "'"
        mstrSQL = mstrSQL & " WHERE "
        mstrSQL = mstrSQL & "       KAISYA = " & (mintKaisya.ToString)
        mstrSQL = mstrSQL & "   AND S_DATE = " & (mudtKey.intS_DATE.ToString)
        mstrSQL = mstrSQL & "   AND TENPO  = " & (mudtKey.intTENPO.ToString)
        mstrSQL = mstrSQL & "   AND REGNO  = " & (mudtKey.intREGNO.ToString)
        mstrSQL = mstrSQL & "   AND KUBN   = 30"
        mstrSQL = mstrSQL & "   AND KYAKU   = " & (mudtKey.lngKYAKU.ToString)
        mstrSQL = mstrSQL & "   AND DDATE  = " & (mudtKey.intDDATE.ToString)
        mstrSQL = mstrSQL & "   AND DENP   = " & (mudtKey.intDENP.ToString)
        mstrSQL = mstrSQL & "   AND GYO   = " & (mudtT(intLine).intGYO.ToString)
        mstrSQL = mstrSQL & "   AND DELDATE= 0 "
    End Sub

    ''' <summary>
    ''' Builds a soft delete for one line. Setting DELDATE to today and KUBN to 99 removes the row
    ''' from every KUBN 30 and DELDATE 0 filter in this class.
    ''' </summary>
    Private Sub sub入金伝票MakeSQL_Delete(ByVal intGyo As Integer)
        'UPDATE
        mstrSQL = " UPDATE URTZT SET "
        mstrSQL = mstrSQL & "  DELDATE    = " & CStr(mintSysDate)
        mstrSQL = mstrSQL & " ,KOSDATE    = " & CStr(mintSysDate)
        mstrSQL = mstrSQL & " ,KOSTIME    = " & CStr(mintSysTime)
        mstrSQL = mstrSQL & " ,KUBN       = 99"
        mstrSQL = mstrSQL & " WHERE "
        mstrSQL = mstrSQL & "       KAISYA = " & CStr(mintKaisya)
        mstrSQL = mstrSQL & "   AND S_DATE = " & CStr(mudtKey.intS_DATE)
        mstrSQL = mstrSQL & "   AND TENPO  = " & CStr(mudtKey.intTENPO)
        mstrSQL = mstrSQL & "   AND REGNO  = " & CStr(mudtKey.intREGNO)
        mstrSQL = mstrSQL & "   AND KUBN   = 30"
        mstrSQL = mstrSQL & "   AND KYAKU   = " & CStr(mudtKey.lngKYAKU)
        mstrSQL = mstrSQL & "   AND DDATE  = " & CStr(mudtKey.intDDATE)
        mstrSQL = mstrSQL & "   AND DENP   = " & CStr(mudtKey.intDENP)
        mstrSQL = mstrSQL & "   AND GYO   = " & CStr(intGyo)
        mstrSQL = mstrSQL & "   AND DELDATE = 0 "
    End Sub

    '売掛残高更新
    Public Function fnc入金伝票_Delete() As Boolean

        ' Soft-deletes every live KUBN 30 line of the slip in one statement and commits it.
        Dim blnReturn As Boolean = True 'デフォルトYES

        Call mobjcommDB.pfcGetSysdate()

        mintSysDate = mobjcommDB.mintSYSDATE
        mintSysTime = mobjcommDB.mintSYSDATE_Time

        mtrnOracle = mcnnMate.BeginTransaction    'トランザクション

        mstrSQL = " UPDATE URTZT SET "
        mstrSQL = mstrSQL & "  DELDATE    = " & CStr(mintSysDate)
        mstrSQL = mstrSQL & " ,KOSDATE    = " & CStr(mintSysDate)
        mstrSQL = mstrSQL & " ,KOSTIME    = " & CStr(mintSysTime)
        mstrSQL = mstrSQL & " ,KUBN       = 99"
        ' Unlike the per-line methods, this WHERE has no REGNO, KYAKU or GYO, so it covers all
        ' lines of the slip number for that date and store.
        mstrSQL = mstrSQL & " WHERE "
        mstrSQL = mstrSQL & "       KAISYA = " & CStr(mintKaisya)
        mstrSQL = mstrSQL & "   AND S_DATE = " & CStr(mudtKey.intS_DATE)
        mstrSQL = mstrSQL & "   AND TENPO  = " & CStr(mudtKey.intTENPO)
        mstrSQL = mstrSQL & "   AND KUBN   = 30"
        mstrSQL = mstrSQL & "   AND DDATE  = " & CStr(mudtKey.intDDATE)
        mstrSQL = mstrSQL & "   AND DENP   = " & CStr(mudtKey.intDENP)
        mstrSQL = mstrSQL & "   AND DELDATE = 0 "

        ' A statement that matches no rows still counts as success, so deleting a slip that is
        ' already deleted returns True.
        If FncSQL_Write_Exec() = True Then

        Else
            blnReturn = False
        End If
        If blnReturn = True Then
            mtrnOracle.Commit()
            Call mobjcommDB.psbログ出力("clsURTZ ,入金伝票登録  ,入金伝票番号 : " & CStr(mudtKey.intDENP) & " ,削除登録しました。")
        End If

        Return blnReturn

    End Function

    '末尾行取得
    Public Function fnc入金伝票_LastGyo_Get() As Boolean

        ' Sets mintLast_GYO to the highest GYO among KUBN 30 rows of the slip, or 0 when there are
        ' none. It returns False only when the query itself fails, leaving mintLast_GYO unchanged.
        Dim blnReturn As Boolean = True 'デフォルトYES

        'レコードデータを取得する
        mstrSQL = " SELECT "
        ' The filter does not include DELDATE, but soft-deleted lines have KUBN 99, so they do not
        ' count toward the maximum.
        mstrSQL = mstrSQL & "    MAX(NVL(GYO ,0 )) AS GYO"
        mstrSQL = mstrSQL & "   FROM URTZT "
        mstrSQL = mstrSQL & " WHERE "
        mstrSQL = mstrSQL & "       KAISYA = " & CStr(mintKaisya)
        mstrSQL = mstrSQL & "   AND S_DATE = " & CStr(mudtKey.intS_DATE)
        mstrSQL = mstrSQL & "   AND TENPO  = " & CStr(mudtKey.intTENPO)
        mstrSQL = mstrSQL & "   AND KUBN   = 30"
        mstrSQL = mstrSQL & "   AND DDATE  = " & CStr(mudtKey.intDDATE)
        mstrSQL = mstrSQL & "   AND DENP   = " & CStr(mudtKey.intDENP)


        If fncSQL_Read_Exec() = True Then
            With mdrdMate
                If .Read = True Then


                    ' MAX over no rows still returns one row holding NULL, and that NULL becomes 0
                    ' here so that the first appended line gets GYO 1.
                    If IsDBNull(.Item("GYO")) = True Then
                        mintLast_GYO = 0    '行
                    Else
                        mintLast_GYO = CInt(.Item("GYO"))    '行
                    End If
                Else
                    mintLast_GYO = 0    '行
                End If
            End With
            blnReturn = True
        Else

            blnReturn = False
        End If
        If mdrdMate IsNot Nothing Then
            mdrdMate.Close()
        End If

        Return blnReturn

    End Function

    '入金データ取得
    Public Function fnc入金伝票_DATA_Get() As Boolean

        ' Loads the slip lines through FncURTZT_Data_Get and records the loaded count.
        ' fnc入金伝票_Update relies on that count to split existing lines from new ones.
        Dim blnReturn As Boolean = False

        mintSign = 1

        If FncURTZT_Data_Get() = True Then
            ' mintT_Raed_Max must be set before fnc入金伝票_Update runs. If loading fails, it keeps
            ' its previous value.
            mintT_Raed_Max = mintMax    'URTZT件数
            blnReturn = True
        End If

        Return blnReturn

    End Function

    ''' <summary>
    ''' Runs mstrSQL as a query and leaves the open reader in mdrdMate. On an exception it logs the
    ''' SQL text and returns False.
    ''' </summary>
    Private Function fncSQL_Read_Exec() As Boolean
        Dim blnReturn As Boolean
        Try
            '戻り値設定
            With mcmdMate
                .CommandText = mstrSQL
                .Connection = mcnnMate
            End With
            ' The reader stays open after this returns, and every caller closes mdrdMate once it
            ' has read its row.
            mdrdMate = mcmdMate.ExecuteReader()
            blnReturn = True
        Catch ex As Exception
            Call mobjcommDB.psbログ出力ERR(C_PGMID, mstrSQL, Nothing)
            blnReturn = False
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Executes mstrSQL as a non-query inside mtrnOracle, so that transaction must already be begun
    ''' by the calling method.
    ''' </summary>
    Function FncSQL_Write_Exec() As Boolean
        Dim blnReturn As Boolean
        Try
            '戻り値設定
            mcmdMate.Transaction = mtrnOracle
            With mcmdMate
                .CommandType = CommandType.Text
                .Connection = mcnnMate
                .CommandText = mstrSQL
            End With
            mcmdMate.ExecuteNonQuery()
            blnReturn = True
        Catch ex As Exception
            ' Any failure rolls back the whole transaction, including earlier successful
            ' statements from the same loop, so callers stop and skip the commit.
            mtrnOracle.Rollback()
            Call mobjcommDB.psbログ出力ERR(C_PGMID, mstrSQL, Nothing)
            blnReturn = False
        End Try
        Return blnReturn
    End Function

    ''' <summary>
    ''' Runs strSQL into dtbUrtz and returns the number of rows loaded, or -1 on error. The table is
    ''' cleared first, so after a failure it is empty rather than holding old rows.
    ''' </summary>
    Function FncSQL_DataTable_EXEC(ByVal strSQL As String, ByRef dtbUrtz As DataTable) As Integer
        Dim dtrRead As OracleDataReader = Nothing
        Dim intReturn As Integer

        dtbUrtz.Clear()
        Try
            '戻り値設定
            With mcmdMate
                .CommandText = strSQL
                .Connection = mcnnMate
            End With

            dtrRead = mcmdMate.ExecuteReader()
            dtbUrtz.Load(dtrRead, LoadOption.OverwriteChanges)
            intReturn = dtbUrtz.Rows.Count
        Catch ex As Exception
            Call mobjcommDB.psbログ出力ERR(C_PGMID, strSQL, Nothing)
            intReturn = -1
        Finally
            ' The reader is closed in Finally, so it is released even when Load throws partway
            ' through.
            If (dtrRead Is Nothing) = False Then
                If dtrRead.IsClosed = False Then
                    dtrRead.Close()
                End If
            End If
        End Try
        Return intReturn
    End Function


    ''' <summary>
    ''' Defaults to blnOnlyT False and blnCommit True, the same values the one-argument overload
    ''' passes for the commit flag.
    ''' </summary>
    Public Function FncURTZ_Insert_Syori() As Boolean
        Return FncURTZ_Insert_Syori_Main(False, True)
    End Function
    Public Function FncURTZ_Insert_Syori(ByVal blnOnlyT As Boolean) As Boolean
        Return FncURTZ_Insert_Syori_Main(blnOnlyT, True)
    End Function
    Public Function FncURTZ_Insert_Syori(ByVal blnOnlyT As Boolean, ByVal blnCommit As Boolean) As Boolean
        Return FncURTZ_Insert_Syori_Main(blnOnlyT, blnCommit)
    End Function


End Class
