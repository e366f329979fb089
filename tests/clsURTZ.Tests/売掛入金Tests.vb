Imports Xunit

''' <summary>
''' 仕事 10・11・14・15: 売掛残高行、入金伝票、以後の残高行の削除、売掛繰越。
''' </summary>
Public Class 売掛入金Tests

    ''' <summary>
    ''' This is the column list for balance rows inserted directly into URTZT.
    ''' </summary>
    Private Const C_残高列 As String = "INSERT INTO URTZT (KAISYA, TENPO, KYAKU, S_DATE, KUBN, DKUBN, DELDATE) VALUES "

    ''' <summary>
    ''' 入金伝票の明細（1 から）: 金額 DATA1 とメモ。
    ''' </summary>
    Private Sub sub入金(ByVal obj As Global.clsURTZ.ClsURTZ, ByVal ParamArray decKIN() As Decimal)
        ' ReDim to the count makes slots 0..n; the amounts fill 1..n, and each memo carries its
        ' amount, such as 入金500.
        ReDim obj.mudtT(decKIN.Length)
        For i As Integer = 1 To decKIN.Length
            obj.mudtT(i).DecDATA1 = decKIN(i - 1)
            obj.mudtT(i).strMEMO1 = "入金" & decKIN(i - 1)
        Next
        obj.mintT_udt_Max = decKIN.Length
    End Sub

    <Fact>
    Public Sub 売掛残高_有無と検索と登録と更新()
        sub初期化()
        Dim obj = fnc売上(0, 500)
        obj.mudtKey.intREGNO = 0
        Dim decCount As Decimal = 5
        ' fncCheak sets the count through its ByRef argument: 5 is overwritten with 0 when no
        ' balance row exists, and with 1 after the create.
        Assert.True(obj.fncCheak(decCount))
        Assert.Equal(0D, decCount)
        ' The balance row uses slot 0 of mudtT, not slot 1.
        ReDim obj.mudtT(0)
        obj.mudtT(0).intGYO = 1
        obj.mudtT(0).DecDATA1 = 1000
        Assert.True(obj.fncURTZT_Create_Syori(0))
        Assert.True(obj.fncCheak(decCount))
        Assert.Equal(1D, decCount)

        obj = fnc売上(0, 500)
        obj.mudtKey.intREGNO = 0
        Assert.True(obj.fncFIND())
        Assert.Equal(1000D, obj.mudtT(0).DecDATA1)
        obj.mudtT(0).DecDATA1 = 1500
        ' Mode 1 updates the row found by fncFIND, so the live DKUBN 100 row holds 1500.
        Assert.True(obj.fncURTZT_Create_Syori(1))
        Assert.Equal(1500D, fnc数("SELECT DATA1 FROM URTZT WHERE DKUBN = 100 AND DELDATE = 0"))
    End Sub

    <Fact>
    Public Sub 入金伝票_登録_照会_変更_削除()
        sub初期化()
        Dim obj = fnc売上(30, 500)
        sub入金(obj, 1000, 2000)
        Assert.True(obj.fnc入金伝票_Insert())

        obj = fnc売上(30, 500)
        Assert.True(obj.fnc入金伝票_DATA_Get())
        Assert.Equal(2, obj.mintT_Raed_Max)
        Assert.True(obj.fnc入金伝票_LastGyo_Get())
        obj.mudtT(1).DecDATA1 = 1100
        obj.mudtT(2).DecDATA12 = 1
        ReDim Preserve obj.mudtT(3)
        obj.mudtT(3).DecDATA1 = 3000
        obj.mintT_udt_Max = 3
        Assert.True(obj.fnc入金伝票_Update())
        Assert.Equal(1100D, fnc数("SELECT DATA1 FROM URTZT WHERE KUBN = 30 AND GYO = 1"))
        Assert.Equal(99D, fnc数("SELECT KUBN FROM URTZT WHERE GYO = 2"))
        Assert.Equal(3000D, fnc数("SELECT DATA1 FROM URTZT WHERE KUBN = 30 AND GYO = 3"))

        Assert.True(obj.fnc入金伝票_Delete())
        Assert.Equal(0D, fnc数("SELECT COUNT(*) FROM URTZT WHERE KUBN = 30"))
    End Sub

    <Fact>
    Public Sub 入金伝票_新しい行は書く明細の金額とメモを持つ()
        sub初期化()
        Dim obj = fnc売上(30, 500)
        sub入金(obj, 100, 200, 300, 400)
        ' Of the four amounts, 200 is flagged and expected to be skipped, so 100, 300 and 400 are
        ' stored as GYO 1 to 3.
        obj.mudtT(2).DecDATA12 = 1
        Assert.True(obj.fnc入金伝票_Insert())
        Assert.Equal(100D, fnc数("SELECT DATA1 FROM URTZT WHERE GYO = 1"))
        Assert.Equal(300D, fnc数("SELECT DATA1 FROM URTZT WHERE GYO = 2"))
        Assert.Equal(400D, fnc数("SELECT DATA1 FROM URTZT WHERE GYO = 3"))

        ' GYO 2 is marked deleted by hand; the update is then expected to store the new 500 line
        ' as GYO 4, with memo 入金500.
        sub実行("UPDATE URTZT SET KUBN = 99, DELDATE = 1 WHERE GYO = 2")
        obj = fnc売上(30, 500)
        Assert.True(obj.fnc入金伝票_DATA_Get())
        sub入金(obj, 100, 400, 500)
        Assert.True(obj.fnc入金伝票_Update())
        Assert.Equal(500D, fnc数("SELECT DATA1 FROM URTZT WHERE KUBN = 30 AND GYO = 4"))
        Assert.Equal("入金500", fnc値("SELECT MEMO1 FROM URTZT WHERE KUBN = 30 AND GYO = 4"))
    End Sub

    <Fact>
    Public Sub 売掛更新以後データ削除_日付以後の残高行に削除日を付ける()
        sub初期化(C_残高列 & "(1, 10, 500, 20261101, 0, 100, 0)", C_残高列 & "(1, 10, 500, 20261201, 0, 100, 0)", _
                 C_残高列 & "(1, 20, 500, 20261201, 0, 100, 0)", C_残高列 & "(1, 10, 600, 20261202, 0, 100, 0)")
        Dim obj = fnc売上()
        ' Only the row for store 10 and customer 500 dated on or after 20261201 is expected to be
        ' marked.
        Assert.True(obj.Fnc売掛更新以後データ削除(10, 15, 500, 20261201))
        Assert.Equal(20261201D, fnc数("SELECT S_DATE FROM URTZT WHERE DELDATE > 0"))
        ' The _LD form is expected to mark every row dated on or after 20261201, whatever its
        ' store or customer, leaving only the 20261101 row live.
        Assert.True(obj.Fnc売掛更新以後データ削除_LD(20261201))
        Assert.Equal(20261101D, fnc数("SELECT S_DATE FROM URTZT WHERE DELDATE = 0"))
        Assert.Equal(3D, fnc数("SELECT COUNT(*) FROM URTZT WHERE DELDATE > 0"))
    End Sub

    <Fact>
    Public Sub 売掛繰越_作業域を空けて残高行を書く()
        sub初期化()
        Dim obj = fnc売上()
        ' Slot 1 of the work area is cleared and DENP is reset to 0 before the balance fields are
        ' filled.
        obj.subURTZT_Work_clear(1)
        Assert.Equal(0, obj.mudtKey.intDENP)
        obj.mudtKey.intS_DATE = C_日付
        obj.mudtKey.intTENPO = 10
        obj.mudtKey.lngKYAKU = 500
        obj.mudtT(1).intDKUBN = 100
        obj.mudtT(1).DecDATA1 = 800
        Assert.True(obj.Fnc売掛繰越(1))
        ' The carried-over balance row is expected with GYO 1, KUBN 0, DKUBN 100 and amount 800.
        Assert.Equal(800D, fnc数("SELECT DATA1 FROM URTZT WHERE KYAKU = 500 AND DKUBN = 100 AND GYO = 1 AND KUBN = 0"))
    End Sub

End Class
