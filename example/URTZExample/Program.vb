Imports System.Data.OracleClient
Imports URTZ = clsURTZ.ClsURTZ

''' <summary>
''' 呼び出し側の例: 接続を開いて ClsURTZ と mobjcommDB に渡し、二行の売上伝票（一行は新商品）を登録し、
''' FncURTZ_DATA_Get で読み戻して明細と合計を表示する。接続文字列は環境変数 URTZ_DB（既定はこの機械）。
''' </summary>
Module Program

    Sub Main()
        ' The connection string comes from the URTZ_DB environment variable, and the two-argument
        ' If uses the built-in string only when that variable is not set at all.
        Dim cnnMate As New OracleConnection(If(Environment.GetEnvironmentVariable("URTZ_DB"), _
            "Server=127.0.0.1;Port=3306;Database=urtz;User ID=urtz;Password=urtz"))
        cnnMate.Open()

        Dim objURTZ As New URTZ
        With objURTZ
            .mcnnMate = cnnMate
            ' The same open connection is also handed to mobjcommDB, which reads through its own
            ' mcnnMate field and never opens it.
            .mobjcommDB.mcnnMate = cnnMate
            .mintKaisya = 1
            .mlngTANTO = 1
            .mintTNMTNO = 1
            .mstrPGMID = "URTZEXAMPLE"
            .mudtKey.intKAISYA = 1
            .mudtKey.intS_DATE = CInt(Format(Now, "yyyyMMdd"))
            .mudtKey.intTENPO = 1
            .mudtKey.intREGNO = 1
            .mudtKey.intKUBN = 1
            .mudtKey.intDDATE = .mudtKey.intS_DATE
            ' The slip number is the current time as HHmmss, so 09:05:07 gives 90507 once CInt
            ' drops the leading zero, and two runs in the same second get the same number.
            .mudtKey.intDENP = CInt(Format(Now, "HHmmss"))

            ReDim .mudtM(2)
            .mudtM(1).lngJAN = 4900000000011
            .mudtM(1).decKOSU = 2
            .mudtM(1).decUKIN = 500
            .mudtM(1).decUKEI = 1000
            .mudtM(2).lngJAN = 4900000000028
            .mudtM(2).intJAN_Flag = 2
            .mudtM(2).strNAME = "新商品"
            .mudtM(2).decKOSU = 1
            .mudtM(2).decUKIN = 800
            .mudtM(2).decUKEI = 800
            .mintM_udt_Max = 2
            ReDim .mudtT(1)
            ' The single total row carries 1800, the sum of the two lines' decUKEI (1000 + 800).
            .mudtT(1).DecDATA1 = 1800
            .mintT_udt_Max = 1

            If Not .FncURTZ_Insert_Syori() Then
                Console.WriteLine("登録できませんでした。")
                ' Environment.Exit ends the process at once, so the connection is not closed on
                ' this path.
                Environment.Exit(1)
            End If

            ' The Boolean result is not checked, and the loops below print as many rows as
            ' mintM_Raed_Max and mintT_Raed_Max report.
            .FncURTZ_DATA_Get()
            Console.WriteLine("伝票 " & .mudtKey.intDENP)
            For i As Integer = 1 To .mintM_Raed_Max
                Console.WriteLine("  行 " & .mudtM(i).intGYO & "  JAN " & .mudtM(i).lngJAN & "  個数 " & .mudtM(i).decKOSU & "  売上計 " & .mudtM(i).decUKEI)
            Next
            For i As Integer = 1 To .mintT_Raed_Max
                Console.WriteLine("  合計 " & .mudtT(i).intGYO & "  売上金額 " & .mudtT(i).DecDATA1)
            Next
        End With
        cnnMate.Close()
    End Sub

End Module
