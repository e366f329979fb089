Imports System.IO
Imports System.Xml.Linq
Imports System.Data.OracleClient

''' <summary>
''' 共通ＤＢ処理: 呼び出し側の接続、XML 設定、システム日付、採番、ログ出力。
''' </summary>
Public Class mclsCommDB

    ''' <summary>
    ''' The caller sets this to an already open connection, and nothing in this class opens or
    ''' closes it.
    ''' </summary>
    Public mcnnMate As OracleConnection
    ''' <summary>
    ''' The settings are loaded while mclsCommDB is constructed, so a missing clsCommDB.xml or a
    ''' missing element makes the construction itself throw.
    ''' </summary>
    Public Xml初期設定 As New clsXml初期設定
    Public mintSYSDATE As Integer
    Public mintSYSDATE_Time As Integer
    Public mintUritzSEQ_888 As Integer

    ''' <summary>
    ''' clsCommDB.xml（プログラムのフォルダー）から読む設定。
    ''' </summary>
    Public Class clsXml初期設定
        Public XmlMATE As Integer
        Public Xml会社 As Integer
        Public Xml履歴実行 As Boolean
        Public Xml端末 As String

        Public Sub New()
            Dim xmlDoc As XElement = XElement.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "clsCommDB.xml"))
            XmlMATE = CInt(xmlDoc.Element("MATE").Value)
            Xml会社 = CInt(xmlDoc.Element("会社").Value)
            ' Only the exact text 1 turns this on, so any other text, including 1 with spaces
            ' around it, gives False.
            Xml履歴実行 = (xmlDoc.Element("履歴実行").Value = "1")
            ' The value is kept as text, and Update_DENPR converts it with CInt when it filters by
            ' terminal.
            Xml端末 = xmlDoc.Element("端末").Value
        End Sub
    End Class

    ''' <summary>
    ''' データベースの SYSDATE を mintSYSDATE（yyyyMMdd）と mintSYSDATE_Time（HHmmss）に取る。
    ''' </summary>
    Public Function pfcGetSysdate() As Boolean
        Dim strSQL As String = "SELECT TO_CHAR(SYSDATE, 'YYYYMMDD') AS SDATE, TO_CHAR(SYSDATE, 'HH24MISS') AS STIME FROM DUAL"
        Dim drdRead As OracleDataReader = fnc読込(strSQL)
        If drdRead Is Nothing Then
            Return False
        End If
        ' A SELECT from DUAL yields one row, so the Read result is not checked before the columns
        ' are taken.
        drdRead.Read()
        mintSYSDATE = CInt(drdRead("SDATE"))
        mintSYSDATE_Time = CInt(drdRead("STIME"))
        drdRead.Close()
        Return True
    End Function

    ''' <summary>
    ''' モニター用順序 URITZSEQ_888 の次の番号を mintUritzSEQ_888 に取る。
    ''' </summary>
    Public Function pfcGetUritzSEQ_888() As Boolean
        Dim drdRead As OracleDataReader = fnc読込("SELECT URITZSEQ_888.NEXTVAL AS SEQ FROM DUAL")
        If drdRead Is Nothing Then
            Return False
        End If
        drdRead.Read()
        mintUritzSEQ_888 = CInt(drdRead("SEQ"))
        drdRead.Close()
        Return True
    End Function

    ''' <summary>
    ''' Returns an open reader that the caller must close, or Nothing after the error is logged, and
    ''' the command runs without a transaction.
    ''' </summary>
    Private Function fnc読込(ByVal strSQL As String) As OracleDataReader
        Try
            Dim cmdRead As New OracleCommand
            cmdRead.Connection = mcnnMate
            cmdRead.CommandText = strSQL
            Return cmdRead.ExecuteReader()
        Catch ex As Exception
            psbログ出力ERR("clsCommDB", strSQL, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' ログファイル（プログラムのフォルダーの clsCommDB.log）に日時付きで一行追記する。
    ''' </summary>
    Public Sub psbログ出力(ByVal strMSG As String)
        ' AppendAllText creates the log file when it does not exist, and each entry is the
        ' timestamp, a comma and the message on one line.
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "clsCommDB.log"), _
                           Format(Now, "yyyy/MM/dd HH:mm:ss") & " ," & strMSG & vbNewLine)
    End Sub

    ''' <summary>
    ''' Builds a comma-separated line that starts with ERR, then the program id and the SQL, and
    ''' adds the exception message when one is given.
    ''' </summary>
    Public Sub psbログ出力ERR(ByVal strPGMID As String, ByVal strSQL As String, Optional ByVal exErr As Exception = Nothing)
        If exErr Is Nothing Then
            psbログ出力("ERR ," & strPGMID & " ," & strSQL)
        Else
            psbログ出力("ERR ," & strPGMID & " ," & strSQL & " ," & exErr.Message)
        End If
    End Sub

End Class
