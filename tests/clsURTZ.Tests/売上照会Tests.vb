Imports Xunit

''' <summary>
''' 仕事 3・6・7・8・9・12・13・16・17: 照会、存在確認、原価変更、委託売上、送信フラグ、範囲検索、顧客変更、印字フラグ、任意列。
''' </summary>
Public Class 売上照会Tests

    ''' <summary>
    ''' This is the column list for URTZM rows inserted directly; the value lists below follow this
    ''' order, so the seventh value is ITAK and the eighth is SIIRE.
    ''' </summary>
    Private Const C_明細列 As String = "INSERT INTO URTZM (KAISYA, TENPO, S_DATE, KUBN, MKUBN, DELDATE, ITAK, SIIRE, JAN, SENDFLAG) VALUES "

    <Fact>
    Public Sub 照会_返品は負で書かれ合計と明細を正で読む()
        sub初期化()
        Dim obj = fnc売上(2)
        sub伝票(obj, 300, fnc明細(4901, 3))
        obj.mudtM(1).decNEBK = 20
        ' DATA13 is set to show that, unlike the amounts, this print flag is stored and read
        ' without a sign change.
        obj.mudtT(1).DecDATA13 = 1
        Assert.True(obj.FncURTZ_Insert_Syori())
        ' On a return slip, quantity 3 and amount 300 are expected to be stored as -3 and -300,
        ' while the discount NEBK 20 is stored unchanged.
        Assert.Equal(-3D, fnc数("SELECT KOSU FROM URTZM"))
        Assert.Equal(20D, fnc数("SELECT NEBK FROM URTZM"))
        Assert.Equal(-300D, fnc数("SELECT DATA1 FROM URTZT"))

        ' A new object with the same key reads the slip back, and the test expects positive
        ' values: DATA1 300, KOSU 3 and DKEI 60 × 3 = 180.
        obj = fnc売上(2)
        Assert.True(obj.FncURTZ_DATA_Get())
        Assert.Equal(1, obj.mintT_Raed_Max)
        Assert.Equal(300D, obj.mudtT(1).DecDATA1)
        ' 印字フラグは符号なしで書かれ、そのまま読む。
        Assert.Equal(1D, obj.mudtT(1).DecDATA13)
        Assert.Equal(1, obj.mintM_Raed_Max)
        Assert.Equal(3D, obj.mudtM(1).decKOSU)
        Assert.Equal(180D, obj.mudtM(1).decDKEI)
        Assert.Equal(20D, obj.mudtM(1).decNEBK)
    End Sub

    <Fact>
    Public Sub 存在確認_伝票と行と合計行_0のキー項目は条件にならない()
        sub初期化()
        Dim obj = fnc売上(1, 500)
        sub伝票(obj, 100, fnc明細(4901, 1))
        Assert.True(obj.FncURTZ_Insert_Syori())

        obj.mintGyo = 1
        Assert.Equal(1, obj.FncURTZ_Check(True))
        Assert.Equal(1, obj.FncURTZ_Check(False))
        Assert.Equal(1, obj.FncURTZT_Dkubn_Check(0))
        Assert.Equal(0, obj.FncURTZT_Dkubn_Check(5))
        obj.mintGyo = 2
        Assert.Equal(0, obj.FncURTZ_Check(True))

        obj.mintGyo = 1
        ' With DENP set to 0, the test expects both checks still to find the stored slip,
        ' including the DKUBN 5 check that returned 0 before.
        obj.mudtKey.intDENP = 0
        Assert.Equal(1, obj.FncURTZ_Check(True))
        Assert.Equal(1, obj.FncURTZT_Dkubn_Check(5))
        ' Customer 999 differs from the stored 500, so FncURTZ_Check(False) finds nothing, while
        ' the test expects FncURTZ_CheckPos(False) still to find the row.
        obj.mudtKey.lngKYAKU = 999
        Assert.Equal(0, obj.FncURTZ_Check(False))
        Assert.Equal(1, obj.FncURTZ_CheckPos(False))
    End Sub

    <Fact>
    Public Sub 原価変更_その商品の売上明細だけ原価を書き換える()
        sub初期化("INSERT INTO URTZM (KAISYA, JAN, KOSU, DKIN, DKEI) VALUES (1, 4901, 3, 60, 180)", _
                 "INSERT INTO URTZM (KAISYA, JAN, KOSU, DKIN, DKEI) VALUES (1, 4902, 3, 60, 180)")
        Dim obj = fnc売上()
        obj.mlngJAN = 4901
        ' The new unit costs 70 and 77 times KOSU 3 give DKEI 210 and DKEIS 231 on the 4901 row;
        ' the 4902 row keeps 180.
        Assert.True(obj.Fnc売上_原価変更処理(20261215, 120000, 70, 77))
        Assert.Equal(210D, fnc数("SELECT DKEI FROM URTZM WHERE JAN = 4901"))
        Assert.Equal(231D, fnc数("SELECT DKEIS FROM URTZM WHERE JAN = 4901"))
        Assert.Equal(180D, fnc数("SELECT DKEI FROM URTZM WHERE JAN = 4902"))
    End Sub

    <Fact>
    Public Sub 委託売上仕入_期間内の委託売上を仕入先や商品の行が無くても返す()
        ' The setup gives terminal 3 of store 10 a period of 20261130 to 20261210 for suppliers 77
        ' and 78. The test expects only the first two URTZM rows back: it leaves out the row dated
        ' 20261130 and the row with ITAK 0.
        sub初期化("INSERT INTO KAURKAN (KAISYA, TENPO, TNMTNO, CD, TTENPO, SDATE, EDATE) VALUES (1, 10, 3, 77, 10, 20261130, 20261210)", _
                 "INSERT INTO KAURKAN (KAISYA, TENPO, TNMTNO, CD, TTENPO, SDATE, EDATE) VALUES (1, 10, 3, 78, 10, 20261130, 20261210)", _
                 "INSERT INTO SIIRE (KAISYA, CD, SOUGAKU, CYOUAI, TAXKUBN) VALUES (1, 77, 5, 6, 1)", _
                 "INSERT INTO SYOHN (KAISYA, TENPO, CD, HINBAN) VALUES (1, 10, 4901, 'H1')", _
                 C_明細列 & "(1, 10, 20261201, 1, 0, 0, 1, 77, 4901, 0)", _
                 C_明細列 & "(1, 10, 20261210, 2, 1, 0, 1, 78, 4999, 0)", _
                 C_明細列 & "(1, 10, 20261130, 1, 0, 0, 1, 77, 4901, 0)", _
                 C_明細列 & "(1, 10, 20261201, 1, 0, 0, 0, 77, 4901, 0)")
        Dim obj = fnc売上()
        Dim dtb As New DataTable
        Assert.True(obj.Fnc委託売上仕入_URTZM_Get(dtb, 10, 3))
        Assert.Equal(2, dtb.Rows.Count)
        ' JAN 4999 has supplier 78, which has no SIIRE row, and no SYOHN row; the row is still
        ' expected, with SOUGAKU 0 and HINBAN a single space.
        Dim rowFound() As DataRow = dtb.Select("JAN = 4999")
        Assert.Equal(0D, CDec(rowFound(0)("SOUGAKU")))
        Assert.Equal(" ", rowFound(0)("HINBAN"))
        Assert.Equal("H1", dtb.Select("JAN = 4901")(0)("HINBAN"))
    End Sub

    <Fact>
    Public Sub 送信フラグ_対象の行を移し数を返す()
        ' JAN 1 to 5 only label the rows. Rows 3 (KUBN 90), 4 (MKUBN 2) and 5 (DELDATE 5) are
        ' expected to stay unflagged, so the flagged JANs sum to 1 + 2 = 3.
        sub初期化(C_明細列 & "(1, 10, 20261201, 1, 0, 0, 0, 0, 1, 0)", _
                 C_明細列 & "(1, 10, 20261201, 1, 1, 0, 0, 0, 2, 0)", _
                 C_明細列 & "(1, 10, 20261201, 90, 0, 0, 0, 0, 3, 0)", _
                 C_明細列 & "(1, 10, 20261201, 1, 2, 0, 0, 0, 4, 0)", _
                 C_明細列 & "(1, 10, 20261201, 1, 0, 5, 0, 0, 5, 0)")
        Dim obj = fnc売上()
        Assert.Equal(2, obj.FncSend_Flag_Set(0, 1, False))
        Assert.Equal(3D, fnc数("SELECT SUM(JAN) FROM URTZM WHERE SENDFLAG = 1"))
    End Sub

    <Fact>
    Public Sub 範囲検索_件数と最初の伝票()
        sub初期化()
        Dim obj = fnc売上(1, 500)
        sub伝票(obj, 100, fnc明細(4901, 1))
        Assert.True(obj.FncURTZ_Insert_Syori())

        obj = fnc売上()
        With obj
            .intInS_Date_F = C_日付 : .intInS_Date_T = C_日付
            .intInTENPO_F = 1 : .intInTENPO_T = 99
            .intInREGNO_F = 0 : .intInREGNO_T = 9
            .lngInKYAKU_F = 0 : .lngInKYAKU_T = 999
            .intInDENP_F = 1 : .intInDENP_T = 999
            .lngInTANTO_F = 0 : .lngInTANTO_T = 99
            ' The key is cleared so that the test can see Fnc売上_Data_GET_1 fill it from the found
            ' slip, with DENP 100, customer 500 and TANTO 7.
            .mudtKey = New Global.clsURTZ.ClsURTZ.Data_Key
        End With
        Assert.Equal(1, obj.Fnc売上_Data_Chk())
        Assert.True(obj.Fnc売上_Data_GET_1())
        Assert.Equal(100, obj.mudtKey.intDENP)
        Assert.Equal(500L, obj.mudtKey.lngKYAKU)
        Assert.Equal(7L, obj.mlngTANTO)

        ' An upper DENP bound of 99 excludes slip 100, so the count is 0 and the read fails.
        obj.intInDENP_T = 99
        Assert.Equal(0, obj.Fnc売上_Data_Chk())
        Assert.False(obj.Fnc売上_Data_GET_1())
    End Sub

    <Fact>
    Public Sub 顧客変更_明細と合計の顧客を変える()
        sub初期化()
        Dim obj = fnc売上(1, 500)
        sub伝票(obj, 100, fnc明細(4901, 1))
        Assert.True(obj.FncURTZ_Insert_Syori())

        obj = fnc売上(1, 500)
        ' Customer 500 becomes 600 on the line and on the total, and 61 goes into CCD on the total
        ' row.
        Assert.True(obj.Fnc売上顧客変更_実行(600, 61))
        Assert.Equal(600D, fnc数("SELECT KYAKU FROM URTZM"))
        Assert.Equal(61D, fnc数("SELECT CCD FROM URTZT WHERE KYAKU = 600"))
    End Sub

    <Fact>
    Public Sub 印字フラグ_この端末の行だけ戻す()
        Const C_合計列 As String = "INSERT INTO URTZT (KAISYA, S_DATE, TENPO, DKUBN, DATA13, DELDATE, TNMTNO) VALUES "
        ' There are two total rows with DATA13 1, one each for terminals 1 and 2; the object uses
        ' terminal 1, so only the terminal 2 row is expected to keep the flag, giving a sum of 2.
        sub初期化(C_合計列 & "(1, 20261201, 10, 0, 1, 0, 1)", C_合計列 & "(1, 20261201, 10, 0, 1, 0, 2)")
        Dim obj = fnc売上()
        Assert.True(obj.Update_DENPR(20261201, 20261201))
        Assert.Equal(2D, fnc数("SELECT SUM(TNMTNO) FROM URTZT WHERE DATA13 = 1"))
    End Sub

    <Fact>
    Public Sub 任意列_あれば書いて読み無ければ触れない()
        sub初期化()
        Dim obj = fnc売上()
        obj.mbln売変フラグ = True
        sub伝票(obj, 100, fnc明細(4901, 1))
        obj.mudtM(1).intSENDFLAG = 2
        obj.mudtM(1).intPACKFLAG = 3
        obj.mudtM(1).intPromote = 4
        obj.mudtM(1).intBAIHENFLAG = 5
        Assert.True(obj.FncURTZ_Insert_Syori())
        ' IsLideaTable is expected to be True while URTZM has the optional columns; PROMOTE is
        ' also expected to be copied into URPRM.
        Assert.True(obj.IsLideaTable)
        Assert.Equal(4D, fnc数("SELECT PROMOTE FROM URPRM"))
        Assert.True(obj.FncURTZ_DATA_Get())
        With obj.mudtM(1)
            Assert.Equal({2, 3, 4, 5}, {.intSENDFLAG, .intPACKFLAG, .intPromote, .intBAIHENFLAG})
        End With

        ' The table is emptied first and the columns are then dropped; the Finally block adds them
        ' back with the same types so that later tests see the full table.
        sub初期化("ALTER TABLE URTZM DROP COLUMN SENDFLAG, DROP COLUMN PACKFLAG, DROP COLUMN PROMOTE")
        Try
            obj = fnc売上()
            sub伝票(obj, 100, fnc明細(4901, 1))
            Assert.True(obj.FncURTZ_Insert_Syori())
            Assert.False(obj.IsLideaTable)
            Assert.True(obj.FncURTZ_DATA_Get())
            ' Without the columns, the insert and the read are still expected to succeed, and the
            ' one line is read back.
            Assert.Equal(1, obj.mintM_Raed_Max)
        Finally
            sub実行("ALTER TABLE URTZM ADD SENDFLAG NUMBER(13), ADD PACKFLAG NUMBER(13), ADD PROMOTE NUMBER(13)")
        End Try
    End Sub

    <Fact>
    Public Sub 共有トランザクション_保留中はそれを持つコマンドだけ動く()
        sub初期化()
        Dim obj = fnc売上()
        Assert.Equal(0, obj.FncURTZ_Check(False))
        Dim trn = obj.mcnnMate.BeginTransaction()
        ' While a transaction is pending on mcnnMate, ADO.NET rejects commands that do not carry
        ' it, so the check returns -1 until the transaction is given to CmdMateTransaction.
        Assert.Equal(-1, obj.FncURTZ_Check(False))
        obj.CmdMateTransaction = trn
        Assert.Equal(0, obj.FncURTZ_Check(False))
        trn.Commit()
        Assert.Equal(0, obj.FncURTZ_Check(False))
    End Sub

End Class
