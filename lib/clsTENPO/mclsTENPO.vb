Imports System.Data.OracleClient

''' <summary>
''' 店舗マスター（TENPO）: 会社・店舗で一行。
''' </summary>
Public Class mclsTENPO

    Public mcnnMate As OracleConnection
    Public mobjcommDB As clsCommDB.mclsCommDB
    ''' <summary>
    ''' Declared without elements, so the caller must ReDim it before fnc店舗_get. Otherwise the
    ''' access inside the Try fails, is logged and gives False.
    ''' </summary>
    Public mudtTENPO() As Data_TENPO

    Public Structure Data_TENPO
        Dim mintKAISYA As Integer
        Dim mintCD As Integer
        Dim mintTANA_DATE As Integer   '棚卸日
    End Structure

    ''' <summary>
    ''' mudtTENPO(0) の会社・店舗の行を読み、棚卸日を入れる。行があれば True。
    ''' </summary>
    Public Function fnc店舗_get() As Boolean
        Dim blnRtn As Boolean = False
        ' A null stocktaking date reads as 0.
        Dim strSQL As String = "SELECT NVL(TANA_DATE, 0) AS TANA_DATE FROM TENPO WHERE KAISYA = :KAISYA AND CD = :CD"
        Try
            Dim cmdRead As New OracleCommand
            With cmdRead
                .Connection = mcnnMate
                .CommandText = strSQL
                .Parameters.AddWithValue("KAISYA", mudtTENPO(0).mintKAISYA)
                .Parameters.AddWithValue("CD", mudtTENPO(0).mintCD)
            End With
            Dim drdRead As OracleDataReader = cmdRead.ExecuteReader()
            ' With no row, the earlier mintTANA_DATE is kept and the result stays False.
            If drdRead.Read() Then
                mudtTENPO(0).mintTANA_DATE = CInt(drdRead("TANA_DATE"))
                blnRtn = True
            End If
            drdRead.Close()
        Catch ex As Exception
            ' An error is logged and looks the same to the caller as a missing store.
            mobjcommDB.psbログ出力ERR("clsTENPO", strSQL, ex)
        End Try
        Return blnRtn
    End Function

End Class
