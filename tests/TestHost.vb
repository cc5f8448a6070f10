Imports Mellaria.SAF.SAFBankImpExpNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.StandInHost

' The plug-ins keep their state in shared modules, as in the host: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>A stand-in host over a new database made from the schema and the example's sample data, in a folder of its own.</summary>
Public Class TestHost
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "safbank-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Callback As New ConsoleCallback
    Public ReadOnly Connect As SqliteConnect

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Connect = New SqliteConnect(Path.Combine(Folder, "test.db"), 1, Callback)
        For Each script In {"schema.sql", "sampledata.sql"}
            Run(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, script)))
        Next
    End Sub

    Public Sub Run(SQL As String)
        Using cmd = New Mono.Data.Sqlite.SqliteCommand(SQL, Connect.Db)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Scalar(SQL As String) As Object
        Return Connect.Scalar(SQL)
    End Function

    ''' <summary>A plug-in made by the library's own entry point, with the test's callback.</summary>
    Public Function Plugin(Name As String) As ISAFImportExportNET
        Dim p = CType(New DefaultPlugin, ISAFPluginNET).CreatePlugin(Name)
        p.Callback = Callback
        Return p
    End Function

    ''' <summary>Runs an import the way the host does, with Properties from key=value pairs (paths split on "/").</summary>
    Public Function Import(Name As String, FileName As String, ParamArray Properties() As String) As ISAFImportExportNET
        Dim p = Plugin(Name)
        SetProperties(p, Properties)
        p.ImportData(Connect, FileName)
        Return p
    End Function

    ''' <summary>Runs an export of the SAFType documents the way the host does.</summary>
    Public Sub Export(Name As String, SAFType As String, Selection As Object, FileName As String, ParamArray Properties() As String)
        Dim p = Plugin(Name)
        SetProperties(p, Properties)
        p.ExportData(Connect.Parent.InitObject(SAFType), Selection, FileName)
    End Sub

    Private Sub SetProperties(p As ISAFImportExportNET, Properties() As String)
        For Each pair In Properties
            Dim i = pair.IndexOf("="c)
            ParamsValue(p.Properties, pair.Substring(0, i).Split("/"c)) = pair.Substring(i + 1)
        Next
    End Sub

    ''' <summary>Whether the callback was told something containing Text.</summary>
    Public Function Said(Text As String) As Boolean
        Return Callback.Messages.Any(Function(m) m.Contains(Text))
    End Function

    ''' <summary>The test's folder with "\" separators, ending in "\".</summary>
    Public ReadOnly Property Win As String
        Get
            Return Folder.Replace("/", "\") & "\"
        End Get
    End Property

    ''' <summary>Makes the folders in/, done/ and err/ and gives the Properties of a folder-mode import from in/.</summary>
    Public Function FolderMode() As String()
        For Each d In {"in", "done", "err"}
            Directory.CreateDirectory(Path.Combine(Folder, d))
        Next
        Return {"General/FilePath=" & Win & "in", "General/OutPath=" & Win & "done", "General/ErrorsPath=" & Win & "err"}
    End Function

    ''' <summary>A pain.001 file read back: the text at an XPath, with prefix p for its namespace.</summary>
    Public Shared Function Pain(FileName As String) As Func(Of String, String)
        Dim doc As New Xml.XmlDocument
        doc.Load(FileName)
        Dim ns As New Xml.XmlNamespaceManager(doc.NameTable)
        ns.AddNamespace("p", "urn:iso:std:iso:20022:tech:xsd:pain.001.001.03")
        Return Function(xpath) doc.SelectSingleNode(xpath, ns)?.InnerText
    End Function

    ''' <summary>A copy of an example sample file in the test's folder, named with "\" as the library expects.</summary>
    Public Function Sample(Name As String) As String
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "samples", Name), Path.Combine(Folder, Name))
        Return Win & Name
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Connect.Db.Close()
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
