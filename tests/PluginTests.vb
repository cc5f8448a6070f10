Imports Mellaria.SAF.SAFBankImpExpNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>
''' Checks the plug-in entry point through ISAFPluginNET: each listed type is created from the last
''' dot-separated part of its class name, an unknown name gives Nothing, and the language passed to
''' CreatePlugin decides the text UIStrings returns afterwards.
''' </summary>
Public Class PluginTests

    <Fact>
    Public Sub EachListedPluginIsCreatedByTheLastPartOfItsName()
        Dim host As ISAFPluginNET = New DefaultPlugin
        Dim types = host.PluginTypes()
        Assert.Equal(7, types.Count)
        For Each t In types
            ' For a class name "A.B.BankImport" the name passed is "BankImport"; a name without
            ' dots is used whole.
            Dim name = t.ClassName.Split("."c).Last()
            Dim plugin = host.CreatePlugin(name)
            Assert.NotNull(plugin)
            Assert.Equal(name, plugin.GetType().Name, StringComparer.OrdinalIgnoreCase)
            Assert.True(t.Description.ContainsKey(SAFLanguageEnum.EST))
        Next
        Assert.Null(host.CreatePlugin("NoSuchPlugin"))
    End Sub

    <Fact>
    Public Sub CreatePluginSetsTheLanguageOfLaterMessages()
        Dim host As ISAFPluginNET = New DefaultPlugin
        host.CreatePlugin("BankImport", SAFLanguageEnum.EST)
        Assert.Equal("Import lõpetatud", UIStrings.SStr(UIStrings.safStrings.str_ImportFinished))
        host.CreatePlugin("BankImport", SAFLanguageEnum.ENG)
        Assert.Equal("Import finished", UIStrings.SStr(UIStrings.safStrings.str_ImportFinished))
    End Sub

End Class
