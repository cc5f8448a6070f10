' The host's part: creates the stand-in database when missing, makes a DefaultPlugin and runs
' one plug-in the way the host does. See the README for the commands.
Imports Mellaria.SAF.SAFBankImpExpNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.StandInHost

Module Program

    Function Main(args() As String) As Integer
        ' A List copy of the arguments, so TakeOption can remove each option with its value; what
        ' remains is the command and its operands, wherever the options stood.
        Dim rest = args.ToList()
        Dim db = TakeOption(rest, "--db", "example.db")
        ' Parsed ignoring case, so --lang est works; Enum.Parse also accepts a number such as 1
        ' (EST) and throws on an unknown name.
        Dim language = CType([Enum].Parse(GetType(SAFLanguageEnum), TakeOption(rest, "--lang", "ENG"), True), SAFLanguageEnum)
        Dim user = CInt(TakeOption(rest, "--user", "1"))
        If rest.Count = 0 Then
            Console.WriteLine("usage: Example [--db FILE] [--lang ENG|EST|RUS] [--user ID] list | import PLUGIN FILE [key=value ...] | export PLUGIN SAFTYPE SELECTION FILE [key=value ...]")
            Return 2
        End If
        ' Checked before the connection opens, because opening a missing SQLite file can create it
        ' empty.
        Dim created = Not File.Exists(db)
        Dim callback As New ConsoleCallback
        Dim connect As New SqliteConnect(db, user, callback)
        If created Then
            Dim here = AppDomain.CurrentDomain.BaseDirectory
            ' Each script is read whole and run as one command, schema first so sampledata.sql
            ' finds its tables; both are looked up beside the program, not in the current
            ' directory.
            For Each script In {Path.Combine(here, "schema.sql"), Path.Combine(here, "sampledata.sql")}
                Using cmd = New Mono.Data.Sqlite.SqliteCommand(File.ReadAllText(script), connect.Db)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End If
        Dim host As ISAFPluginNET = New DefaultPlugin

        Select Case rest(0).ToLowerInvariant()
            Case "list"
                For Each t In host.PluginTypes()
                    Dim description As String = Nothing
                    t.Description.TryGetValue(language, description)
                    Console.WriteLine("{0}  {1}  {2}  {3}", t.ClassName, If(t.PluginType = SAFPluginTypeEnum.SAFImport, "import", "export"), String.Join(",", t.SupportedSAFTypes), description)
                Next
            Case "import"
                ' For import, rest holds import, PLUGIN, FILE and then key=value pairs, hence
                ' Skip(3); fewer words make rest(1) or rest(2) throw.
                Dim plugin = host.CreatePlugin(rest(1), language)
                If plugin Is Nothing Then Console.WriteLine("unknown plug-in " & rest(1)) : Return 2
                SetProperties(plugin, rest.Skip(3))
                plugin.Callback = callback
                Dim result = plugin.ImportData(connect, rest(2))
                Console.WriteLine("result: " & Convert.ToString(result))
                Console.WriteLine("MsgId: " & Convert.ToString(ParamsValue(plugin.Properties, "MsgId")))
            Case "export"
                Dim plugin = host.CreatePlugin(rest(1), language)
                If plugin Is Nothing Then Console.WriteLine("unknown plug-in " & rest(1)) : Return 2
                SetProperties(plugin, rest.Skip(5))
                plugin.Callback = callback
                Dim documents = connect.Parent.InitObject(rest(2), "", "")
                Dim selection As Object = Nothing
                ' Worked cases: - gives Nothing, 5,7 gives an Object array of the Integers 5 and
                ' 7, and 5 or other text without a comma stays a String.
                If rest(3) <> "-" Then selection = If(rest(3).Contains(","), rest(3).Split(","c).Select(Function(s) CObj(CInt(s))).ToArray(), CObj(rest(3)))
                ' As the host does, the object stands on the document chosen when that is one ID
                If IsNumeric(rest(3)) Then documents.Find("ID='" & rest(3) & "'")
                Dim result = plugin.ExportData(documents, selection, rest(4))
                Console.WriteLine("result: " & Convert.ToString(result))
            Case Else
                Console.WriteLine("unknown command " & rest(0))
                Return 2
        End Select
        Return 0
    End Function

    ''' <summary>key=value arguments as Properties, paths split on "/".</summary>
    Private Sub SetProperties(plugin As ISAFImportExportNET, pairs As IEnumerable(Of String))
        For Each pair In pairs
            Dim i = pair.IndexOf("="c)
            ' Split on the first =, so Options/Mode=a=b sets ParamsValue(Properties, "Options",
            ' "Mode") to a=b; a pair without = gives i = -1 and Substring throws.
            ParamsValue(plugin.Properties, pair.Substring(0, i).Split("/"c)) = pair.Substring(i + 1)
        Next
    End Sub

    Private Function TakeOption(args As List(Of String), name As String, [default] As String) As String
        ' Only the first occurrence is removed, so a repeated option leaves its second copy in the
        ' arguments; a name given last with no value makes args(i + 1) throw.
        Dim i = args.IndexOf(name)
        If i < 0 Then Return [default]
        Dim v = args(i + 1)
        args.RemoveRange(i, 2)
        Return v
    End Function

End Module
