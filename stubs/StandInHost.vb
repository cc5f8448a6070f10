' Stand-in for the host program, which can't be had here: a plain host over one SQLite database
' file (Mono.Data.Sqlite) that lets the library's code run. Its business logic is not rebuilt:
' business methods of objects and stored procedures are only reported through the callback.
Imports System.Data
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions

Namespace Mellaria.SAF.StandInHost

    ''' <summary>The connection (ISAFConnect) over one SQLite database file.</summary>
    Public Class SqliteConnect
        Implements ISAFConnect

        Public ReadOnly Db As SqliteConnection
        Public Callback As ISAFCallback
        Private ReadOnly mUserID As Integer
        Private ReadOnly mParent As SqliteApplication

        Public Sub New(DatabaseFile As String, UserID As Integer, Optional Callback As ISAFCallback = Nothing)
            SqliteFunction.RegisterFunction(GetType(LeftFunction))
            Db = New SqliteConnection("Data Source=" & DatabaseFile & ";Version=3")
            Db.Open()
            ' The host database's column catalogue, as INFORMATION_SCHEMA.COLUMNS
            Using cmd = New SqliteCommand("ATTACH ':memory:' AS INFORMATION_SCHEMA; CREATE TABLE INFORMATION_SCHEMA.COLUMNS AS SELECT m.name AS TABLE_NAME, c.name AS COLUMN_NAME FROM sqlite_master m, pragma_table_info(m.name) c WHERE m.type IN ('table', 'view')", Db)
                ' The catalogue is a copy made as the connection opens and has only TABLE_NAME and
                ' COLUMN_NAME, so tables or views created later are not in it; SQL Server's
                ' INFORMATION_SCHEMA.COLUMNS view follows the current schema and has further
                ' columns such as DATA_TYPE.
                cmd.ExecuteNonQuery()
            End Using
            mUserID = UserID
            Me.Callback = If(Callback, New ConsoleCallback)
            mParent = New SqliteApplication(Me)
        End Sub

        Public ReadOnly Property Parent As ISAFApplication Implements ISAFConnect.Parent
            Get
                Return mParent
            End Get
        End Property

        Public ReadOnly Property UserID As Integer Implements ISAFConnect.UserID
            Get
                Return mUserID
            End Get
        End Property

        ''' <summary>Runs a statement of the library's T-SQL, rewritten for SQLite, with parameters @p0, @p1, ...</summary>
        Public Function Command(SQL As String, ParamArray Values() As Object) As SqliteCommand
            Dim cmd = New SqliteCommand(TSql.ToSqlite(SQL), Db)
            For i = 0 To Values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, ToDbValue(Values(i)))
            Next
            Return cmd
        End Function

        Public Function Scalar(SQL As String, ParamArray Values() As Object) As Object
            Using cmd = Command(SQL, Values)
                Dim v = cmd.ExecuteScalar()
                Return If(IsDBNull(v), Nothing, v)
            End Using
        End Function

        ''' <summary>Dates as the text SQLDate writes, booleans as 1 and 0, decimals as doubles.</summary>
        Public Shared Function ToDbValue(Value As Object) As Object
            If Value Is Nothing Then Return DBNull.Value
            If TypeOf Value Is Date Then Return SAFServFunctions.ToSQLDateText(CDate(Value), CDate(Value).TimeOfDay <> TimeSpan.Zero)
            If TypeOf Value Is Boolean Then Return If(CBool(Value), 1, 0)
            If TypeOf Value Is Decimal Then Return CDbl(Value)
            Return Value
        End Function

        Public Function GetOption(Optional ID As Object = Nothing, Optional Category As Object = Nothing, Optional Name As Object = Nothing, Optional [Default] As Object = Nothing, Optional Refresh As Boolean = False) As Object Implements ISAFConnect.GetOption
            Dim v = Scalar("SELECT OptValue FROM SAFOption WHERE Category=@p0 COLLATE NOCASE AND Name=@p1 COLLATE NOCASE", Category, Name)
            Return If(v, [Default])
        End Function

        ''' <summary>The user's value, then the company-wide row (IDSAFUser NULL), then the default.</summary>
        Public Function GetUserOption(Optional UserID As Object = Nothing, Optional Category As Object = Nothing, Optional Name As Object = Nothing, Optional [Default] As Object = Nothing, Optional Refresh As Boolean = False) As Object Implements ISAFConnect.GetUserOption
            Dim v As Object = Nothing
            If UserID IsNot Nothing AndAlso CInt(UserID) <> 0 Then
                v = Scalar("SELECT OptValue FROM SAFUserOption WHERE IDSAFUser=@p0 AND Category=@p1 COLLATE NOCASE AND Name=@p2 COLLATE NOCASE", UserID, Category, Name)
            End If
            If v Is Nothing Then v = Scalar("SELECT OptValue FROM SAFUserOption WHERE IDSAFUser IS NULL AND Category=@p0 COLLATE NOCASE AND Name=@p1 COLLATE NOCASE", Category, Name)
            Return If(v, [Default])
        End Function

        Public Sub SetUserOption(UserID As Object, Category As Object, Name As Object, Value As Object, Optional Refresh As Boolean = False) Implements ISAFConnect.SetUserOption
            Dim user As Object = If(UserID Is Nothing OrElse CInt(UserID) = 0, Nothing, UserID)
            Command("DELETE FROM SAFUserOption WHERE IDSAFUser IS @p0 AND Category=@p1 COLLATE NOCASE AND Name=@p2 COLLATE NOCASE", user, Category, Name).ExecuteNonQuery()
            Command("INSERT INTO SAFUserOption (IDSAFUser, Category, Name, OptValue) VALUES (@p0, @p1, @p2, @p3)", user, Category, Name, Value).ExecuteNonQuery()
        End Sub

        ''' <summary>The audit setting of a category and name, an option like the others.</summary>
        Public Function GetAudit(Optional ID As Object = Nothing, Optional Category As Object = Nothing, Optional Name As Object = Nothing, Optional [Default] As Object = Nothing, Optional Refresh As Object = Nothing) As Object Implements ISAFConnect.GetAudit
            Return CInt(Val(CStr(GetOption(ID, "Audit" & Category, Name, 0))))
        End Function

        Public Sub WriteLog(Action As LogActionEnum, ObjName As String, ID As Integer, Text As String, Optional Source As String = "", Optional Kind As Integer = 0) Implements ISAFConnect.WriteLog
            Command("INSERT INTO SAFLog (Action, ObjName, ObjID, LogText, IDSAFUser, TS) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", CInt(Action), ObjName, ID, Text, mUserID, Now).ExecuteNonQuery()
        End Sub

        ''' <summary>Raises on a failing statement.</summary>
        Public Function ExecuteSQL(SQL As String, Optional Mode As SQLExecuteEnum = SQLExecuteEnum.ebExecuteSQL) As Boolean Implements ISAFConnect.ExecuteSQL
            Using cmd = Command(SQL)
                cmd.ExecuteNonQuery()
            End Using
            Return True
        End Function

        Public Function Execute(Command As String, Params As ISAFParams) As Object Implements ISAFConnect.Execute
            Select Case LCase(Command)
                Case "fieldexists"
                    Return CLng(Scalar("SELECT COUNT(*) FROM pragma_table_info(@p0) WHERE name=@p1 COLLATE NOCASE", ParamsValue(Params, "TableName"), ParamsValue(Params, "fieldName"))) > 0
                Case "executesp"
                    Callback.MsgBox(0, "Stand-in host: the database has no stored procedure " & CStr(ParamsValue(Params, "Name")) & "; called with " & DescribeParams(Params))
                    Return False
            End Select
            Callback.MsgBox(0, "Stand-in host: command " & Command & " is not known")
            Return Nothing
        End Function

        ''' <summary>The params tree as path=value pairs, for the stand-in's reports.</summary>
        Public Shared Function DescribeParams(Params As ISAFParams) As String
            Dim parts As New List(Of String)
            Dim walk As Action(Of SAFParams, String) = Nothing
            walk = Sub(p, path)
                       If p.Value IsNot Nothing Then parts.Add(path & "=" & If(TypeOf p.Value Is String OrElse p.Value.GetType().IsPrimitive, CStr(p.Value), p.Value.GetType().Name))
                       For Each kv In p.Children
                           walk(kv.Value, If(path = "", "", path & "/") & kv.Key)
                       Next
                   End Sub
            If Params IsNot Nothing Then walk(DirectCast(Params, SAFParams), "")
            Return String.Join(", ", parts)
        End Function
    End Class

    ''' <summary>T-SQL's LEFT(text, n) for the stand-in database (LEFT is a keyword in SQLite).</summary>
    <SqliteFunction(Name:="tsql_left", Arguments:=2, FuncType:=FunctionType.Scalar)>
    Public Class LeftFunction
        Inherits SqliteFunction
        Public Overrides Function Invoke(args() As Object) As Object
            If IsDBNull(args(0)) Then Return DBNull.Value
            ' A NULL length makes CInt throw here, while T-SQL's LEFT returns NULL for it.
            Return Strings.Left(CStr(args(0)), CInt(args(1)))
        End Function
    End Class

    ''' <summary>The application object (ISAFConnect.Parent).</summary>
    Public Class SqliteApplication
        Implements ISAFApplication

        Private ReadOnly mConnect As SqliteConnect

        Public Sub New(Connect As SqliteConnect)
            mConnect = Connect
        End Sub

        ''' <summary>A plain name is a table or view with Order and Filter; anything else is a query. A failing query gives Nothing.</summary>
        Public Function InitObject(Source As String, Optional Order As String = "", Optional Filter As String = "", Optional Fields As String = "", Optional RecordSetType As SAFRecordSetType = SAFRecordSetType.ADODB) As ISAFObject Implements ISAFApplication.InitObject
            Dim o As SqliteObject
            If Regex.IsMatch(Trim(Source), "^\w+$") Then
                o = New SqliteObject(mConnect, Trim(Source), Nothing, Order, Filter)
            Else
                o = New SqliteObject(mConnect, Nothing, Source, "", "")
            End If
            Try
                o.Load()
            Catch ex As SqliteException
                Console.Error.WriteLine("stand-in host: query failed: " & ex.Message.Replace(vbLf, " ") & " in: " & Source)
                Return Nothing
            End Try
            Return o
        End Function

        Public Function NewObject(Name As String) As ISAFObject Implements ISAFApplication.NewObject
            Return InitObject(Name, "", "0=1")
        End Function

        Public Function newISAFParams() As ISAFParams Implements ISAFApplication.newISAFParams
            Return New SAFParams
        End Function

        Public Function Translate(Text As String, Optional Language As SAFLanguageEnum = SAFLanguageEnum.ENG, Optional Kind As Integer = 0) As String Implements ISAFApplication.Translate
            Return Text
        End Function
    End Class

    ''' <summary>The recordset object: rows read into memory with a current position.</summary>
    Public Class SqliteObject
        Implements ISAFObject, ISAFFields

        Private ReadOnly mConnect As SqliteConnect
        Private ReadOnly mTable As String
        Private ReadOnly mQuery As String
        Private ReadOnly mOrder As String
        Private mFilter As String
        Private mColumns As New List(Of String)
        Private mRows As New List(Of Dictionary(Of String, Object))
        Private mPos As Integer
        Private mChanged As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private mIsNew As Boolean
        Private mError As String = ""

        Public Sub New(Connect As SqliteConnect, Table As String, Query As String, Order As String, Filter As String)
            mConnect = Connect
            mTable = Table
            mQuery = Query
            mOrder = Order
            mFilter = Filter
        End Sub

        Public Sub Load()
            Dim sql = mQuery
            If mTable IsNot Nothing Then
                sql = "SELECT * FROM " & mTable & If(Trim(mFilter) = "", "", " WHERE " & mFilter) & If(Trim(mOrder) = "", "", " ORDER BY " & mOrder)
            End If
            Dim rows As New List(Of Dictionary(Of String, Object))
            Dim columns As New List(Of String)
            Using cmd = mConnect.Command(sql), r = cmd.ExecuteReader()
                For i = 0 To r.FieldCount - 1
                    columns.Add(r.GetName(i))
                Next
                While r.Read()
                    Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i = 0 To r.FieldCount - 1
                        Dim v As Object
                        Try
                            v = r.GetValue(i)
                        Catch ex As FormatException
                            v = r.GetString(i)
                        End Try
                        row(r.GetName(i)) = If(IsDBNull(v), Nothing, v)
                    Next
                    rows.Add(row)
                End While
            End Using
            mColumns = columns
            mRows = rows
            mPos = 0
            mIsNew = False
            mChanged.Clear()
        End Sub

        Default Public Property Field(Name As String) As Object Implements ISAFObject.Field
            Get
                If mPos < 0 OrElse mPos >= mRows.Count Then Return Nothing
                Dim v As Object = Nothing
                mRows(mPos).TryGetValue(Name, v)
                Return v
            End Get
            Set(value As Object)
                If mPos < 0 OrElse mPos >= mRows.Count Then Throw New InvalidOperationException("No current row in " & mTable)
                mRows(mPos)(Name) = value
                mChanged(Name) = value
            End Set
        End Property

        Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
            Get
                Return mPos >= mRows.Count
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements ISAFObject.Count
            Get
                Return mRows.Count
            End Get
        End Property

        Public Property Filter As String Implements ISAFObject.Filter
            Get
                Return mFilter
            End Get
            Set(value As String)
                mFilter = value
                Load()
            End Set
        End Property

        Public ReadOnly Property Order As String Implements ISAFObject.Order
            Get
                Return mOrder
            End Get
        End Property

        Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
            Get
                Return If(mTable, "")
            End Get
        End Property

        Public ReadOnly Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
            Get
                Return mConnect
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
            Get
                Return mError = ""
            End Get
        End Property

        ''' <summary>37: the reason the last Update failed.</summary>
        Public ReadOnly Property Attributes(Index As Integer) As Object Implements ISAFObject.Attributes
            Get
                Return If(Index = 37, mError, Nothing)
            End Get
        End Property

        Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
            Get
                Return Me
            End Get
        End Property

        Public Function Exists(Name As String) As Boolean Implements ISAFFields.Exists
            Return mColumns.Contains(Name, StringComparer.OrdinalIgnoreCase)
        End Function

        Public Sub AddNew() Implements ISAFObject.AddNew
            mRows.Add(New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase))
            mPos = mRows.Count - 1
            mIsNew = True
            mChanged.Clear()
        End Sub

        ''' <summary>Inserts or updates the current row in the object's table with parameters, and reads back its ID.</summary>
        Public Sub Update() Implements ISAFObject.Update
            mError = ""
            Try
                Dim names = mChanged.Keys.ToList()
                Dim values = names.Select(Function(n) mChanged(n)).ToArray()
                If mIsNew Then
                    mConnect.Command("INSERT INTO " & mTable & " (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", names.Select(Function(n, i) "@p" & i)) & ")", values).ExecuteNonQuery()
                    Dim id = If(mChanged.ContainsKey("ID"), mChanged("ID"), mConnect.Scalar("SELECT MAX(ID) FROM " & mTable))
                    Dim row = New SqliteObject(mConnect, mTable, Nothing, "", "ID=" & CLng(id))
                    row.Load()
                    mRows(mPos) = If(row.mRows.Count > 0, row.mRows(0), mRows(mPos))
                    mRows(mPos)("ID") = id
                    mIsNew = False
                ElseIf names.Count > 0 Then
                    mConnect.Command("UPDATE " & mTable & " SET " & String.Join(", ", names.Select(Function(n, i) n & "=@p" & i)) & " WHERE ID=" & CLng(Field("ID")), values).ExecuteNonQuery()
                End If
                mChanged.Clear()
            Catch ex As Exception
                mError = ex.Message
            End Try
        End Sub

        Public Sub FirstRec() Implements ISAFObject.FirstRec
            mPos = 0
        End Sub

        Public Sub NextRec() Implements ISAFObject.NextRec
            If mPos < mRows.Count Then mPos += 1
        End Sub

        ''' <summary>Criteria of the form field='value': moves to the first such row, else to EOF.</summary>
        Public Function Find(Criteria As String) As Boolean Implements ISAFObject.Find
            Dim m = Regex.Match(Criteria, "^\s*(\w+)\s*=\s*'(.*)'\s*$")
            Dim value = m.Groups(2).Value.Replace("''", "'")
            mPos = mRows.FindIndex(Function(r) r.ContainsKey(m.Groups(1).Value) AndAlso String.Equals(Convert.ToString(r(m.Groups(1).Value)), value, StringComparison.OrdinalIgnoreCase))
            If mPos < 0 Then mPos = mRows.Count
            Return Not EOF
        End Function

        ''' <summary>The host's business methods are not rebuilt: the call is reported and answers True.</summary>
        Public Function Execute(Command As String, Optional Params As ISAFParams = Nothing, Optional Flags As Integer = 0) As Object Implements ISAFObject.Execute
            mConnect.Callback.Notify(0, enuSAFNotifies.notStatus, "Stand-in host: " & Command & " on " & SAFType & If(Params Is Nothing, "", " with " & SqliteConnect.DescribeParams(Params)))
            Return True
        End Function
    End Class

    ''' <summary>The rewrite of the T-SQL that the library's given SQL uses into SQLite, and no more.</summary>
    Public Module TSql
        Public Function ToSqlite(SQL As String) As String
            Dim s = Regex.Replace(SQL, "\bN'", "'")
            s = Regex.Replace(s, "\s*with\s*\(\s*nolock\s*\)", "", RegexOptions.IgnoreCase)
            ' T-SQL's GETDATE() gives a datetime with fractions of a second; the replacement gives
            ' local time as text with whole seconds, the shape ToSQLDateText writes with time.
            s = Regex.Replace(s, "\bgetdate\(\)", "datetime('now','localtime')", RegexOptions.IgnoreCase)
            ' T-SQL's ISNULL converts the replacement to the first argument's type, cutting longer
            ' text to that length; SQLite's IFNULL returns the replacement as it is.
            s = Regex.Replace(s, "\bisnull\(", "ifnull(", RegexOptions.IgnoreCase)
            s = Regex.Replace(s, "\bleft\(", "tsql_left(", RegexOptions.IgnoreCase)
            ' Only a + next to a quote becomes ||, so 'A'+Code turns into 'A'||Code; a + between
            ' two string columns, which T-SQL concatenates, stays SQLite's numeric addition.
            s = Regex.Replace(s, "'\s*\+|\+\s*'", Function(m) If(m.Value.StartsWith("'"), "'||", "||'"))
            ' datediff(d, a, b): days from a to b
            Dim m1 = Regex.Match(s, "\bdatediff\s*\(\s*d\s*,", RegexOptions.IgnoreCase)
            ' Only the datepart written d is rewritten; day, dd and other dateparts pass through
            ' unchanged. The julianday difference is fractional and CAST truncates it, so from
            ' 23:00 one day to 01:00 the next gives 0 here, while T-SQL's DATEDIFF counts the day
            ' boundary crossed and gives 1.
            While m1.Success
                Dim args = SplitArgs(s, m1.Index + m1.Length)
                s = s.Substring(0, m1.Index) & "CAST(julianday(" & args.Item2 & ")-julianday(" & args.Item1 & ") AS INTEGER)" & s.Substring(args.Item3)
                m1 = Regex.Match(s, "\bdatediff\s*\(\s*d\s*,", RegexOptions.IgnoreCase)
            End While
            ' SELECT TOP n: LIMIT n at the end of that SELECT
            Dim m2 = Regex.Match(s, "\bselect\s+top\s+(\d+)\s", RegexOptions.IgnoreCase)
            ' Only TOP followed directly by digits is matched, so T-SQL's TOP (n) form is left as
            ' written.
            While m2.Success
                Dim start = m2.Index + m2.Length
                Dim e = EndOfScope(s, start)
                s = s.Substring(0, m2.Index) & "SELECT " & s.Substring(start, e - start) & " LIMIT " & m2.Groups(1).Value & s.Substring(e)
                m2 = Regex.Match(s, "\bselect\s+top\s+(\d+)\s", RegexOptions.IgnoreCase)
            End While
            ' UPDATE alias SET ... FROM list [WHERE ...]: the alias's table is the target, joined back to the list on its ID
            Dim m3 = Regex.Match(s, "^\s*update\s+(\w+)\s+set\s", RegexOptions.IgnoreCase)
            Dim f = If(m3.Success, TopLevel(s, "from", m3.Index + m3.Length), -1)
            ' The rewritten statement joins the target back to the FROM list on ID, so it needs an
            ' ID column that identifies rows, which T-SQL's UPDATE ... FROM does not.
            If f >= 0 Then
                Dim w = TopLevel(s, "where", f)
                Dim list = s.Substring(f + 4, If(w < 0, s.Length, w) - f - 4)
                Dim al = m3.Groups(1).Value
                Dim t = Regex.Match(list, "(?:^|\bjoin\b|,)\s*(\w+)\s+(?:as\s+)?" & al & "\b(?!\s*\.)", RegexOptions.IgnoreCase)
                s = "UPDATE " & If(t.Success, t.Groups(1).Value, al) & " AS tsql_target SET " & s.Substring(m3.Index + m3.Length, f - m3.Index - m3.Length) &
                    " FROM " & list & " WHERE tsql_target.ID=" & al & ".ID" & If(w < 0, "", " AND (" & s.Substring(w + 5) & ")")
            End If
            Return s
        End Function

        ''' <summary>Index of the ")" that closes the scope containing start, or the end of the text.</summary>
        Private Function EndOfScope(s As String, start As Integer) As Integer
            Dim depth = 0, quoted = False
            For i = start To s.Length - 1
                Dim c = s(i)
                If c = "'"c Then
                    quoted = Not quoted
                ElseIf Not quoted Then
                    If c = "("c Then depth += 1
                    If c = ")"c Then
                        If depth = 0 Then Return i
                        depth -= 1
                    End If
                End If
            Next
            Return s.Length
        End Function

        ''' <summary>Index of the first Keyword after start outside any parentheses, or -1.</summary>
        Private Function TopLevel(s As String, Keyword As String, start As Integer) As Integer
            For Each m As Match In New Regex("\b" & Keyword & "\b", RegexOptions.IgnoreCase).Matches(s, start)
                If EndOfScope(s, m.Index) = s.Length Then Return m.Index
            Next
            Return -1
        End Function

        ''' <summary>The two arguments after start, and the index after the closing ")".</summary>
        Private Function SplitArgs(s As String, start As Integer) As Tuple(Of String, String, Integer)
            Dim e = EndOfScope(s, start)
            Dim body = s.Substring(start, e - start)
            Dim comma = 0, depth = 0
            For i = 0 To body.Length - 1
                If body(i) = "("c Then depth += 1
                If body(i) = ")"c Then depth -= 1
                If body(i) = ","c AndAlso depth = 0 Then comma = i : Exit For
            Next
            Return Tuple.Create(body.Substring(0, comma).Trim(), body.Substring(comma + 1).Trim(), e + 1)
        End Function
    End Module

    ''' <summary>A console callback: prints what the library says; MsgBox answers OK or Yes, InputBox takes each entry's DefaultValue.</summary>
    Public Class ConsoleCallback
        Implements ISAFCallback

        Public ReadOnly Messages As New List(Of String)

        Public Function Notify(ID As Integer, Kind As enuSAFNotifies, Optional Text As String = "", Optional Value As Object = Nothing) As Boolean Implements ISAFCallback.Notify
            If Trim(Text) <> "" Then Say("notify: " & Text)
            Return True
        End Function

        Public Function MsgBox(msgDisplay As Integer, prompt As String, Optional msgButton As SAFMsgBoxStyle = 0, Optional Title As String = "", Optional HelpFile As String = "", Optional Context As Integer = 0) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
            Say("message: " & prompt)
            Return If((msgButton And 7) = SAFMsgBoxStyle.vbYesNo, SAFMsgBoxResult.vbYes, SAFMsgBoxResult.vbOK)
        End Function

        Public Function InputBox(ID As Integer, Params As ISAFParams, Buttons As SAFMsgBoxStyle, Title As String) As Boolean Implements ISAFCallback.InputBox
            For Each kv In DirectCast(Params, SAFParams).Children
                If kv.Value.Exists("DefaultValue") Then kv.Value.Value = kv.Value("DefaultValue")
                Say("input: " & kv.Key & "=" & Convert.ToString(kv.Value.Value))
            Next
            Return True
        End Function

        Private Sub Say(Text As String)
            Messages.Add(Text)
            Console.WriteLine(Text)
        End Sub
    End Class

End Namespace
