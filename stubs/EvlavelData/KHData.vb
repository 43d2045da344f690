' Stand-in for the maker's EvlavelData library (the case database layer; SQL Server behind it can't be had here).
' KHData runs the callers' SQL and the stand-in stored procedures on a SQLite file named by the environment variable
' EVLAVEL_DATABASE. The file is reached as [dbo] (an in-memory connection ATTACHes it), [sys].[objects] lists its
' tables and procedures. A missing file is created from Schema\*.sql beside this dll (file-name order); blocks
'     -- PROCEDURE name @Param1 @Param2 ...
'     <SQLite statements using @Param1 ...>
'     -- END
' in those files are the bodies of the procedures (the @names on the header line give the order of positional
' arguments). A string argument holding XML is also handed to the body flattened (see XmlParams).
' Errors: the constructor records a failed connection in KHErrorCode/KHError (1); a failed statement is recorded (2)
' and the exception is thrown on to the caller, as a database error would be. The row-cursor members
' (GetSQLTable, RunSQLCommand) answer False instead of throwing.
Imports System.Data.Common
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite

Namespace EvlavelData

    Public Class KHData
        Implements IDisposable

        Private Shared ReadOnly moLock As New Object
        Private Shared moProcs As Dictionary(Of String, String()) ' name -> {body, param1, param2, ...}
        Private Shared msSchema As String
        Private Shared ReadOnly moCall As New Regex("^\s*(EXEC(UTE)?\s+)?(\[?dbo\]?\s*\.\s*)?\[?(\w+)\]?(\s+(.*?))?\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Private Shared ReadOnly moArg As New Regex("\G\s*(@(\w+)\s*=\s*)?(N?'((?:[^']|'')*)'|[^,]+?)\s*(,|$)", RegexOptions.Singleline)

        Private moConn As SqliteConnection
        Private msFile As String
        Private mnError As Integer
        Private msError As String = ""
        Private msApplication As String = ""
        Private moCursor As DataTable
        Private mnRow As Integer

        Public Property CurrentHandlerCode As String = ""

        Shared Sub New()
            SQLitePCL.Batteries_V2.Init()
        End Sub

        Public Sub New()
            Try
                msFile = Environment.GetEnvironmentVariable("EVLAVEL_DATABASE")
                If String.IsNullOrEmpty(msFile) Then Throw New InvalidOperationException("EVLAVEL_DATABASE names no database file.")
                Connect()
            Catch ex As Exception
                mnError = 1
                msError = ex.Message
            End Try
        End Sub

