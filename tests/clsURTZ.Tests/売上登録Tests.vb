Imports Xunit

''' <summary>
''' 仕事 1・2・4・5: 売上伝票の登録・呼び出し側のトランザクション内の登録・更新・削除と、その下の決まり。
''' </summary>
Public Class 売上登録Tests

    <Fact>
    Public Sub 登録_明細と合計と履歴と新商品を書く()
        sub初期化(C_在庫更新)
        Dim obj = fnc売上()
        ' The second line has JAN flag 2, which the test expects to register 4902 as a new
        ' product: its name goes to SYOHN, URIDATE is set to the sale date and a SYOHNSEND row
        ' gets FILENO 1.
        sub伝票(obj, 500, fnc明細(4901, 3), fnc明細(4902, 2, 2))

        Assert.True(obj.FncURTZ_Insert_Syori())

        Assert.Equal(2D, fnc数("SELECT COUNT(*) FROM URTZM WHERE DENP = 100 AND GYO IN (1, 2) AND DELDATE = 0"))
        Assert.Equal(500D, fnc数("SELECT DATA1 FROM URTZT WHERE DENP = 100 AND GYO = 1"))
        ' The history holds one URPRM row for each line (two) and one URPRT row for the single
        ' total, all with PR_MODE 1.
        Assert.Equal(2D, fnc数("SELECT COUNT(*) FROM URPRM WHERE PR_MODE = 1"))
        Assert.Equal(1D, fnc数("SELECT COUNT(*) FROM URPRT WHERE PR_MODE = 1"))
        Assert.Equal("商品4902", fnc値("SELECT NM FROM SYOHN WHERE TENPO = 10 AND CD = 4902"))
        Assert.Equal(C_日付, fnc数("SELECT URIDATE FROM SYOHN WHERE CD = 4902"))
        Assert.Equal(1D, fnc数("SELECT FILENO FROM SYOHNSEND WHERE TENPO = 10 AND CD = 4902"))
        ' With stock updating on through C_在庫更新, selling 3 with no prior stock row leaves ZKOSU at
        ' -3.
        Assert.Equal(-3D, fnc数("SELECT ZKOSU FROM ZAIKOM WHERE TENPO = 10 AND CD = 4901"))
    End Sub

    <Fact>
    Public Sub 呼び出し側のトランザクション_行番号は1から()
        sub初期化()
        Dim obj = fnc売上()
        ' sub初期設定 is called because the test drives the NoCommit entry point directly instead of
        ' FncURTZ_Insert_Syori.
        obj.sub初期設定()
        sub伝票(obj, 100, fnc明細(4901, 1), fnc明細(4902, 1))
        obj.mtrnOracle = obj.mcnnMate.BeginTransaction()

        Assert.True(obj.FncURTZ_Insert_Syori_Main_NoCommit())
        ' After the rollback no URTZM row remains, which shows that the writes went through the
        ' caller's transaction.
        obj.mtrnOracle.Rollback()
        Assert.Equal(0D, fnc数("SELECT COUNT(*) FROM URTZM"))

        obj.mtrnOracle = obj.mcnnMate.BeginTransaction()
        Assert.True(obj.FncURTZ_Insert_Syori_Main_NoCommit())
        obj.mtrnOracle.Commit()
        ' On the second run the lines are numbered 1 and 2 again, so GYO sums to 3.
        Assert.Equal(3D, fnc数("SELECT SUM(GYO) FROM URTZM"))
    End Sub

    <Fact>
    Public Sub 更新_変更行と削除行と追加行と在庫の差分()
        sub初期化(C_在庫更新)
        Dim obj = fnc売上()
        sub伝票(obj, 500, fnc明細(4901, 3), fnc明細(4902, 2))
        Assert.True(obj.FncURTZ_Insert_Syori())

        obj = fnc売上()
        Assert.True(obj.FncURTZ_DATA_Get())
        sub元の値(obj)
        obj.mudtM(1).decKOSU = 5
        obj.mudtM(2).intchkDelete = 1
        ReDim Preserve obj.mudtM(3)
        obj.mudtM(3) = fnc明細(4903, 1)
        obj.mintM_udt_Max = 3
        obj.mudtT(1).DecDATA1 = 600

        Assert.True(obj.FncURTZ_Update_Syori())

        Assert.Equal(5D, fnc数("SELECT KOSU FROM URTZM WHERE GYO = 1"))
        Assert.NotEqual(0, fnc数("SELECT DELDATE FROM URTZM WHERE GYO = 2"))
        Assert.Equal(4903D, fnc数("SELECT JAN FROM URTZM WHERE GYO = 3"))
        ' Stock moves by the difference: 4901 goes from -3 to -5, and 4902 goes back from -2 to 0
        ' because its line is deleted.
        Assert.Equal(-5D, fnc数("SELECT ZKOSU FROM ZAIKOM WHERE CD = 4901"))
        Assert.Equal(0D, fnc数("SELECT ZKOSU FROM ZAIKOM WHERE CD = 4902"))
        Assert.Equal(600D, fnc数("SELECT DATA1 FROM URTZT WHERE DELDATE = 0"))
    End Sub

    <Fact>
    Public Sub 削除_明細を論理削除し合計を消し在庫を戻す()
        sub初期化(C_在庫更新)
        Dim obj = fnc売上()
        sub伝票(obj, 300, fnc明細(4901, 3))
        Assert.True(obj.FncURTZ_Insert_Syori())

        obj = fnc売上()
        Assert.True(obj.FncURTZ_DATA_Get())
        sub元の値(obj)

        ' Delete is expected to set DELDATE on the line, remove the URTZT row, write history with
        ' PR_MODE 3 and restore the stock to 0.
        Assert.True(obj.FncURTZ_Delete_Syori())

        Assert.NotEqual(0, fnc数("SELECT DELDATE FROM URTZM WHERE GYO = 1"))
        Assert.Equal(0D, fnc数("SELECT COUNT(*) FROM URTZT"))
        Assert.Equal(1D, fnc数("SELECT COUNT(*) FROM URPRM WHERE PR_MODE = 3 AND PR_TYPE = 3"))
        Assert.Equal(1D, fnc数("SELECT COUNT(*) FROM URPRT WHERE PR_MODE = 3"))
        Assert.Equal(0D, fnc数("SELECT ZKOSU FROM ZAIKOM WHERE CD = 4901"))
    End Sub

End Class

''' <summary>
''' 登録・更新・削除の下にある決まり。
''' </summary>
Public Class 売上登録の決まりTests

    <Fact>
    Public Sub 履歴_履歴実行が切なら書かない()
        sub初期化()
        Dim obj = fnc売上()
        obj.mobjcommDB.Xml初期設定.Xml履歴実行 = False
        sub伝票(obj, 100, fnc明細(4901, 1))
        Assert.True(obj.FncURTZ_Insert_Syori())
        Assert.Equal(1D, fnc数("SELECT COUNT(*) FROM URTZM"))
        Assert.Equal(0D, fnc数("SELECT COUNT(*) FROM URPRM") + fnc数("SELECT COUNT(*) FROM URPRT"))
    End Sub

    <Fact>
    Public Sub 商品マスター_変更行は立てた列だけ書き送信ファイルに積む()
        ' An existing product row is used with JAN flag 1; the test expects NM and DKIN to be
        ' overwritten, TANTO and URIDATE to be left as they were, and a SYOHNSEND row to be added.
        sub初期化("INSERT INTO SYOHN (KAISYA, TENPO, CD, NM, TANTO, URIDATE) VALUES (1, 10, 4901, '旧', 99, 20261231)")
        Dim obj = fnc売上()
        sub伝票(obj, 100, fnc明細(4901, 1, 1))
        Assert.True(obj.FncURTZ_Insert_Syori())
        Assert.Equal("商品4901", fnc値("SELECT NM FROM SYOHN WHERE CD = 4901"))
        Assert.Equal(60D, fnc数("SELECT DKIN FROM SYOHN WHERE CD = 4901"))
        Assert.Equal(99D, fnc数("SELECT TANTO FROM SYOHN WHERE CD = 4901"))
        Assert.Equal(20261231D, fnc数("SELECT URIDATE FROM SYOHN WHERE CD = 4901"))
        Assert.Equal(1D, fnc数("SELECT COUNT(*) FROM SYOHNSEND WHERE CD = 4901"))
    End Sub

    <Fact>
    Public Sub 在庫_棚卸日以前と今日より後とMKUBN1は動かさない()
        ' Store 20's TANA_DATE equals the sale date. The three slips are an MKUBN 1 line, a store
        ' 20 sale on that date and a sale two days after today; all three are written, and none
        ' touches ZAIKOM.
        sub初期化(C_在庫更新, "INSERT INTO TENPO (KAISYA, CD, TANA_DATE) VALUES (1, 20, " & C_日付 & ")")
        Dim obj = fnc売上()
        sub伝票(obj, 100, fnc明細(4901, 1))
        obj.mudtM(1).intMKUBN = 1
        Assert.True(obj.FncURTZ_Insert_Syori())

        obj = fnc売上()
        obj.mudtKey.intTENPO = 20
        sub伝票(obj, 100, fnc明細(4902, 1))
        Assert.True(obj.FncURTZ_Insert_Syori())

        obj = fnc売上()
        obj.mudtKey.intS_DATE = CInt(Format(Now.AddDays(2), "yyyyMMdd"))
        sub伝票(obj, 100, fnc明細(4903, 1))
        Assert.True(obj.FncURTZ_Insert_Syori())

        Assert.Equal(3D, fnc数("SELECT COUNT(*) FROM URTZM"))
        Assert.Equal(0D, fnc数("SELECT COUNT(*) FROM ZAIKOM"))
    End Sub

    <Fact>
    Public Sub 共通マスター_店舗0に登録し店舗の在庫行も持つ()
        ' SNAME 999/40 together with XmlMATE 2 is expected to put the new product into store 0 and
        ' to keep stock rows for both store 0 and store 10, each at -3 and carrying PGMID TEST.
        sub初期化("INSERT INTO SNAME (KAISYA, MAIN, SUB, VALUE1, VALUE2) VALUES (1, 999, 40, 1, 1)")
        Dim obj = fnc売上()
        obj.mobjcommDB.Xml初期設定.XmlMATE = 2
        sub伝票(obj, 300, fnc明細(4901, 3, 2))
        Assert.True(obj.FncURTZ_Insert_Syori())
        Assert.Equal(1D, fnc数("SELECT COUNT(*) FROM SYOHN WHERE TENPO = 0 AND CD = 4901"))
        Assert.Equal(-3D, fnc数("SELECT ZKOSU FROM ZAIKOM WHERE TENPO = 0"))
        Assert.Equal(-3D, fnc数("SELECT ZKOSU FROM ZAIKOM WHERE TENPO = 10"))
        Assert.Equal("TEST", fnc値("SELECT PGMID FROM ZAIKOM WHERE TENPO = 10"))
    End Sub

    <Fact>
    Public Sub バラ_明細の行番号で書き共通マスターから商品を写す()
        sub初期化(C_在庫更新, "INSERT INTO SYOHN (KAISYA, TENPO, CD, NM) VALUES (1, 0, 4950, 'バラ')")
        Dim obj = fnc売上()
        sub伝票(obj, 300, fnc明細(4901, 1), fnc明細(4902, 1))
        ReDim obj.mudtMB(1)
        obj.mudtMB(1) = fnc明細(4950, 2, 2)
        obj.mudtMB(1).intLine = 2
        obj.mintMB_udt_Max = 1
        Assert.True(obj.FncURTZ_Insert_Syori())
        Assert.Equal(2D, fnc数("SELECT GYO FROM URTZM WHERE MKUBN = 2 AND JAN = 4950"))
        Assert.Equal("バラ", fnc値("SELECT NM FROM SYOHN WHERE TENPO = 10 AND CD = 4950"))
        Assert.Equal(1D, fnc数("SELECT COUNT(*) FROM SYOHNSEND WHERE TENPO = 10 AND CD = 4950"))
        Assert.Equal(-2D, fnc数("SELECT ZKOSU FROM ZAIKOM WHERE CD = 4950"))
    End Sub

    <Fact>
    Public Sub 返品_掛取消の合計行があっても明細は伝票の符号で読みバラの在庫をそのまま戻す()
        sub初期化(C_在庫更新, "INSERT INTO KMF (KAISYA, CD, URIKAKE) VALUES (1, 700, 0)")
        Dim subバラ = Sub(o As clsURTZ.ClsURTZ)
                         ReDim o.mudtMB(1)
                         o.mudtMB(1) = fnc明細(29, 2)
                         o.mudtMB(1).intLine = 1
                         o.mudtMB(1).intBGYO = 1
                         o.mintMB_udt_Max = 1
                     End Sub
        Dim obj = fnc売上(2, 700)
        sub伝票(obj, 300, fnc明細(4500000000017, 3))
        ' A second total row with DKUBN 28 is added to the return slip, and mintT_udt_Max is
        ' raised to 2 to include it.
        ReDim Preserve obj.mudtT(2)
        obj.mudtT(2).intDKUBN = 28
        obj.mudtT(2).DecDATA1 = 300
        obj.mintT_udt_Max = 2
        subバラ(obj)
        Assert.True(obj.FncURTZ_Insert_Syori())
        Assert.Equal(2D, fnc数("SELECT ZKOSU FROM ZAIKOM WHERE CD = 29"))

        obj = fnc売上(2, 700)
        Assert.True(obj.FncURTZ_DATA_Get())
        Assert.Equal(3D, obj.mudtM(1).decKOSU)
        sub元の値(obj)
        subバラ(obj)
        Assert.True(obj.FncURTZ_Update_Syori())
        Assert.Equal(-3D, fnc数("SELECT KOSU FROM URTZM WHERE GYO = 1 AND MKUBN = 0"))
        Assert.Equal(2D, fnc数("SELECT ZKOSU FROM ZAIKOM WHERE CD = 29"))

        ' 履歴を書かない削除では、最後の合計行が符号を 1 に戻さない。
        obj = fnc売上(2, 700)
        ' With history turned off, the delete is expected to bring both the バラ stock (+2) and the
        ' main line's stock back to 0.
        obj.mobjcommDB.Xml初期設定.Xml履歴実行 = False
        Assert.True(obj.FncURTZ_DATA_Get())
        sub元の値(obj)
        Assert.True(obj.FncURTZ_Delete_Syori())
        Assert.Equal(0D, fnc数("SELECT ZKOSU FROM ZAIKOM WHERE CD = 29"))
        Assert.Equal(0D, fnc数("SELECT ZKOSU FROM ZAIKOM WHERE CD = 4500000000017"))
    End Sub

    <Fact>
    Public Sub 区分91から94_削除済みで書く()
        sub初期化()
        ' Slip kind 91 is expected to write the line and the total with a nonzero DELDATE: two
        ' rows in all, none of them live.
        Dim obj = fnc売上(91)
        sub伝票(obj, 100, fnc明細(4901, 1))
        Assert.True(obj.FncURTZ_Insert_Syori())
        Assert.Equal(0D, fnc数("SELECT COUNT(*) FROM URTZM WHERE DELDATE = 0") + fnc数("SELECT COUNT(*) FROM URTZT WHERE DELDATE = 0"))
        Assert.Equal(2D, fnc数("SELECT COUNT(*) FROM URTZM") + fnc数("SELECT COUNT(*) FROM URTZT"))
    End Sub

    <Fact>
    Public Sub 掛売_顧客マスターに届き禁止なら書かない()
        sub初期化("INSERT INTO KMF (KAISYA, CD, TDATE, URIKAKE) VALUES (1, 500, 20261101, 100)")
        Dim obj = fnc売上(1, 500)
        sub伝票(obj, 1000, fnc明細(4901, 10))
        Assert.True(obj.FncURTZ_Insert_Syori())
        ' The credit balance grows by the slip amount, 100 + 1000 = 1100, and TDATE moves to the
        ' sale date.
        Assert.Equal(1100D, fnc数("SELECT URIKAKE FROM KMF WHERE CD = 500"))
        Assert.Equal(C_日付, fnc数("SELECT TDATE FROM KMF WHERE CD = 500"))

        obj = fnc売上(1, 500)
        obj.mudtKey.intDENP = 101
        obj.mblnKmfUpdate禁止 = True
        sub伝票(obj, 1000, fnc明細(4901, 10))
        obj.mudtT(1).intDKUBN = 28
        obj.mudtT(1).DecDATA6 = 55
        Assert.True(obj.FncURTZ_Insert_Syori())
        Assert.Equal(1100D, fnc数("SELECT URIKAKE FROM KMF WHERE CD = 500"))

        ' The same slip 101 is inserted again with the prohibition off, so URIKAKE becomes 1100 +
        ' 1000 = 2100 and DATA6 55 is expected in KMKCD.
        obj.mblnKmfUpdate禁止 = False
        Assert.True(obj.FncURTZ_Insert_Syori())
        Assert.Equal(2100D, fnc数("SELECT URIKAKE FROM KMF WHERE CD = 500"))
        Assert.Equal(55D, fnc数("SELECT KMKCD FROM KMF WHERE CD = 500"))
    End Sub

    <Fact>
    Public Sub 失敗_文がひとつ失敗すれば伝票を戻す()
        ' 履歴の書き込みも、掛売の顧客マスターの更新も、失敗すれば伝票を書かない。
        For Each str表 As String In {"URPRT", "KMF"}
            sub初期化()
            ' Renaming the table makes the statement that writes to it fail during the insert.
            sub実行("ALTER TABLE " & str表 & " RENAME TO " & str表 & "_X")
            Try
                Dim obj = fnc売上(1, 500)
                sub伝票(obj, 100, fnc明細(4901, 1))
                Assert.False(obj.FncURTZ_Insert_Syori())
            Finally
                sub実行("ALTER TABLE " & str表 & "_X RENAME TO " & str表)
            End Try
            ' The check runs after the table is renamed back; zero rows in URTZM, URTZT and URPRM
            ' shows the whole slip was rolled back.
            Assert.Equal(0D, fnc数("SELECT COUNT(*) FROM URTZM") + fnc数("SELECT COUNT(*) FROM URTZT") + fnc数("SELECT COUNT(*) FROM URPRM"))
        Next
    End Sub

End Class
