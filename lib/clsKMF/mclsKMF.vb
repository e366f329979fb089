Imports System.Data.OracleClient

''' <summary>
''' 顧客マスター（KMF）: 会社・顧客で一行。最終取引日（TDATE）、売掛残高（URIKAKE）、勘定科目（KMKCD）。
''' </summary>
Public Class mclsKMF

    Public mcnnMate As OracleConnection
    Public mobjcommDB As clsCommDB.mclsCommDB
    ''' <summary>
    ''' ClsURTZ sets this to its own transaction before the call, so the customer update commits or
    ''' rolls back together with the slip rows.
    ''' </summary>
    Public mtrnOracle As OracleTransaction

    ''' <summary>
    ''' 第二の金額（DATA8）を持たない呼び出し。
    ''' </summary>
    Public Function Fnc取引日付_Syori(ByVal intDKUBN As Integer, ByVal intS_DATE As Integer, ByVal intUTIME As Integer, _
                                     ByVal intKaisya As Integer, ByVal lngKYAKU As Long, ByVal lngCCD As Long, _
                                     ByVal decKIN As Decimal, ByVal intSysDate As Integer, ByVal intSysTime As Integer, _
                                     ByVal intKANJO_KMKCD As Integer) As Boolean
        ' Passing 0D as the second amount makes the added sum just decKIN.
        Return Fnc取引日付_Syori(intDKUBN, intS_DATE, intUTIME, intKaisya, lngKYAKU, lngCCD, decKIN, 0D, _
                                 intSysDate, intSysTime, intKANJO_KMKCD)
    End Function

    ''' <summary>
    ''' 顧客の最終取引日を S_DATE まで進め（戻さない）、金額と第二の金額を売掛残高に足す。
    ''' 伝票区分 28（掛売取消）は勘定科目も記録する。時刻が負なら顧客マスター更新禁止: 何も書かず True。
    ''' </summary>
    Public Function Fnc取引日付_Syori(ByVal intDKUBN As Integer, ByVal intS_DATE As Integer, ByVal intUTIME As Integer, _
                                     ByVal intKaisya As Integer, ByVal lngKYAKU As Long, ByVal lngCCD As Long, _
                                     ByVal decKIN As Decimal, ByVal decKIN2 As Decimal, ByVal intSysDate As Integer, _
                                     ByVal intSysTime As Integer, ByVal intKANJO_KMKCD As Integer) As Boolean
        ' A negative time is the signal ClsURTZ sends when the update is barred, for example
        ' -1230, and it counts as success with nothing written.
        If intSysTime < 0 Then
            Return True
        End If

        ' NVL treats a null TDATE or URIKAKE as 0, so GREATEST never lowers the date, and a TDATE
        ' already past S_DATE stays as it is.
        Dim strSQL As String = " UPDATE KMF SET TDATE = GREATEST(NVL(TDATE, 0), :S_DATE)" & _
                               " ,URIKAKE = NVL(URIKAKE, 0) + :KIN"
        ' The KMKCD clause and its parameter further down are added under the same test, which
        ' keeps the statement and its parameters in step.
        If intDKUBN = 28 Then
            strSQL = strSQL & " ,KMKCD = :KMKCD"
        End If
        strSQL = strSQL & " ,KOSDATE = :SYSDATE ,KOSTIME = :SYSTIME WHERE KAISYA = :KAISYA AND CD = :KYAKU"
        Try
            Dim cmdWrite As New OracleCommand
            With cmdWrite
                .Connection = mcnnMate
                .Transaction = mtrnOracle
                .CommandText = strSQL
                .Parameters.AddWithValue("S_DATE", intS_DATE)
                ' Both amounts go in as one sum, so for example 500 + 300 adds 800 to URIKAKE.
                .Parameters.AddWithValue("KIN", decKIN + decKIN2)
                .Parameters.AddWithValue("SYSDATE", intSysDate)
                .Parameters.AddWithValue("SYSTIME", intSysTime)
                .Parameters.AddWithValue("KAISYA", intKaisya)
                .Parameters.AddWithValue("KYAKU", lngKYAKU)
                If intDKUBN = 28 Then
                    .Parameters.AddWithValue("KMKCD", intKANJO_KMKCD)
                End If
                ' The affected row count is not checked, so a customer without a KMF row still
                ' yields True.
                .ExecuteNonQuery()
            End With
            Return True
        Catch ex As Exception
            mobjcommDB.psbログ出力ERR("clsKMF", strSQL, ex)
            Return False
        End Try
    End Function

End Class
