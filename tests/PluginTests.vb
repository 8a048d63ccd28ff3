Imports Mellaria.SAF.SAFNordeaFactExpNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test parallelization is turned off for the assembly, which the console redirection in
''' ExportTests relies on.
''' </summary>
Public Class PluginTests

    <Fact>
    Public Sub PluginTypesDescribeOneExportOfSalesInvoices()
        ' Exactly one type is expected. Its ClassName is namespace-qualified; the host takes the
        ' part after the last "." as the name to pass to CreatePlugin.
        Dim TypeInfo = Assert.Single(CType(New DefaultPlugin, ISAFPluginNET).PluginTypes())
        Assert.Equal("SAFNordeaFactExpNET.NordeaFactExp2013", TypeInfo.ClassName)
        Assert.Equal("SAFNordeaFactExport.NordeaFactExp2013", TypeInfo.ClassToReplace)
        Assert.Equal(SAFPluginTypeEnum.SAFTypeExport, TypeInfo.PluginType)
        Assert.Equal({"SDInvoice"}, TypeInfo.SupportedSAFTypes)
        Assert.Equal("SAF Nordea factoring export 2013 (CSV)", TypeInfo.Description(SAFLanguageEnum.SAFLangEN))
        Assert.Equal("SAF Nordea faktooringute eksport 2013 (CSV)", TypeInfo.Description(SAFLanguageEnum.SAFLangEE))
        ' Swedish has no text of its own here and gives the English description.
        Assert.Equal("SAF Nordea factoring export 2013 (CSV)", TypeInfo.Description(SAFLanguageEnum.SAFLangSE))
    End Sub

    <Fact>
    Public Sub CreatePluginGivesTheExporterByNameInAnyCaseAndSetsItsLanguage()
        Dim Plugin As ISAFPluginNET = New DefaultPlugin
        ' The name must be the full class name, so a prefix gives Nothing. Case is ignored, and
        ' the language chosen decides the FileMask, with SE again falling back to English.
        Assert.Null(Plugin.CreatePlugin("NordeaFactExp"))
        Dim Exporter = Plugin.CreatePlugin("nordeafactexp2013", SAFLanguageEnum.SAFLangEE)
        Assert.IsType(Of NordeaFactExp2013)(Exporter)
        Assert.Equal("Nordea andmevahetusfail 2013 (*.csv)|*.csv", ParamsValue(Exporter.Properties, "FileMask"))
        Exporter = Plugin.CreatePlugin("NordeaFactExp2013", SAFLanguageEnum.SAFLangSE)
        Assert.Equal("Nordea export file 2013 (*.csv)|*.csv", ParamsValue(Exporter.Properties, "FileMask"))
    End Sub

    <Fact>
    Public Sub SStrFillsEachPercentSInTurn()
        ' SStr reads the language set when the exporter is created, so this call has to come
        ' first.
        CType(New DefaultPlugin, ISAFPluginNET).CreatePlugin("NordeaFactExp2013", SAFLanguageEnum.SAFLangEN)
        Assert.Equal("Currency USD not known", UIStrings.SStr(UIStrings.safStrings.msg_CurrencyWrong, "USD"))
        ' Each %s takes the next argument in turn. Arguments left over are appended at the end, as
        ' "EUR" is here, and a %s with no argument stays as it is.
        Assert.Equal("Currency USD not knownEUR", UIStrings.SStr(UIStrings.safStrings.msg_CurrencyWrong, "USD", "EUR"))
        ' The placeholder sits inside the mask's description, giving "(*x.csv)".
        Assert.Equal("Nordea export file 2013 (*x.csv)|*.csv", UIStrings.SStr(UIStrings.safStrings.strFileMask2013, "x"))
        Assert.Equal("Currency %s not known", UIStrings.SStr(UIStrings.safStrings.msg_CurrencyWrong))
        ' str_First and str_Last give "" even when an argument is passed.
        Assert.Equal("", UIStrings.SStr(UIStrings.safStrings.str_First))
        Assert.Equal("", UIStrings.SStr(UIStrings.safStrings.str_Last, "USD"))
    End Sub

End Class
