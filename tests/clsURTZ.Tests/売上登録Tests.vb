Imports Xunit

''' <summary>
''' 仕事 1・2・4・5: 売上伝票の登録・呼び出し側のトランザクション内の登録・更新・削除と、その下の決まり。
''' </summary>
Public Class 売上登録Tests

    <Fact>
    Public Sub 登録_明細と合計と履歴と新商品を書く()
        sub初期化(C_在庫更新)
        Dim obj = fnc売上()
        sub伝票(obj, 500, fnc明細(4901, 3), fnc明細(4902, 2, 2))

        Assert.True(obj.FncURTZ_Insert_Syori())

        Assert.Equal(2, fnc数("SELECT COUNT(*) FROM URTZM WHERE DENP = 100 AND GYO IN (1, 2) AND DELDATE = 0"))
        Assert.Equal(500D, fnc数("SELECT DATA1 FROM URTZT WHERE DENP = 100 AND GYO = 1"))
        Assert.Equal(2, fnc数("SELECT COUNT(*) FROM URPRM WHERE PR_MODE = 1"))
        Assert.Equal(1, fnc数("SELECT COUNT(*) FROM URPRT WHERE PR_MODE = 1"))
        Assert.Equal("商品4902", fnc値("SELECT NM FROM SYOHN WHERE TENPO = 10 AND CD = 4902"))
        Assert.Equal(C_日付, fnc数("SELECT URIDATE FROM SYOHN WHERE CD = 4902"))
        Assert.Equal(1, fnc数("SELECT FILENO FROM SYOHNSEND WHERE TENPO = 10 AND CD = 4902"))
        Assert.Equal(-3D, fnc数("SELECT ZKOSU FROM ZAIKOM WHERE TENPO = 10 AND CD = 4901"))
    End Sub

    <Fact>
    Public Sub 呼び出し側のトランザクション_行番号は1から()
        sub初期化()
        Dim obj = fnc売上()
        obj.sub初期設定()
        sub伝票(obj, 100, fnc明細(4901, 1), fnc明細(4902, 1))
        obj.mtrnOracle = obj.mcnnMate.BeginTransaction()

        Assert.True(obj.FncURTZ_Insert_Syori_Main_NoCommit())
        obj.mtrnOracle.Rollback()
        Assert.Equal(0, fnc数("SELECT COUNT(*) FROM URTZM"))

        obj.mtrnOracle = obj.mcnnMate.BeginTransaction()
        Assert.True(obj.FncURTZ_Insert_Syori_Main_NoCommit())
        obj.mtrnOracle.Commit()
        Assert.Equal(3, fnc数("SELECT SUM(GYO) FROM URTZM"))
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
        Assert.Equal(4903, fnc数("SELECT JAN FROM URTZM WHERE GYO = 3"))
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

        Assert.True(obj.FncURTZ_Delete_Syori())

        Assert.NotEqual(0, fnc数("SELECT DELDATE FROM URTZM WHERE GYO = 1"))
        Assert.Equal(0, fnc数("SELECT COUNT(*) FROM URTZT"))
        Assert.Equal(1, fnc数("SELECT COUNT(*) FROM URPRM WHERE PR_MODE = 3 AND PR_TYPE = 3"))
        Assert.Equal(1, fnc数("SELECT COUNT(*) FROM URPRT WHERE PR_MODE = 3"))
        Assert.Equal(0D, fnc数("SELECT ZKOSU FROM ZAIKOM WHERE CD = 4901"))
    End Sub

End Class
