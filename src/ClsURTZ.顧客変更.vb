' Finds one live sales row in URTZT that matches the range filters held in class fields, then
' moves that sale to another customer in both URTZM and URTZT inside one transaction. It also
' stamps DELDATE on carry-forward rows (KUBN 0, DKUBN 100) dated on or after a given day, inserts
' a carry-forward row, and resets the work buffers. Each method builds its statement in mstrSQL
' just before it calls the parameterless read or write helper. mudtKey is the shared state:
' Fnc売上_Data_GET_1 fills it, and the two update methods use it as their WHERE key, so the GET must
' succeed before they run.
Imports System.Data.OracleClient

Partial Public Class ClsURTZ
    'クラスの定義



    'データ取得　条件売上
    Public Function Fnc売上_Data_GET_1() As Boolean

        ' This starting value is replaced on every path below, so the result depends only on the
        ' query and the read.
        Fnc売上_Data_GET_1 = True

        mstrSQL = ""
        ' NVL maps NULL columns to 0, so the Item reads below never get DBNull.
        mstrSQL = mstrSQL & " SELECT "
        mstrSQL = mstrSQL & "    NVL(S_DATE  , 0 )  AS S_DATE "
        mstrSQL = mstrSQL & "   ,NVL(TENPO   , 0 )  AS TENPO "
        mstrSQL = mstrSQL & "   ,NVL(REGNO   , 0 )  AS REGNO "
        mstrSQL = mstrSQL & "   ,NVL(KUBN    , 0 )  AS KUBN "
        mstrSQL = mstrSQL & "   ,NVL(DENP    , 0 )  AS DENP "
        mstrSQL = mstrSQL & "   ,NVL(KYAKU   , 0 )  AS KYAKU "
        mstrSQL = mstrSQL & "   ,NVL(CCD     , 0 )  AS CCD "
        mstrSQL = mstrSQL & "   ,NVL(TANTO   , 0 )  AS TANTO "
        mstrSQL = mstrSQL & "   FROM URTZT "
        mstrSQL = mstrSQL & " WHERE "
        mstrSQL = mstrSQL & "       KAISYA  = " & mintKaisya
        mstrSQL = mstrSQL & "   AND DELDATE = 0 "           '削除 0 
        mstrSQL = mstrSQL & "   AND DKUBN   = 0 "          '完了
        ' Only KUBN 1 and 2 are selected, so the KUBN 0 carry-forward rows that the delete methods
        ' below handle are never picked up here.
        mstrSQL = mstrSQL & "   AND KUBN in ( 1 , 2 ) "          '完了

        ' Each BETWEEN includes both ends, so equal From and To values match exactly one value,
        ' and From greater than To matches nothing, which makes the method return False.
        mstrSQL = mstrSQL & "   AND S_DATE BETWEEN  " & intInS_Date_F & " AND " & intInS_Date_T
        mstrSQL = mstrSQL & "   AND TENPO  BETWEEN  " & intInTENPO_F & " AND " & intInTENPO_T
        mstrSQL = mstrSQL & "   AND REGNO  BETWEEN  " & intInREGNO_F & " AND " & intInREGNO_T
        mstrSQL = mstrSQL & "   AND KYAKU  BETWEEN  " & lngInKYAKU_F & " AND " & lngInKYAKU_T
        mstrSQL = mstrSQL & "   AND DENP   BETWEEN  " & intInDENP_F & " AND " & intInDENP_T
        mstrSQL = mstrSQL & "   AND TANTO  BETWEEN  " & lngInTANTO_F & " AND " & lngInTANTO_T

        ' Only the first row read is used, and with no ORDER BY the database order decides which
        ' row wins when several match.
        If fncSQL_Read_Exec() = True Then
            With mdrdMate
                If .Read = True Then
                    mudtKey.intS_DATE = .Item("S_DATE")
                    mudtKey.intTENPO = .Item("TENPO")
                    mudtKey.intREGNO = .Item("REGNO")
                    mudtKey.intKUBN = .Item("KUBN")
                    mudtKey.intDENP = .Item("DENP")
                    ' KYAKU and CCD go through CLng to fill the Long key fields.
                    mudtKey.lngKYAKU = CLng(.Item("KYAKU"))
                    mudtKey.lngCCD = CLng(.Item("CCD"))
                    ' TANTO is kept in mlngTANTO, outside the key, so the update methods do not
                    ' filter on it.
                    mlngTANTO = .Item("TANTO")

                    Fnc売上_Data_GET_1 = True
                Else

                    ' When no row matches, mudtKey keeps whatever it held before.
                    Fnc売上_Data_GET_1 = False
                End If
            End With
        Else
            Fnc売上_Data_GET_1 = False
        End If

        ' The reader is closed after success and failure alike, so it does not stay open after the
        ' method returns.
        If mdrdMate Is Nothing = False Then
            If mdrdMate.IsClosed = False Then
                mdrdMate.Close()
            End If
        End If


    End Function
    Public Function Fnc売上顧客変更_実行(ByVal lngKyaku As Long, ByVal lngCCD As Long) As Boolean

        Fnc売上顧客変更_実行 = True
        ' URTZM is updated first and URTZT second, and Commit runs only when both writes return
        ' True.
        mtrnOracle = mobjcommDB.mcnnMate.BeginTransaction()

        If Fnc売上顧客変更_URTZM(lngKyaku, lngCCD) = True Then
            If Fnc売上顧客変更_URTZT(lngKyaku, lngCCD) = True Then
                mtrnOracle.Commit()
            Else
                ' A failed write returns False here without committing.
                Fnc売上顧客変更_実行 = False
            End If
        Else
            Fnc売上顧客変更_実行 = False
        End If

    End Function

    '売上顧客変更　　URTZT 
    Public Function Fnc売上顧客変更_URTZT(ByVal lngKyaku As Long, ByVal lngCCD As Long) As Boolean


        Fnc売上顧客変更_URTZT = True

        mstrSQL = ""

        ' Sets the new customer and CCD and stamps both the change date and the update date and
        ' time.
        mstrSQL = " UPDATE URTZT SET "
        mstrSQL = mstrSQL & "  KYAKU   = " & lngKyaku
        mstrSQL = mstrSQL & " ,CCD     = " & lngCCD
        mstrSQL = mstrSQL & " ,HENDATE = " & Format(Now, "yyyyMMdd")

        mstrSQL = mstrSQL & " ,KOSDATE = " & Format(Now, "yyyyMMdd")
        ' HHmmss gives a six-digit time number, for example 14:05:09 becomes 140509.
        mstrSQL = mstrSQL & " ,KOSTIME = " & Format(Now, "HHmmss")

        mstrSQL = mstrSQL & " WHERE "
        mstrSQL = mstrSQL & "       KAISYA = " & mintKaisya
        ' The key comes from mudtKey, including the old KYAKU, and mudtKey is not refreshed after
        ' the update, so a second call looks for the old customer again.
        mstrSQL = mstrSQL & "   AND S_DATE = " & mudtKey.intS_DATE
        mstrSQL = mstrSQL & "   AND TENPO  = " & mudtKey.intTENPO
        mstrSQL = mstrSQL & "   AND REGNO  = " & mudtKey.intREGNO
        mstrSQL = mstrSQL & "   AND KUBN   = " & mudtKey.intKUBN
        mstrSQL = mstrSQL & "   AND KYAKU  = " & mudtKey.lngKYAKU
        mstrSQL = mstrSQL & "   AND DENP   = " & mudtKey.intDENP
        mstrSQL = mstrSQL & "   AND DELDATE= 0 "

        ' The method returns the write helper's result unchanged.
        Fnc売上顧客変更_URTZT = FncSQL_Write_Exec()


    End Function

    '売上顧客変更　　URTZM 
    Public Function Fnc売上顧客変更_URTZM(ByVal lngKyaku As Long, ByVal lngCCD As Long) As Boolean


        Fnc売上顧客変更_URTZM = True

        mstrSQL = ""

        ' Uses the same SET and WHERE as the URTZT update, so matching rows in both tables get the
        ' same new customer.
        mstrSQL = " UPDATE URTZM SET "
        mstrSQL = mstrSQL & "  KYAKU   = " & lngKyaku
        mstrSQL = mstrSQL & " ,CCD     = " & lngCCD
        mstrSQL = mstrSQL & " ,HENDATE = " & Format(Now, "yyyyMMdd")

        mstrSQL = mstrSQL & " ,KOSDATE = " & Format(Now, "yyyyMMdd")
        mstrSQL = mstrSQL & " ,KOSTIME = " & Format(Now, "HHmmss")

        mstrSQL = mstrSQL & " WHERE "
        mstrSQL = mstrSQL & "       KAISYA = " & mintKaisya
        mstrSQL = mstrSQL & "   AND S_DATE = " & mudtKey.intS_DATE
        mstrSQL = mstrSQL & "   AND TENPO  = " & mudtKey.intTENPO
        mstrSQL = mstrSQL & "   AND REGNO  = " & mudtKey.intREGNO
        mstrSQL = mstrSQL & "   AND KUBN   = " & mudtKey.intKUBN
        mstrSQL = mstrSQL & "   AND KYAKU  = " & mudtKey.lngKYAKU
        mstrSQL = mstrSQL & "   AND DENP   = " & mudtKey.intDENP
        mstrSQL = mstrSQL & "   AND DELDATE= 0 "

        Fnc売上顧客変更_URTZM = FncSQL_Write_Exec()


    End Function

    '売掛現金の更新
    Public Function Fnc売掛更新以後データ削除(ByVal intTenpo_S As Integer, ByVal intTenpo_E As Integer, ByVal lngKyaku As Long, ByVal intDate As Integer) As Boolean

        Fnc売掛更新以後データ削除 = True
        mstrSQL = ""

        ' Rows are removed logically: DELDATE gets today's yyyyMMdd and the row stays in the
        ' table.
        mstrSQL = mstrSQL & " UPDATE URTZT  SET"
        mstrSQL = mstrSQL & "   DELDATE = " & Format(Now, "yyyyMMdd")
        mstrSQL = mstrSQL & "  ,KOSDATE = " & Format(Now, "yyyyMMdd")
        mstrSQL = mstrSQL & "  ,KOSTIME = " & Format(Now, "HHmmss")
        mstrSQL = mstrSQL & "  WHERE KAISYA  = " & mintKaisya
        ' The DELDATE = 0 filter stops already-deleted rows from being stamped again, so repeated
        ' calls leave them untouched.
        mstrSQL = mstrSQL & "    AND DELDATE = 0 "
        mstrSQL = mstrSQL & "  　AND TENPO BETWEEN " & intTenpo_S & " AND " & intTenpo_E
        mstrSQL = mstrSQL & "  　AND KYAKU  =  " & lngKyaku
        ' Only carry-forward rows (KUBN 0, DKUBN 100) for one customer within the store range,
        ' dated on or after intDate, are affected.
        mstrSQL = mstrSQL & "    AND S_DATE >= " & intDate
        mstrSQL = mstrSQL & "    AND KUBN = 0  "
        mstrSQL = mstrSQL & "    AND DKUBN = 100  "

        If FncSQL_Write_Exec() = False Then
            Fnc売掛更新以後データ削除 = False
        End If


    End Function
    '売掛現金の更新
    Public Function Fnc売掛更新以後データ削除_LD(ByVal intDate As Integer) As Boolean

        Fnc売掛更新以後データ削除_LD = True
        mstrSQL = ""

        ' Uses the same filter as Fnc売掛更新以後データ削除 but with no store or customer condition, so it
        ' stamps every matching row of the company from intDate on.
        mstrSQL = mstrSQL & " UPDATE URTZT  SET"
        mstrSQL = mstrSQL & "   DELDATE = " & Format(Now, "yyyyMMdd")
        mstrSQL = mstrSQL & "  ,KOSDATE = " & Format(Now, "yyyyMMdd")
        mstrSQL = mstrSQL & "  ,KOSTIME = " & Format(Now, "HHmmss")
        mstrSQL = mstrSQL & "  WHERE KAISYA  = " & mintKaisya
        mstrSQL = mstrSQL & "    AND DELDATE = 0 "
        mstrSQL = mstrSQL & "    AND S_DATE >= " & intDate
        mstrSQL = mstrSQL & "    AND KUBN = 0  "
        mstrSQL = mstrSQL & "    AND DKUBN = 100  "

        If FncSQL_Write_Exec() = False Then
            Fnc売掛更新以後データ削除_LD = False
        End If


    End Function

    '売掛繰越　INSERT専用？
    Public Function Fnc売掛繰越(ByVal intGyo As Integer) As Boolean

        Fnc売掛繰越 = True

        ' mintSign, mintSysDate and mintSysTime are class fields set here before
        ' subMakeSQL_Insert_T builds the statement, so that routine can read them.
        mintSign = 1

        '日付取得
        mintSysDate = Format(Now, "yyyyMMdd")
        ' Format returns text that is implicitly converted to Integer, and six or eight digits fit
        ' in Integer.
        mintSysTime = Format(Now, "HHmmss")

        'INSERT文の作成
        Call subMakeSQL_Insert_T(intGyo)

        'INSERT文実行
        If FncSQL_Write_Exec() = False Then
            Fnc売掛繰越 = False
        End If

    End Function

    ''' <summary>
    ''' ReDim without Preserve throws away every existing mudtT element and leaves intI + 1 fresh
    ''' elements (0 to intI). Only the key and element intI are then reset explicitly, and
    ''' mudtKey.intKAISYA is left unchanged.
    ''' </summary>
    Public Sub subURTZT_Work_clear(ByVal intI As Integer)

        ReDim mudtT(intI)
        mudtKey.intS_DATE = 0
        mudtKey.intTENPO = 0
        mudtKey.intREGNO = 0
        mudtKey.intKUBN = 0
        mudtKey.lngKYAKU = 0
        mudtKey.lngCCD = 0
        mudtKey.intDDATE = 0
        mudtKey.intDENP = 0

        With mudtT(intI)
            .intKYKSO = 0
            .intUTIME = 0
            .intDKUBN = 0

            .DecDATA1 = 0
            .DecDATA2 = 0
            .DecDATA3 = 0
            .DecDATA4 = 0
            .DecDATA5 = 0
            .DecDATA6 = 0
            .DecDATA7 = 0
            .DecDATA8 = 0
            .DecDATA9 = 0
            .DecDATA10 = 0
            .DecDATA11 = 0
            .DecDATA12 = 0
            .DecDATA13 = 0

            ' The memos are set to empty strings, whereas after ReDim the string fields of the
            ' other elements are Nothing.
            .strMEMO1 = ""
            .strMEMO2 = ""
        End With

    End Sub

    ''' <summary>
    ''' Holds the columns the update WHERE clauses match on, as filled by Fnc売上_Data_GET_1.
    ''' </summary>
    Public Structure Data_Key
        Dim intKAISYA As Integer
        Dim intS_DATE As Integer
        Dim intTENPO As Integer
        Dim intREGNO As Integer
        Dim intKUBN As Integer
        Dim lngKYAKU As Long
        Dim lngCCD As Long
        Dim intDDATE As Integer
        Dim intDENP As Integer
    End Structure

    ''' <summary>
    ''' intKYKSO, intKYKSO1 and intUTIME are declared Decimal despite their prefix, so go by the
    ''' declared type.
    ''' </summary>
    Structure Data_M
        Dim intLine As Integer
        Dim intMKUBN As Integer
        Dim intGYO As Integer
        Dim intBGYO As Integer
        Dim lngTANTO As Long
        Dim intSIIRE As Integer
        Dim intMAKER As Integer
        Dim intBUMON As Integer
        Dim intKYKSU As Integer
        Dim lngJAN As Long
        Dim intMIX As Integer
        Dim intITAK As Integer
        Dim intTOKUBAI As Integer
        Dim intTAXKUBN As Integer
        Dim decKOSU As Decimal
        Dim decDKIN As Decimal
        Dim decDKINS As Decimal
        Dim decUKIN As Decimal
        Dim decUKINS As Decimal
        Dim decURKIN As Decimal
        Dim decURKINS As Decimal
        Dim decDKEI As Decimal
        Dim decDKEIS As Decimal
        Dim decUKEI As Decimal
        Dim decUKEIS As Decimal
        Dim decURKEN As Decimal
        Dim decURKES As Decimal
        Dim intNKUBN As Integer
        Dim decNEBK As Decimal
        Dim decNEBKS As Decimal
        Dim decSKEIANBN As Decimal
        Dim decMIXANBN As Decimal
        Dim decTAXANBN As Decimal
        Dim intKYKSO As Decimal
        Dim intKYKSO1 As Decimal
        Dim intUTIME As Decimal
        Dim intZKOSIN As Integer
        Dim intchkDelete As Integer
        Dim strHINBAN As String
        Dim intCOLONO As Integer
        Dim intSIZENO As Integer
        Dim intKISETU As Integer
        Dim intKIKAKCD1 As Integer
        Dim intKIKAKCD2 As Integer
        Dim intKIKAKCD3 As Integer
        Dim intKIKAKCD4 As Integer
        Dim intKIKAKCD5 As Integer
        Dim intKIKAKCD6 As Integer
        Dim intHINKUBN1 As Integer
        Dim intHINKUBN2 As Integer
        Dim intGENKA As Integer
        Dim intPRES As Integer
        Dim intJAN_Flag As Integer
        Dim strNAME As String
        Dim strCOLONAME As String
        Dim strSIZENAME As String
        Dim intSIRTAX As Integer
        Dim lngJan_Old As Long
        Dim decZKOSU_Old As Decimal
        Dim decZDKEI_Old As Decimal
        Dim decZUKEI_Old As Decimal
        '送信済みフラグ
        Dim intSENDFLAG As Integer
        Dim intPACKFLAG As Integer
        Dim intPromote As Integer
        Dim intRmOm As Integer
        Dim intStoreCdMain As Integer
        Dim lngChargeDb As Long
        Dim intDatePaid As Integer
        Dim lngApplyPoint As Long
        Dim intMENKUBN As Integer    '免税区分
        Dim intMEN_KIN As Integer    '免税金額
        Dim strMEN_STATE As String    '免税時状態
        Dim intMEN_STATE_CD As Integer   '免税時状態コード
        Dim intBAIHENFLAG As Integer    '売変理由区分
    End Structure

    ''' <summary>
    ''' One work row held in mudtT, with thirteen generic Decimal values and two memos that
    ''' subURTZT_Work_clear resets.
    ''' </summary>
    Structure Data_T
        Dim intGYO As Integer
        Dim lngTANTO As Long
        Dim intKYKSO As Integer
        Dim intUTIME As Integer
        Dim intDKUBN As Integer
        Dim DecDATA1 As Decimal
        Dim DecDATA2 As Decimal
        Dim DecDATA3 As Decimal
        Dim DecDATA4 As Decimal
        Dim DecDATA5 As Decimal
        Dim DecDATA6 As Decimal
        Dim DecDATA7 As Decimal
        Dim DecDATA8 As Decimal
        Dim DecDATA9 As Decimal
        Dim DecDATA10 As Decimal
        Dim DecDATA11 As Decimal
        Dim DecDATA12 As Decimal
        Dim DecDATA13 As Decimal
        Dim strMEMO1 As String
        Dim strMEMO2 As String

    End Structure

End Class
