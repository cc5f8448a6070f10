' Exposes a set of import and export handlers to the host through the ISAFPluginNET interface. The
' host can call PluginTypes to learn which handler classes exist, whether each imports or exports,
' which SAF record types it serves and its description per language. It then calls CreatePlugin
' with a short handler name to get a working instance. The UI strings are loaded in the
' constructor, so they are in place before either interface method can run.
Option Compare Text

Imports System.Collections.Generic
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET

Public Class DefaultPlugin
    Implements ISAFPluginNET

    ''' <summary>
    ''' Loads the shared UI strings; New calls it, so every DefaultPlugin has them loaded before
    ''' CreatePlugin or PluginTypes is reached.
    ''' </summary>
    Private Sub Class_Initialize()
        UIStrings.LoadSAFStrings()
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize()
    End Sub

    ''' <summary>
    ''' Sets the UI language before creating anything, so it is already in effect when the new
    ''' handler is built. The name is matched against seven fixed short keys, not against the
    ''' ClassName values that PluginTypes reports. Under Option Compare Text the Select Case match
    ''' ignores case, so "sepaexport" also yields a SEPAExport.
    ''' </summary>
    Private Function ISAFPluginNET_CreatePlugin(ByVal Name As String, Optional ByVal Language As SAFLanguageEnum = SAFLanguageEnum.ENG) As ISAFImportExportNET Implements ISAFPluginNET.CreatePlugin
        UIStrings.gSAFLanguage = Language
        ' Any name that matches no Case, including an empty string, leaves this Nothing, so
        ' callers must check the result before use.
        ISAFPluginNET_CreatePlugin = Nothing

        Select Case Name
            Case "BankImport"
                ISAFPluginNET_CreatePlugin = New BankImport
            Case "SepaExport"
                ISAFPluginNET_CreatePlugin = New SEPAExport
            Case "SepaExportM"
                ISAFPluginNET_CreatePlugin = New SEPAExportM
            Case "TelehansaImport"
                ISAFPluginNET_CreatePlugin = New TelehansaImport
            Case "TelehansaExport"
                ISAFPluginNET_CreatePlugin = New TelehansaExport
            Case "SEBImport"
                ISAFPluginNET_CreatePlugin = New SEBImport
            Case "mTaskuImport"
                ISAFPluginNET_CreatePlugin = New mTaskuImport
        End Select
    End Function

    ''' <summary>
    ''' Builds a new set on each call, with seven descriptors, one for each handler that
    ''' CreatePlugin can make. Each descriptor gets its own SupportedSAFTypes set and Description
    ''' dictionary, so changing one never touches another. Descriptions are given for three
    ''' languages, and the RUS entry reuses the English text in every descriptor.
    ''' </summary>
    Private Function ISAFPluginNET_PluginTypes() As HashSet(Of IPluginTypeInfoNET) Implements ISAFPluginNET.PluginTypes
        Dim res = New HashSet(Of IPluginTypeInfoNET)

        Dim item = New PluginTypeInfoNET
        With item
            .ClassName = "SAFBankImpExpNET.BankImport"
            ' ClassToReplace is set on five of the seven descriptors; the TelehansaExport and
            ' mTaskuImport entries leave it unset.
            .ClassToReplace = "SAFYPImpExp.YPImportXML"
            .PluginType = SAFPluginTypeEnum.SAFImport
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("VDBank")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.ENG, "Bank files import (XML, TXT, CSV)")
            .Description.Add(SAFLanguageEnum.EST, "Panga failide import (XML, TXT, CSV)")
            .Description.Add(SAFLanguageEnum.RUS, "Bank files import (XML, TXT, CSV)")
        End With
        res.Add(item)


        item = New PluginTypeInfoNET
        With item
            .ClassName = "SAFBankImpExpNET.SEPAExport"
            .ClassToReplace = "SAFSEPAImportExport.SEPAExport"
            .PluginType = SAFPluginTypeEnum.SAFExport
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("VDBank")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.ENG, "SEPA payments export (XML)")
            .Description.Add(SAFLanguageEnum.EST, "SEPA maksete eksport (XML)")
            .Description.Add(SAFLanguageEnum.RUS, "SEPA payments export (XML)")
        End With
        res.Add(item)

        item = New PluginTypeInfoNET
        With item
            .ClassName = "SAFBankImpExpNET.SEPAExportM"
            .ClassToReplace = "SAFSEPAImportExport.SEPAExportM"
            .PluginType = SAFPluginTypeEnum.SAFExport
            .SupportedSAFTypes = New HashSet(Of String)
            ' Unlike the other six descriptors, this export serves two record types, WPReport and
            ' PDInvoice, rather than VDBank.
            .SupportedSAFTypes.Add("WPReport")
            .SupportedSAFTypes.Add("PDInvoice")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.ENG, "SEPA batch export (XML)")
            .Description.Add(SAFLanguageEnum.EST, "SEPA massmaksete eksport (XML)")
            .Description.Add(SAFLanguageEnum.RUS, "SEPA batch export (XML)")
        End With
        res.Add(item)

        item = New PluginTypeInfoNET
        With item
            .ClassName = "SAFBankImpExpNET.TelehansaImport"
            .ClassToReplace = "SAFTelebank.TelehansaImp"
            .PluginType = SAFPluginTypeEnum.SAFImport
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("VDBank")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.ENG, "Telehansa files import (MK)")
            .Description.Add(SAFLanguageEnum.EST, "Telehansa failide import (MK)")
            .Description.Add(SAFLanguageEnum.RUS, "Telehansa files import (MK)")
        End With
        res.Add(item)

        item = New PluginTypeInfoNET
        With item
            .ClassName = "SAFBankImpExpNET.TelehansaExport"
            .PluginType = SAFPluginTypeEnum.SAFExport
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("VDBank")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.ENG, "Telehansa files export (MK)")
            .Description.Add(SAFLanguageEnum.EST, "Telehansa failide export (MK)")
            .Description.Add(SAFLanguageEnum.RUS, "Telehansa files export (MK)")
        End With
        res.Add(item)

        item = New PluginTypeInfoNET
        With item
            .ClassName = "SAFBankImpExpNET.SEBImport"
            .ClassToReplace = "SAFYPImpExp.YPImport"
            .PluginType = SAFPluginTypeEnum.SAFImport
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("VDBank")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.ENG, "SEB file import (IMP)")
            .Description.Add(SAFLanguageEnum.EST, "Teleteenus failide import (IMP)")
            .Description.Add(SAFLanguageEnum.RUS, "SEB file import (IMP)")
        End With
        res.Add(item)

        item = New PluginTypeInfoNET
        With item
            .ClassName = "SAFBankImpExpNET.mTaskuImport"
            .PluginType = SAFPluginTypeEnum.SAFImport
            .SupportedSAFTypes = New HashSet(Of String)
            .SupportedSAFTypes.Add("VDBank")
            .Description = New Dictionary(Of SAFLanguageEnum, String)
            .Description.Add(SAFLanguageEnum.ENG, "mTasku import (XML)")
            .Description.Add(SAFLanguageEnum.EST, "mTasku import (XML)")
            .Description.Add(SAFLanguageEnum.RUS, "mTasku import (XML)")
        End With
        res.Add(item)

        Return res
    End Function

End Class
