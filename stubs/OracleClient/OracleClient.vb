' 代替品（スタンドイン）: System.Data.OracleClient（Oracle の ADO.NET プロバイダー）の代わり。
' 本物は Oracle サーバーと Oracle 自身のクライアントライブラリを要するので、ここでは同じ名前空間に
' このプログラムが呼ぶメンバーだけを置き、すべての文を MySqlConnector で MariaDB（SQL_MODE=ORACLE）へ渡す。
' NVL・ROWNUM・順序・DUAL・TO_CHAR・SYSDATE は MariaDB 自身のもの。ここで補うのは MariaDB に無い分だけ:
'   ・文中の全角空白（U+3000）は空白として扱う
'   ・Oracle の外部結合記号 (+) を同じ意味の LEFT JOIN にする
'   ・:名前 のプレースホルダーにコマンドのパラメータを結び付ける
'   ・接続に保留中のトランザクションがある間は、そのトランザクションを持つコマンドしか実行しない
'     （コミット・ロールバック済みのトランザクションはもうコマンドのものとは数えない）
Imports System.Text
Imports System.Text.RegularExpressions
Imports MySqlConnector

Namespace System.Data.OracleClient

    Public Class OracleConnection
        Public Property ConnectionString As String
        Friend mobjMySql As MySqlConnection
        Friend mtrnPending As OracleTransaction

        Public Sub New()
        End Sub

        Public Sub New(ByVal strConnectionString As String)
            ConnectionString = strConnectionString
        End Sub

        Public Sub Open()
            mobjMySql = New MySqlConnection(ConnectionString)
            mobjMySql.Open()
            Using cmd As New MySqlCommand("SET SESSION sql_mode = 'ORACLE'", mobjMySql)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Public Sub Close()
            If mobjMySql IsNot Nothing Then
                mobjMySql.Close()
            End If
            mtrnPending = Nothing
        End Sub

        ''' <summary>
        ''' Called before Open, mobjMySql is Nothing and this throws NullReferenceException, whereas
        ''' the library throws InvalidOperationException for a connection that is not open.
        ''' </summary>
        Public Function BeginTransaction() As OracleTransaction
            mtrnPending = New OracleTransaction(Me, mobjMySql.BeginTransaction())
            Return mtrnPending
        End Function
    End Class

    Public Class OracleTransaction
        Private ReadOnly mcnnOwner As OracleConnection
        Friend ReadOnly mtrnMySql As MySqlTransaction

        Friend Sub New(ByVal cnnOwner As OracleConnection, ByVal trnMySql As MySqlTransaction)
            mcnnOwner = cnnOwner
            mtrnMySql = trnMySql
        End Sub

        Public Sub Commit()
            mtrnMySql.Commit()
            mcnnOwner.mtrnPending = Nothing
        End Sub

        Public Sub Rollback()
            mtrnMySql.Rollback()
            mcnnOwner.mtrnPending = Nothing
        End Sub
    End Class

    Public Class OracleParameterCollection
        Friend ReadOnly mlstParam As New List(Of KeyValuePair(Of String, Object))

        ''' <summary>
        ''' Nothing is returned here, whereas the library's AddWithValue returns the new
        ''' OracleParameter. The name and value are only queued, and fncMySqlCommand later turns a
        ''' leading colon into @ when it builds the MySqlCommand.
        ''' </summary>
        Public Sub AddWithValue(ByVal strName As String, ByVal objValue As Object)
            mlstParam.Add(New KeyValuePair(Of String, Object)(strName, objValue))
        End Sub
    End Class

    Public Class OracleCommand
        Public Property CommandText As String
        Public Property Connection As OracleConnection
        Public Property Transaction As OracleTransaction
        ''' <summary>
        ''' The value is stored but never passed on, because fncMySqlCommand does not copy it.
        ''' StoredProcedure is therefore sent as plain SQL text, whereas the library's OracleCommand
        ''' runs the named procedure.
        ''' </summary>
        Public Property CommandType As CommandType = CommandType.Text
        Public ReadOnly Property Parameters As New OracleParameterCollection

        Public Function ExecuteNonQuery() As Integer
            Using cmd As MySqlCommand = fncMySqlCommand()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteReader() As OracleDataReader
            Return New OracleDataReader(fncMySqlCommand().ExecuteReader())
        End Function

        Private Function fncMySqlCommand() As MySqlCommand
            Dim trnPending As OracleTransaction = Connection.mtrnPending
            If trnPending IsNot Nothing AndAlso trnPending IsNot Transaction Then
                Throw New InvalidOperationException("接続に保留中のトランザクションがある間は、コマンドの Transaction にそれを設定してください。")
            End If
            Dim cmd As New MySqlCommand(fncSQL変換(CommandText), Connection.mobjMySql)
            If trnPending IsNot Nothing Then
                cmd.Transaction = trnPending.mtrnMySql
            End If
            For Each kvp As KeyValuePair(Of String, Object) In Parameters.mlstParam
                cmd.Parameters.AddWithValue("@" & kvp.Key.TrimStart(":"c), kvp.Value)
            Next
            Return cmd
        End Function

        ''' <summary>
        ''' 文字列リテラルの外で、全角空白を空白に、:名前 を @名前 にし、(+) があれば LEFT JOIN に書き換える。
        ''' </summary>
        Friend Shared Function fncSQL変換(ByVal strSQL As String) As String
            Dim sb As New StringBuilder(strSQL.Length)
            Dim blnQuote As Boolean = False
            For i As Integer = 0 To strSQL.Length - 1
                Dim c As Char = strSQL(i)
                If c = "'"c Then
                    blnQuote = Not blnQuote
                ElseIf Not blnQuote Then
                    If c = ChrW(&H3000) Then
                        c = " "c
                    ElseIf c = ":"c AndAlso i + 1 < strSQL.Length AndAlso Char.IsLetter(strSQL(i + 1)) Then
                        c = "@"c
                    End If
                End If
                sb.Append(c)
            Next
            Dim strRtn As String = sb.ToString()
            If strRtn.Contains("(+)") Then
                strRtn = fnc外部結合(strRtn)
            End If
            Return strRtn
        End Function

        ''' <summary>
        ''' FROM A , C , D WHERE ... AND A.x = C.y(+) を FROM A LEFT JOIN C ON A.x = C.y WHERE ... にする。
        ''' (+) の付いた別名の条件はその表の ON へ移り、残りの条件は WHERE に残る。
        ''' </summary>
        Private Shared Function fnc外部結合(ByVal strSQL As String) As String
            ' 括弧と文字列の中を伏せた写しで、最上位の FROM・WHERE・カンマ・AND の位置を探す
            Dim strMask As String = fnc伏せ字(strSQL)
            Dim mchFrom As Match = Regex.Match(strMask, "\bFROM\b", RegexOptions.IgnoreCase)
            Dim mchWhere As Match = Regex.Match(strMask, "\bWHERE\b", RegexOptions.IgnoreCase)
            If Not mchFrom.Success OrElse Not mchWhere.Success Then
                Return strSQL
            End If
            Dim intFrom As Integer = mchFrom.Index + mchFrom.Length
            Dim lstTable As List(Of String) = fnc分割(strSQL, strMask, intFrom, mchWhere.Index, ",")
            Dim lstCond As List(Of String) = fnc分割(strSQL, strMask, mchWhere.Index + mchWhere.Length, strSQL.Length, "\bAND\b")

            Dim dicOn As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
            Dim lstWhere As New List(Of String)
            For Each strCond As String In lstCond
                Dim mch As Match = Regex.Match(strCond, "(\w+)\s*\.\s*\w+\s*\(\+\)")
                If mch.Success Then
                    If Not dicOn.ContainsKey(mch.Groups(1).Value) Then
                        dicOn(mch.Groups(1).Value) = New List(Of String)
                    End If
                    dicOn(mch.Groups(1).Value).Add(strCond.Replace("(+)", ""))
                Else
                    lstWhere.Add(strCond)
                End If
            Next

            Dim lstInner As New List(Of String)
            Dim sbOuter As New StringBuilder
            For Each strTable As String In lstTable
                Dim strAlias As String = Regex.Match(strTable, "(\w+)\s*$").Groups(1).Value
                If dicOn.ContainsKey(strAlias) Then
                    sbOuter.Append(" LEFT JOIN " & strTable & " ON " & String.Join(" AND ", dicOn(strAlias)))
                Else
                    lstInner.Add(strTable)
                End If
            Next
            Return strSQL.Substring(0, intFrom) & " " & String.Join(" CROSS JOIN ", lstInner) & sbOuter.ToString() & _
                   " WHERE " & String.Join(" AND ", lstWhere)
        End Function

        Private Shared Function fnc伏せ字(ByVal strSQL As String) As String
            Dim sb As New StringBuilder(strSQL)
            Dim intDepth As Integer = 0
            Dim blnQuote As Boolean = False
            For i As Integer = 0 To strSQL.Length - 1
                If strSQL(i) = "'"c Then
                    blnQuote = Not blnQuote
                ElseIf Not blnQuote AndAlso strSQL(i) = "("c Then
                    intDepth += 1
                End If
                If intDepth > 0 OrElse blnQuote OrElse strSQL(i) = "'"c Then
                    sb(i) = "_"c
                End If
                If Not blnQuote AndAlso strSQL(i) = ")"c Then
                    intDepth -= 1
                End If
            Next
            Return sb.ToString()
        End Function

        Private Shared Function fnc分割(ByVal strSQL As String, ByVal strMask As String, ByVal intStart As Integer, _
                                        ByVal intEnd As Integer, ByVal strPattern As String) As List(Of String)
            Dim lstRtn As New List(Of String)
            Dim intPos As Integer = intStart
            For Each mch As Match In Regex.Matches(strMask.Substring(intStart, intEnd - intStart), strPattern, RegexOptions.IgnoreCase)
                lstRtn.Add(strSQL.Substring(intPos, intStart + mch.Index - intPos))
                intPos = intStart + mch.Index + mch.Length
            Next
            lstRtn.Add(strSQL.Substring(intPos, intEnd - intPos))
            Return lstRtn
        End Function
    End Class

    ''' <summary>
    ''' MySqlConnector の読み取りをそのまま渡す。DataTable.Load に渡せるよう DbDataReader を継承する。
    ''' </summary>
    Public Class OracleDataReader
        Inherits Common.DbDataReader
        Private ReadOnly mdrdMySql As MySqlDataReader

        Friend Sub New(ByVal drdMySql As MySqlDataReader)
            mdrdMySql = drdMySql
        End Sub

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return mdrdMySql.Depth
            End Get
        End Property
        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return mdrdMySql.FieldCount
            End Get
        End Property
        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return mdrdMySql.HasRows
            End Get
        End Property
        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return mdrdMySql.IsClosed
            End Get
        End Property
        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return mdrdMySql.RecordsAffected
            End Get
        End Property
        ''' <summary>
        ''' Values come back with the types MySqlConnector picks for the MariaDB column, such as
        ''' Int32 or Int64 for integer columns, whereas the library's OracleDataReader returns
        ''' Decimal for an Oracle NUMBER column.
        ''' </summary>
        Default Public Overrides ReadOnly Property Item(ByVal ordinal As Integer) As Object
            Get
                Return mdrdMySql(ordinal)
            End Get
        End Property
        Default Public Overrides ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return mdrdMySql(name)
            End Get
        End Property

        Public Overrides Sub Close()
            mdrdMySql.Close()
        End Sub
        Public Overrides Function Read() As Boolean
            Return mdrdMySql.Read()
        End Function
        Public Overrides Function NextResult() As Boolean
            Return mdrdMySql.NextResult()
        End Function
        Public Overrides Function GetSchemaTable() As DataTable
            Return mdrdMySql.GetSchemaTable()
        End Function
        Public Overrides Function GetBoolean(ByVal ordinal As Integer) As Boolean
            Return mdrdMySql.GetBoolean(ordinal)
        End Function
        Public Overrides Function GetByte(ByVal ordinal As Integer) As Byte
            Return mdrdMySql.GetByte(ordinal)
        End Function
        Public Overrides Function GetBytes(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer() As Byte, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
            Return mdrdMySql.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function
        Public Overrides Function GetChar(ByVal ordinal As Integer) As Char
            Return mdrdMySql.GetChar(ordinal)
        End Function
        Public Overrides Function GetChars(ByVal ordinal As Integer, ByVal dataOffset As Long, ByVal buffer() As Char, ByVal bufferOffset As Integer, ByVal length As Integer) As Long
            Return mdrdMySql.GetChars(ordinal, dataOffset, buffer, bufferOffset, length)
        End Function
        Public Overrides Function GetDataTypeName(ByVal ordinal As Integer) As String
            Return mdrdMySql.GetDataTypeName(ordinal)
        End Function
        Public Overrides Function GetDateTime(ByVal ordinal As Integer) As Date
            Return mdrdMySql.GetDateTime(ordinal)
        End Function
        Public Overrides Function GetDecimal(ByVal ordinal As Integer) As Decimal
            Return mdrdMySql.GetDecimal(ordinal)
        End Function
        Public Overrides Function GetDouble(ByVal ordinal As Integer) As Double
            Return mdrdMySql.GetDouble(ordinal)
        End Function
        Public Overrides Function GetEnumerator() As IEnumerator
            Return mdrdMySql.GetEnumerator()
        End Function
        Public Overrides Function GetFieldType(ByVal ordinal As Integer) As Type
            Return mdrdMySql.GetFieldType(ordinal)
        End Function
        Public Overrides Function GetFloat(ByVal ordinal As Integer) As Single
            Return mdrdMySql.GetFloat(ordinal)
        End Function
        Public Overrides Function GetGuid(ByVal ordinal As Integer) As Guid
            Return mdrdMySql.GetGuid(ordinal)
        End Function
        Public Overrides Function GetInt16(ByVal ordinal As Integer) As Short
            Return mdrdMySql.GetInt16(ordinal)
        End Function
        Public Overrides Function GetInt32(ByVal ordinal As Integer) As Integer
            Return mdrdMySql.GetInt32(ordinal)
        End Function
        Public Overrides Function GetInt64(ByVal ordinal As Integer) As Long
            Return mdrdMySql.GetInt64(ordinal)
        End Function
        Public Overrides Function GetName(ByVal ordinal As Integer) As String
            Return mdrdMySql.GetName(ordinal)
        End Function
        Public Overrides Function GetOrdinal(ByVal name As String) As Integer
            Return mdrdMySql.GetOrdinal(name)
        End Function
        Public Overrides Function GetString(ByVal ordinal As Integer) As String
            Return mdrdMySql.GetString(ordinal)
        End Function
        Public Overrides Function GetValue(ByVal ordinal As Integer) As Object
            Return mdrdMySql.GetValue(ordinal)
        End Function
        Public Overrides Function GetValues(ByVal values() As Object) As Integer
            Return mdrdMySql.GetValues(values)
        End Function
        Public Overrides Function IsDBNull(ByVal ordinal As Integer) As Boolean
            Return mdrdMySql.IsDBNull(ordinal)
        End Function
    End Class

End Namespace