#Region "State"
        Public Function KHErrorCode() As Integer
            Return mnError
        End Function
        Public Function KHError() As String
            Return msError
        End Function
        Public Function UsableConnection() As Boolean
            Return mnError <> 1 AndAlso moConn IsNot Nothing
        End Function
        Public Function ConnectionIsOpen() As Boolean
            Return moConn IsNot Nothing AndAlso moConn.State = ConnectionState.Open
        End Function
        Public Sub CloseConnection()
            If moConn IsNot Nothing Then moConn.Close()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            If moConn IsNot Nothing Then moConn.Dispose()
            moConn = Nothing
        End Sub
        Public Sub ApplicationName(ByVal sName As String)
            msApplication = sName
        End Sub
        ''' <summary>The Windows user signed in (the handlers table's logon column).</summary>
        Public ReadOnly Property CurrentLogon As String
            Get
                Return Environment.UserName
            End Get
        End Property
        Public Function EvlavelConsole() As String
            Return msApplication & " on " & Environment.MachineName
        End Function
        Public Function EvlavelExePath() As String
            Return AppDomain.CurrentDomain.BaseDirectory.TrimEnd("\"c, "/"c)
        End Function
        Public Function EvlavelServer() As String
            Return "SQLite " & SQLitePCL.raw.sqlite3_libversion().utf8_to_string()
        End Function
        Public Function EvlavelDatabase() As String
            Return msFile
        End Function
#End Region

#Region "Statements and procedures"
        Public Function FillDataSetFromStatementWithoutTransaction(ByVal StatementText As String, Optional ByVal WithTransaction As Boolean = False) As DataSet
            Return CType(Run(StatementText, Nothing, 0, WithTransaction), DataSet)
        End Function
        Public Function FillDataSetWithoutTransaction(ByVal sText As String, ByVal ParamArray Params() As DbParameter) As DataSet
            Return CType(Run(sText, Params, 0, False), DataSet)
        End Function
        Public Function FillDataSetWithoutTransaction(ByVal sText As String, ByVal Params() As DbParameter, ByVal bStoredProcedure As Boolean) As DataSet
            Return CType(Run(sText, Params, 0, False), DataSet)
        End Function
        Public Function FillDataSet(ByVal sText As String, ByVal Params() As DbParameter) As DataSet
            Return CType(Run(sText, Params, 0, True), DataSet)
        End Function
        Public Sub ExecuteNonQuery(ByVal NonQueryText As String, ByVal Params() As DbParameter, Optional ByVal bStoredProcedure As Boolean = True)
            Run(NonQueryText, Params, 1, True)
        End Sub
        Public Function ExecuteScalar(ByVal sText As String, ByVal Params() As DbParameter, Optional ByVal bStoredProcedure As Boolean = True) As Object
            Return Run(sText, Params, 2, True)
        End Function
        Public Sub ExecuteStatement(ByVal StatementText As String, Optional ByVal WithTransaction As Boolean = False)
            Run(StatementText, Nothing, 1, WithTransaction)
        End Sub
#End Region

#Region "Row cursor"
        Public Function GetSQLTable(ByVal sSQL As String) As Boolean
            Try
                Dim oDS As DataSet = CType(Run(sSQL, Nothing, 0, False), DataSet)
                moCursor = If(oDS.Tables.Count > 0, oDS.Tables(0), New DataTable)
                mnRow = 0
                Return True
            Catch
                moCursor = Nothing
                Return False
            End Try
        End Function
        Public Function ReadFirst() As Boolean
            mnRow = 0
            Return moCursor IsNot Nothing AndAlso moCursor.Rows.Count > 0
        End Function
        Public Function ReadNext() As Boolean
            mnRow += 1
            Return moCursor IsNot Nothing AndAlso mnRow < moCursor.Rows.Count
        End Function
        Public Function RowItemString(ByVal sColumn As String) As String
            If moCursor Is Nothing OrElse mnRow >= moCursor.Rows.Count Then Return ""
            Return If(IsDBNull(moCursor.Rows(mnRow)(sColumn)), "", moCursor.Rows(mnRow)(sColumn).ToString())
        End Function
        Public Function RunSQLCommand(ByVal sSQL As String) As Boolean
            Try
                Run(sSQL, Nothing, 1, True)
                Return True
            Catch
                Return False
            End Try
        End Function
#End Region

#Region "Engine"
        ''' <summary>Opens the in-memory connection, attaches the file as dbo and fills sys.objects.</summary>
        Private Sub Connect()
            LoadSchema(msFile)
            moConn = New SqliteConnection("Data Source=:memory:")
            moConn.Open()
            moConn.CreateFunction("GETDATE", Function() DateTime.Now)
            moConn.CreateFunction("GETUTCDATE", Function() DateTime.UtcNow)
            moConn.CreateFunction("CONCAT", Function(a As Object()) String.Concat(Array.ConvertAll(a, Function(o) If(IsDBNull(o), "", o.ToString()))))
            moConn.CreateFunction("LEN", Function(s As String) If(s Is Nothing, CType(Nothing, Integer?), s.TrimEnd(" "c).Length))
            ' Views also get type 'U' here, where SQL Server's sys.objects marks them 'V'. This
            ' table has only name and type, so a query on other sys.objects columns such as
            ' object_id fails here.
            Dim sSQL As String = "ATTACH DATABASE @f AS dbo; ATTACH DATABASE ':memory:' AS sys; CREATE TABLE sys.objects(name TEXT COLLATE NOCASE, type TEXT);" &
                "INSERT INTO sys.objects SELECT name, 'U' FROM dbo.sqlite_master WHERE type IN ('table', 'view');"
            For Each sName As String In moProcs.Keys
                sSQL &= "INSERT INTO sys.objects VALUES ('" & sName & "', 'P');"
            Next
            Using oCmd As New SqliteCommand(sSQL, moConn)
                oCmd.Parameters.AddWithValue("@f", msFile)
                oCmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>Reads Schema\*.sql once; creates the database file when it does not exist.</summary>
        Private Shared Sub LoadSchema(ByVal sFile As String)
            SyncLock moLock
                If moProcs Is Nothing Then
                    Dim oProcs As New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
                    Dim oSchema As New Text.StringBuilder, oBody As Text.StringBuilder = Nothing, oHead As String() = Nothing
                    Dim sDir As String = Path.Combine(Path.GetDirectoryName(New Uri(GetType(KHData).Assembly.CodeBase).LocalPath), "Schema")
                    Dim sFiles As String() = If(Directory.Exists(sDir), Directory.GetFiles(sDir, "*.sql"), New String() {})
                    Array.Sort(sFiles, StringComparer.Ordinal)
                    For Each sSqlFile As String In sFiles
                        For Each sLine As String In File.ReadAllLines(sSqlFile)
                            Dim oM As Match = Regex.Match(sLine, "^\s*--\s*PROCEDURE\s+(\w+)(.*)$", RegexOptions.IgnoreCase)
                            If oM.Success Then
                                oHead = (oM.Groups(1).Value & " " & oM.Groups(2).Value.Replace("@", " ").Replace(",", " ")).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                                oBody = New Text.StringBuilder
                            ElseIf oBody IsNot Nothing AndAlso Regex.IsMatch(sLine, "^\s*--\s*END\s*$", RegexOptions.IgnoreCase) Then
                                oProcs(oHead(0)) = oHead
                                oHead(0) = oBody.ToString()
                                oBody = Nothing
                            ElseIf oBody IsNot Nothing Then
                                oBody.AppendLine(sLine)
                            Else
                                oSchema.AppendLine(sLine)
                            End If
                        Next
                    Next
                    msSchema = oSchema.ToString()
                    moProcs = oProcs
                End If
                If Not File.Exists(sFile) Then
                    Using oConn As New SqliteConnection("Data Source=" & sFile)
                        oConn.Open()
                        Using oCmd As New SqliteCommand(msSchema, oConn)
                            oCmd.ExecuteNonQuery()
                        End Using
                    End Using
                End If
            End SyncLock
        End Sub

        ''' <summary>Runs a statement, or a procedure call (a name with parameters, or EXEC/name text with arguments).
        ''' nMode: 0 DataSet, 1 non-query, 2 scalar.</summary>
        Private Function Run(ByVal sText As String, ByVal oParams() As DbParameter, ByVal nMode As Integer, ByVal bTransaction As Boolean) As Object
            Dim oTrans As SqliteTransaction = Nothing
            Try
                If moConn Is Nothing OrElse moConn.State <> ConnectionState.Open Then Connect()
                Dim oValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                Dim sSQL As String = sText
                Dim oM As Match = moCall.Match(sText)
                If oM.Success AndAlso (moProcs.ContainsKey(oM.Groups(4).Value) OrElse oM.Groups(1).Success OrElse Not oM.Groups(5).Success) Then
                    ' A procedure call: arguments by position (text or unnamed parameters) or by name.
                    Dim oProc As String() = Nothing
                    If Not moProcs.TryGetValue(oM.Groups(4).Value, oProc) Then Throw New InvalidOperationException("Could not find stored procedure '" & oM.Groups(4).Value & "'.")
                    sSQL = oProc(0)
                    Dim nPos As Integer = 1
                    For Each oA As Match In moArg.Matches(oM.Groups(6).Value)
                        If oA.Length = 0 Then Exit For
                        Dim sVal As String = oA.Groups(3).Value
                        Dim nNum As Double
                        ' Unlike SQL Server, which reads 1.0 as a decimal, a literal with a whole
                        ' value becomes a Long here (1.0 gives 1); other numbers stay Double and
                        ' are never Decimal.
                        Dim oVal As Object = If(oA.Groups(4).Success, oA.Groups(4).Value.Replace("''", "'"),
                            If(sVal.Equals("NULL", StringComparison.OrdinalIgnoreCase), DBNull.Value,
                            If(Double.TryParse(sVal, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, nNum),
                               If(nNum = Math.Floor(nNum), CObj(CLng(nNum)), nNum), CObj(sVal))))
                        If oA.Groups(2).Success Then
                            oValues(oA.Groups(2).Value) = oVal
                        ElseIf nPos < oProc.Length Then
                            oValues(oProc(nPos)) = oVal
                        End If
                        nPos += 1
                    Next
                    If oParams IsNot Nothing Then
                        For i As Integer = 0 To oParams.Length - 1
                            Dim sName As String = If(oParams(i).ParameterName, "").TrimStart("@"c)
                            If sName = "" AndAlso i + 1 < oProc.Length Then sName = oProc(i + 1)
                            If sName <> "" Then oValues(sName) = oParams(i).Value
                        Next
                    End If
                    For Each sKey As String In New List(Of String)(oValues.Keys)
                        Dim s As String = TryCast(oValues(sKey), String)
                        If s IsNot Nothing AndAlso s.TrimStart().StartsWith("<") Then XmlParams(s, oValues)
                    Next
                ElseIf oParams IsNot Nothing Then
                    For Each oP As DbParameter In oParams
                        oValues(If(oP.ParameterName, "").TrimStart("@"c)) = oP.Value
                    Next
                End If
                sSQL = Regex.Replace(sSQL, "\bISNULL\s*\(", "IFNULL(", RegexOptions.IgnoreCase)

                If bTransaction Then oTrans = moConn.BeginTransaction()
                Using oCmd As New SqliteCommand(sSQL, moConn, oTrans)
                    ' Every @name in the text is bound, with NULL where no value was given. A
                    ' missing procedure argument or an undeclared variable therefore runs as NULL
                    ' here, where SQL Server raises an error.
                    For Each sName As String In Regex.Matches(sSQL, "@(\w+)").Cast(Of Match).Select(Function(x) x.Groups(1).Value).Distinct(StringComparer.OrdinalIgnoreCase)
                        Dim oVal As Object = Nothing
                        oValues.TryGetValue(sName, oVal)
                        oCmd.Parameters.AddWithValue("@" & sName, If(oVal, DBNull.Value))
                    Next
                    Dim oResult As Object
                    If nMode = 1 Then
                        oResult = oCmd.ExecuteNonQuery()
                    ElseIf nMode = 2 Then
                        oResult = oCmd.ExecuteScalar()
                    Else
                        Dim oDS As New DataSet
                        Dim oBits As New HashSet(Of String)(Regex.Matches(sSQL, "AS\s+BIT\s*\)\s*AS\s+\[?(\w+)", RegexOptions.IgnoreCase).Cast(Of Match).Select(Function(x) x.Groups(1).Value), StringComparer.OrdinalIgnoreCase)
                        Using oRd As SqliteDataReader = oCmd.ExecuteReader()
                            Do
                                If oRd.FieldCount > 0 Then oDS.Tables.Add(ReadTable(oRd, oBits))
                            Loop While oRd.NextResult()
                        End Using
                        oResult = oDS
                    End If
                    If oTrans IsNot Nothing Then oTrans.Commit()
                    Return oResult
                End Using
            Catch ex As Exception
                If oTrans IsNot Nothing Then
                    Try
                        oTrans.Rollback()
                    Catch
                    End Try
                End If
                mnError = 2
                msError = ex.Message
                Throw
            Finally
                If oTrans IsNot Nothing Then oTrans.Dispose()
            End Try
        End Function

        ''' <summary>Flattens an XML argument for the procedure body (SQLite reads no XML): the root's attributes
        ''' become @attribute; the elements with attributes become JSON arrays named after the element, one object per
        ''' element with its attributes (and "text": its text), read in SQL with json_each(@element).</summary>
        Private Shared Sub XmlParams(ByVal sXml As String, ByVal oValues As Dictionary(Of String, Object))
            Dim oX As XElement
            Try
                oX = XElement.Parse(sXml)
            Catch
                Return
            End Try
            For Each oA As XAttribute In oX.Attributes()
                If Not oValues.ContainsKey(oA.Name.LocalName) Then oValues(oA.Name.LocalName) = oA.Value
            Next
            Dim oLists As New Dictionary(Of String, List(Of String))
            For Each oE As XElement In oX.Descendants().Where(Function(x) x.HasAttributes)
                Dim sObj As String = String.Join(",", oE.Attributes().Select(Function(a) Json(a.Name.LocalName) & ":" & Json(a.Value)))
                If Not oE.HasElements AndAlso oE.Value <> "" Then sObj &= ",""text"":" & Json(oE.Value)
                If Not oLists.ContainsKey(oE.Name.LocalName) Then oLists(oE.Name.LocalName) = New List(Of String)
                oLists(oE.Name.LocalName).Add("{" & sObj & "}")
            Next
            For Each oL As KeyValuePair(Of String, List(Of String)) In oLists
                oValues(oL.Key) = "[" & String.Join(",", oL.Value) & "]"
            Next
        End Sub
        Private Shared Function Json(ByVal s As String) As String
            Return """" & s.Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t") & """"
        End Function

        ''' <summary>One result as a DataTable; columns declared BIT/INT/DATETIME/VARBINARY get those types, and so do
        ''' the columns named in oBits (written "CAST(... AS BIT) AS [Name]", Boolean as on SQL Server).</summary>
        Private Shared Function ReadTable(ByVal oRd As SqliteDataReader, ByVal oBits As HashSet(Of String)) As DataTable
            Dim oDT As New DataTable
            Dim oTypes(oRd.FieldCount - 1) As Type
            For i As Integer = 0 To oRd.FieldCount - 1
                Select Case If(oBits.Contains(oRd.GetName(i)), "BIT", oRd.GetDataTypeName(i).ToUpperInvariant())
                    Case "BIT", "BOOLEAN" : oTypes(i) = GetType(Boolean)
                    Case "INT", "SMALLINT", "TINYINT" : oTypes(i) = GetType(Integer)
                    Case "DATETIME", "DATE", "SMALLDATETIME" : oTypes(i) = GetType(DateTime)
                    Case "VARBINARY", "IMAGE" : oTypes(i) = GetType(Byte())
                    ' Text, BIGINT, REAL and other such columns stay Object here and hold the
                    ' Int64, Double, String or byte array that SQLite returns. A SQL Server fill
                    ' types each column instead, for example String for NVARCHAR and Decimal for
                    ' DECIMAL.
                    Case Else : oTypes(i) = GetType(Object)
                End Select
                Dim sName As String = oRd.GetName(i), n As Integer = 1
                While oDT.Columns.Contains(sName)
                    sName = oRd.GetName(i) & n
                    n += 1
                End While
                oDT.Columns.Add(sName, oTypes(i))
            Next
            While oRd.Read()
                Dim oRow(oRd.FieldCount - 1) As Object
                For i As Integer = 0 To oRd.FieldCount - 1
                    If oRd.IsDBNull(i) Then
                        oRow(i) = DBNull.Value
                    ElseIf oTypes(i) Is GetType(Boolean) Then
                        oRow(i) = Convert.ToInt64(oRd.GetValue(i)) <> 0
                    ElseIf oTypes(i) Is GetType(Integer) Then
                        oRow(i) = Convert.ToInt32(oRd.GetValue(i))
                    ElseIf oTypes(i) Is GetType(DateTime) Then
                        oRow(i) = oRd.GetDateTime(i)
                    Else
                        oRow(i) = oRd.GetValue(i)
                    End If
                Next
                oDT.Rows.Add(oRow)
            End While
            Return oDT
        End Function
#End Region
    End Class

End Namespace
