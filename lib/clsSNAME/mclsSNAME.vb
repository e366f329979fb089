Imports System.Data.OracleClient

''' <summary>
''' その他名称マスター（SNAME）: 会社・メイン・サブで一行。
''' </summary>
Public Class mclsSNAME

    Public mcnnMate As OracleConnection
    Public mobjcommDB As clsCommDB.mclsCommDB
    ''' <summary>
    ''' This single element is both the key the caller fills in and the place the values are
    ''' returned.
    ''' </summary>
    Public mudtSNAME(0) As Data_SNAME

    Public Structure Data_SNAME
        Dim mintKAISYA As Integer
        Dim mintMAIN As Integer
        Dim mlngSUB As Long
        Dim mdecVALUE1 As Decimal
        Dim mdecVALUE2 As Decimal
    End Structure

    ''' <summary>
    ''' mudtSNAME(0) の会社・メイン・サブの行を読み、値１・値２を入れる。行があれば True。
    ''' </summary>
    Public Function fncその他名_get() As Boolean
        Dim blnRtn As Boolean = False
        ' NVL turns null values into 0, so the CDec calls below never meet DBNull.
        Dim strSQL As String = "SELECT NVL(VALUE1, 0) AS VALUE1, NVL(VALUE2, 0) AS VALUE2 FROM SNAME" & _
                               " WHERE KAISYA = :KAISYA AND MAIN = :MAIN AND SUB = :SUB"
        Try
            Dim cmdRead As New OracleCommand
            With cmdRead
                .Connection = mcnnMate
                .CommandText = strSQL
                .Parameters.AddWithValue("KAISYA", mudtSNAME(0).mintKAISYA)
                .Parameters.AddWithValue("MAIN", mudtSNAME(0).mintMAIN)
                .Parameters.AddWithValue("SUB", mudtSNAME(0).mlngSUB)
            End With
            Dim drdRead As OracleDataReader = cmdRead.ExecuteReader()
            ' Only the first matching row is used, and with no row the earlier VALUE1 and VALUE2
            ' stay in place and the result is False.
            If drdRead.Read() Then
                mudtSNAME(0).mdecVALUE1 = CDec(drdRead("VALUE1"))
                mudtSNAME(0).mdecVALUE2 = CDec(drdRead("VALUE2"))
                blnRtn = True
            End If
            drdRead.Close()
        Catch ex As Exception
            ' A failure is logged and returns False, the same result as a missing row.
            mobjcommDB.psbログ出力ERR("clsSNAME", strSQL, ex)
        End Try
        Return blnRtn
    End Function

End Class
