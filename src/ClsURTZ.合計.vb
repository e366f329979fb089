' Reads, deletes and writes rows of the URTZT table for the class's current key, sharing the SQL
' string mstrSQL, the key structure mudtKey and the row array mudtT. FncURTZT_Data_Get fills mudtT
' from index 1 up to mintMax and flips amount signs through mintSign. subMakeSQL_Insert_T turns
' one of those rows back into an INSERT using the same sign rule, and for some slip kinds also
' posts to the account object mobjKMF. FncURTZT_Delete removes the rows of the exact key, and
' Update_DENPR clears DATA13 over a date range inside a transaction it opens itself. The insert
' only builds mstrSQL and leaves running it to the caller, so each statement must be run before
' the next builder overwrites mstrSQL.
Option Strict Off
Option Explicit On

Imports clsCommDB.mclsCommDB

Imports System.Data.OracleClient
Imports clsCommDB

Partial Public Class ClsURTZ

    ''' <summary>
    ''' Loads the undeleted rows of this company that match the non-zero parts of mudtKey into
    ''' mudtT(1..mintMax). It returns False only when the read fails, and then mudtT and mintMax
    ''' keep whatever an earlier call left in them. An empty result still returns True, with mintMax
    ''' = 0.
    ''' </summary>
    Public Function FncURTZT_Data_Get() As Boolean

        Dim RtnValue As Boolean = True

        'データの取得
        mstrSQL = ""
        mstrSQL = " SELECT "
        ' NVL turns nulls into 0 for the numeric columns and into a single space for the memos, so
        ' the item reads below never meet DBNull.
        mstrSQL = mstrSQL & "  NVL(CCD              , 0  ) AS  CCD    "
        mstrSQL = mstrSQL & " ,NVL(REGNO            , 0  ) AS  REGNO  "
        mstrSQL = mstrSQL & " ,NVL(GYO              , 0  ) AS  GYO    "
        mstrSQL = mstrSQL & " ,NVL(TANTO            , 0  ) AS  TANTO  "
        mstrSQL = mstrSQL & " ,NVL(KYKSO            , 0  ) AS  KYKSO  "
        mstrSQL = mstrSQL & " ,NVL(UTIME            , 0  ) AS  UTIME  "
        mstrSQL = mstrSQL & " ,NVL(DKUBN            , 0  ) AS  DKUBN  "
        mstrSQL = mstrSQL & " ,NVL(DATA1            , 0  ) AS  DATA1  "
        mstrSQL = mstrSQL & " ,NVL(DATA2            , 0  ) AS  DATA2  "
        mstrSQL = mstrSQL & " ,NVL(DATA3            , 0  ) AS  DATA3  "
        mstrSQL = mstrSQL & " ,NVL(DATA4            , 0  ) AS  DATA4  "
        mstrSQL = mstrSQL & " ,NVL(DATA5            , 0  ) AS  DATA5  "
        mstrSQL = mstrSQL & " ,NVL(DATA6            , 0  ) AS  DATA6  "
        mstrSQL = mstrSQL & " ,NVL(DATA7            , 0  ) AS  DATA7  "
        mstrSQL = mstrSQL & " ,NVL(DATA8            , 0  ) AS  DATA8  "
        mstrSQL = mstrSQL & " ,NVL(DATA9            , 0  ) AS  DATA9  "
        mstrSQL = mstrSQL & " ,NVL(DATA10           , 0  ) AS  DATA10 "
        mstrSQL = mstrSQL & " ,NVL(DATA11           , 0  ) AS  DATA11 "
        mstrSQL = mstrSQL & " ,NVL(DATA12           , 0  ) AS  DATA12 "
        mstrSQL = mstrSQL & " ,NVL(DATA13           , 0  ) AS  DATA13 "
        mstrSQL = mstrSQL & " ,NVL(MEMO1            , ' ') AS  MEMO1  "
        mstrSQL = mstrSQL & " ,NVL(MEMO2            , ' ') AS  MEMO2  "
        mstrSQL = mstrSQL & "   FROM URTZT "
        mstrSQL = mstrSQL & "  WHERE "
        mstrSQL = mstrSQL & "       KAISYA = " & mintKaisya
        mstrSQL = mstrSQL & "   AND DELDATE = 0 "

        ' Each key part filters only when it is greater than 0. With intTENPO = 0, for example,
        ' rows of every TENPO are read.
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

        ' This ordering decides which row comes first, and so which CCD and REGNO are copied into
        ' mudtKey below.
        mstrSQL = mstrSQL & " ORDER BY S_DATE , TENPO , REGNO , DENP, GYO "

        If fncSQL_Read_Exec() = True Then

            mintMax = 0
            ' mudtT(-1) gives an empty array. Because mintMax is raised before each ReDim, the
            ' first row lands at index 1, and index 0 stays a default entry that nothing fills.
            ReDim mudtT(-1)

            Do While mdrdMate.Read

                mintMax = mintMax + 1

                ReDim Preserve mudtT(mintMax)

                With mudtT(mintMax)

                    ' Only the first row's CCD and REGNO go into mudtKey, and the insert then
                    ' writes them for every line. A REGNO filter of 0 is thereby replaced by the
                    ' first row's REGNO.
                    If mintMax = 1 Then
                        mudtKey.lngCCD = mdrdMate.Item("CCD")
                        mudtKey.intREGNO = mdrdMate.Item("REGNO")
                    End If

                    ' Under Option Strict Off these items are converted implicitly into the typed
                    ' fields of the row.
                    .intGYO = mdrdMate.Item("GYO")
                    .lngTANTO = mdrdMate.Item("TANTO")
                    .intKYKSO = mdrdMate.Item("KYKSO")
                    .intUTIME = mdrdMate.Item("UTIME")
                    .intDKUBN = mdrdMate.Item("DKUBN")

                    ' subSign_Check sets mintSign for the current row. Kinds above 10 always use
                    ' 1.
                    If .intDKUBN <= 10 Then
                        Call subSign_Check()
                    Else
                        mintSign = 1
                    End If

                    ' The amounts the insert signs are multiplied by mintSign on read, and the
                    ' insert multiplies by the same sign again. When the sign is 1 or -1, the second
                    ' multiply restores the stored sign (for example 500 * -1 * -1 = 500). The
                    ' amounts the insert writes unsigned (DATA12 and DATA13, and for DKUBN other
                    ' than 0 all but DATA1, DATA2 and DATA5) are read as stored.
                    Dim intSign_Sub As Integer = mintSign
                    If .intDKUBN <> 0 Then
                        intSign_Sub = 1
                    End If
                    .DecDATA1 = CDec(mdrdMate.Item("DATA1")) * mintSign
                    .DecDATA2 = CDec(mdrdMate.Item("DATA2")) * mintSign
                    .DecDATA3 = CDec(mdrdMate.Item("DATA3")) * intSign_Sub
                    .DecDATA4 = CDec(mdrdMate.Item("DATA4")) * intSign_Sub
                    .DecDATA5 = CDec(mdrdMate.Item("DATA5")) * mintSign
                    .DecDATA6 = CDec(mdrdMate.Item("DATA6")) * intSign_Sub
                    .DecDATA7 = CDec(mdrdMate.Item("DATA7")) * intSign_Sub
                    .DecDATA8 = CDec(mdrdMate.Item("DATA8")) * intSign_Sub
                    .DecDATA9 = CDec(mdrdMate.Item("DATA9")) * intSign_Sub
                    .DecDATA10 = CDec(mdrdMate.Item("DATA10")) * intSign_Sub
                    .DecDATA11 = CDec(mdrdMate.Item("DATA11")) * intSign_Sub
                    .DecDATA12 = CDec(mdrdMate.Item("DATA12"))
                    .DecDATA13 = CDec(mdrdMate.Item("DATA13"))

                    ' A null memo comes back as a single space rather than an empty string,
                    ' because of the NVL above.
                    .strMEMO1 = mdrdMate.Item("MEMO1")
                    .strMEMO2 = mdrdMate.Item("MEMO2")

                End With

            Loop

            RtnValue = True

        Else

            RtnValue = False

        End If

        ' The reader is closed whether or not the read succeeded, as long as it exists.
        If mdrdMate IsNot Nothing Then
            mdrdMate.Close()
        End If

        Return RtnValue

    End Function

    ''' <summary>
    ''' Removes the rows outright rather than setting DELDATE. Unlike the read, it compares all
    ''' eight key columns without conditions, so a 0 in mudtKey matches only rows stored with 0. It
    ''' neither begins nor commits a transaction.
    ''' </summary>
    Private Function FncURTZT_Delete() As Boolean

        Dim RtnValue As Boolean = True

        mstrSQL = " DELETE FROM URTZT "
        mstrSQL = mstrSQL & " WHERE "
        mstrSQL = mstrSQL & "       KAISYA = " & mintKaisya
        mstrSQL = mstrSQL & "   AND S_DATE = " & mudtKey.intS_DATE
        mstrSQL = mstrSQL & "   AND TENPO  = " & mudtKey.intTENPO
        mstrSQL = mstrSQL & "   AND REGNO  = " & mudtKey.intREGNO
        mstrSQL = mstrSQL & "   AND KUBN   = " & mudtKey.intKUBN
        mstrSQL = mstrSQL & "   AND KYAKU  = " & mudtKey.lngKYAKU
        mstrSQL = mstrSQL & "   AND DDATE  = " & mudtKey.intDDATE
        mstrSQL = mstrSQL & "   AND DENP   = " & mudtKey.intDENP

        '条件を満たすデータはすべて削除
        If FncSQL_Write_Exec() = True Then
        Else
            RtnValue = False
        End If

        Return RtnValue

    End Function

    '売上一括入力にて売上データの挿入のＳＱＬ作成（４月１６日）

    Public Sub subMakeSQL_Insert_T(ByVal intLine As Integer, Optional ByVal intGYO As Integer = 0)

        ' Builds in mstrSQL the INSERT for mudtT(intLine) under the current mudtKey, stamped with
        ' mintSysDate, mintSysTime, mintTNMTNO and mstrPGMID as they are already set; this method
        ' does not refresh them. For qualifying credit lines it also calls mobjKMF, whose result
        ' can empty mstrSQL.
        Dim RtnStatus As Boolean
        With mudtT(intLine)
            ' Uses the same sign choice as the read, so mintSign here equals the sign each amount
            ' was multiplied by when the row was loaded.
            If .intDKUBN <= 10 Then
                Call subSign_Check()
            Else
                mintSign = 1
            End If
        End With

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
        mstrSQL = mstrSQL & "   " & mintKaisya
        mstrSQL = mstrSQL & " , " & mudtKey.intS_DATE
        mstrSQL = mstrSQL & " , " & mudtKey.intTENPO
        mstrSQL = mstrSQL & " , " & mudtKey.intREGNO
        mstrSQL = mstrSQL & " , " & mudtKey.intKUBN
        mstrSQL = mstrSQL & " , " & mudtKey.lngKYAKU
        mstrSQL = mstrSQL & " , " & mudtKey.lngCCD
        mstrSQL = mstrSQL & " , " & mudtKey.intDDATE
        mstrSQL = mstrSQL & " , " & mudtKey.intDENP
        ' GYO is written from intGYO when it is given, otherwise from intLine, not from
        ' mudtT(intLine).intGYO, so rows are renumbered by their array position. TANTO is likewise
        ' written from mlngTANTO rather than from the row.
        If intGYO = 0 Then
            intGYO = intLine
        End If
        mstrSQL = mstrSQL & " , " & intGYO
        mstrSQL = mstrSQL & " , " & mlngTANTO
        mstrSQL = mstrSQL & " , " & mudtT(intLine).intKYKSO
        mstrSQL = mstrSQL & " , " & mudtT(intLine).intUTIME
        mstrSQL = mstrSQL & " , " & mudtT(intLine).intDKUBN
        mstrSQL = mstrSQL & " , " & mudtT(intLine).DecDATA1 * mintSign
        mstrSQL = mstrSQL & " , " & mudtT(intLine).DecDATA2 * mintSign

        If mudtT(intLine).intDKUBN = 0 Then
            mstrSQL = mstrSQL & " , " & mudtT(intLine).DecDATA3 * mintSign
            mstrSQL = mstrSQL & " , " & mudtT(intLine).DecDATA4 * mintSign
            mstrSQL = mstrSQL & " , " & mudtT(intLine).DecDATA5 * mintSign
            mstrSQL = mstrSQL & " , " & mudtT(intLine).DecDATA6 * mintSign
            mstrSQL = mstrSQL & " , " & mudtT(intLine).DecDATA7 * mintSign
            mstrSQL = mstrSQL & " , " & mudtT(intLine).DecDATA8 * mintSign
            mstrSQL = mstrSQL & " , " & mudtT(intLine).DecDATA9 * mintSign
            mstrSQL = mstrSQL & " , " & mudtT(intLine).DecDATA10 * mintSign
            mstrSQL = mstrSQL & " , " & mudtT(intLine).DecDATA11 * mintSign
            mstrSQL = mstrSQL & " , " & mudtT(intLine).DecDATA12
            mstrSQL = mstrSQL & " , " & mudtT(intLine).DecDATA13
        Else
            mstrSQL = mstrSQL & " , " & mudtT(intLine).DecDATA3
            mstrSQL = mstrSQL & " , " & mudtT(intLine).DecDATA4
            mstrSQL = mstrSQL & " , " & mudtT(intLine).DecDATA5 * mintSign
            mstrSQL = mstrSQL & " , " & mudtT(intLine).DecDATA6
            mstrSQL = mstrSQL & " , " & mudtT(intLine).DecDATA7
            mstrSQL = mstrSQL & " , " & mudtT(intLine).DecDATA8
            mstrSQL = mstrSQL & " , " & mudtT(intLine).DecDATA9
            mstrSQL = mstrSQL & " , " & mudtT(intLine).DecDATA10
            mstrSQL = mstrSQL & " , " & mudtT(intLine).DecDATA11
            mstrSQL = mstrSQL & " , " & mudtT(intLine).DecDATA12
            mstrSQL = mstrSQL & " , " & mudtT(intLine).DecDATA13
        End If
        ' Single quotes in the memos are doubled so that each text stays a single SQL literal; for
        ' example O'K is written as 'O''K'.
        mstrSQL = mstrSQL & " , '" & Replace(mudtT(intLine).strMEMO1, "'", "''") & "'"
        mstrSQL = mstrSQL & " , '" & Replace(mudtT(intLine).strMEMO2, "'", "''") & "'"
        ' SETDATE and KOSDATE take the system date, while HENDATE starts at 0. Update_DENPR is the
        ' method here that later stamps HENDATE.
        mstrSQL = mstrSQL & " , " & mintSysDate
        mstrSQL = mstrSQL & " , 0 "

        ' Rows with KUBN 91 to 94 are written with DELDATE already set to the system date, so
        ' FncURTZT_Data_Get, which reads only DELDATE = 0, never returns them. A row with KUBN 90
        ' or 95 gets 0.
        If mudtKey.intKUBN >= 91 And mudtKey.intKUBN <= 94 Then
            mstrSQL = mstrSQL & " , " & mintSysDate
        Else
            mstrSQL = mstrSQL & " , 0 "
        End If

        mstrSQL = mstrSQL & " , " & mintSysDate
        mstrSQL = mstrSQL & " , " & mintSysTime
        mstrSQL = mstrSQL & " , " & mintTNMTNO
        mstrSQL = mstrSQL & " , '" & Replace(mstrPGMID, "'", "''") & "'"
        mstrSQL = mstrSQL & "     ) "

        '掛売伝票作成
        '掛売伝票取消（４月１５日）
        If mudtKey.intKUBN = 1 Or mudtKey.intKUBN = 2 Or mudtKey.intKUBN = 28 Then
            If mudtKey.lngKYAKU > 0 Then
                If mudtT(intLine).intDKUBN = 0 Or mudtT(intLine).intDKUBN = 28 Then

                    Dim intKANJO_KMKCD As Integer
                    Dim intSIGN As Integer
                    intKANJO_KMKCD = 0
                    intSIGN = 1

                    ''掛売取消データの生成
                    If mudtT(intLine).intDKUBN = 28 Then
                        ' For DKUBN 28 the last argument comes from DecDATA6, narrowed implicitly
                        ' to Integer under Option Strict Off. For DKUBN 0 the value 0 is passed.
                        intKANJO_KMKCD = mudtT(intLine).DecDATA6
                        ' When mblnKmfUpdate禁止 is set on a DKUBN 28 line, the time argument is
                        ' negated, so 103000 is passed as -103000. A DKUBN 0 line always passes it
                        ' positive.
                        If mblnKmfUpdate禁止 Then
                            intSIGN = -1
                        End If
                    End If

                    ' The account object is given this class's current transaction before its
                    ' call.
                    mobjKMF.mtrnOracle = mtrnOracle

                    ' The two calls differ only in DecDATA8, which is passed after DecDATA5 when
                    ' mblnLidea is set.
                    If mblnLidea Then
                        RtnStatus = mobjKMF.Fnc取引日付_Syori(mudtT(intLine).intDKUBN, _
                                                mudtKey.intS_DATE, _
                                                mudtT(intLine).intUTIME, _
                                                mintKaisya, _
                                                mudtKey.lngKYAKU, _
                                                mudtKey.lngCCD, _
                                                mudtT(intLine).DecDATA5, _
                                                mudtT(intLine).DecDATA8, _
                                                mintSysDate, _
                                                (mintSysTime * intSIGN), _
                                                intKANJO_KMKCD)
                    Else
                        RtnStatus = mobjKMF.Fnc取引日付_Syori(mudtT(intLine).intDKUBN, _
                                                mudtKey.intS_DATE, _
                                                mudtT(intLine).intUTIME, _
                                                mintKaisya, _
                                                mudtKey.lngKYAKU, _
                                                mudtKey.lngCCD, _
                                                mudtT(intLine).DecDATA5, _
                                                mintSysDate, _
                                                (mintSysTime * intSIGN), _
                                                intKANJO_KMKCD)
                    End If
                    ' A failed account update leaves no statement to run, so the caller's write
                    ' fails and rolls the slip back with it.
                    If RtnStatus = False Then
                        mstrSQL = ""
                    End If

                End If
            End If

        End If

    End Sub

    '売上伝票の印字フラッグをゼロに更新
    Public Function Update_DENPR(ByVal intS_DATE_From As Integer, ByVal intS_DATE_To As Integer) As Boolean

        Dim RtnValue As Boolean
        RtnValue = True
        ' Refreshes the shared mintSysDate and mintSysTime from the database clock. The insert
        ' builder reads these same fields.
        mobjcommDB.pfcGetSysdate()
        mintSysDate = mobjcommDB.mintSYSDATE
        mintSysTime = mobjcommDB.mintSYSDATE_Time

        mstrSQL = ""
        mstrSQL = mstrSQL & " UPDATE URTZT SET "
        mstrSQL = mstrSQL & "  HENDATE = " & mintSysDate
        mstrSQL = mstrSQL & " ,KOSDATE = " & mintSysDate
        mstrSQL = mstrSQL & " ,KOSTIME = " & mintSysTime
        mstrSQL = mstrSQL & " ,PGMID   = '" & Replace(mstrPGMID, "'", "''") & "'"
        mstrSQL = mstrSQL & " ,DATA13  = 0"
        mstrSQL = mstrSQL & " WHERE "
        mstrSQL = mstrSQL & "       KAISYA = " & mintKaisya
        ' BETWEEN includes both bounds, so passing the same value for both limits the update to
        ' that one S_DATE.
        mstrSQL = mstrSQL & "   AND S_DATE BETWEEN " & intS_DATE_From.ToString & " AND " & intS_DATE_To.ToString
        mstrSQL = mstrSQL & "   AND TENPO = " & mudtKey.intTENPO.ToString
        mstrSQL = mstrSQL & "   AND DKUBN = 0 "
        ' Only undeleted DKUBN 0 rows with DATA13 equal to 1 are reset, and only those whose
        ' TNMTNO matches this terminal's number from the XML setting. Rows already at 0 are left
        ' as they are.
        mstrSQL = mstrSQL & "   AND DATA13  = 1 "
        mstrSQL = mstrSQL & "   AND DELDATE = 0 "
        mstrSQL = mstrSQL & "   AND TNMTNO = " & CInt(mobjcommDB.Xml初期設定.Xml端末)
        ' The transaction is opened here and kept in mtrnOracle. It is committed and the log line
        ' written only when the write succeeds.
        mtrnOracle = mcnnMate.BeginTransaction

        If FncSQL_Write_Exec() = True Then

            mtrnOracle.Commit()
            mobjcommDB.psbログ出力("clsURTZ ,売上伝票印刷  ,印字フラグをゼロに更新しました。")

        Else

            RtnValue = False

        End If

        ' Assigning to the function name sets the value it returns, the same as a Return.
        Update_DENPR = RtnValue

    End Function

End Class
