Imports Mellaria.SAF.SAFBankImpExpNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.StandInHost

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

    ''' <summary>A copy of an example sample file in the test's folder, named with "\" as the library expects.</summary>
    Public Function Sample(Name As String) As String
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "samples", Name), Path.Combine(Folder, Name))
        Return Folder.Replace("/", "\") & "\" & Name
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Connect.Db.Close()
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
