''' <summary>
''' Checks DefaultPlugin and the plug-in's strings directly, without a database: the one plug-in
''' type it advertises, lookup by name in CreatePlugin, the FileMask property per language, and
''' SStr's placeholder filling and English fallback. The SStr test sets the global gSAFLanguage and
''' leaves it set afterwards.
''' </summary>
Public Class PluginTests

    Private ReadOnly Plugins As ISAFPluginNET = New DefaultPlugin

    <Fact>
    Public Sub OffersOneExporterAndCreatesItByName()
        Dim Info As IPluginTypeInfoNET = Assert.Single(Plugins.PluginTypes())
        Assert.Equal("SAFFPReportExpNET.FPExp", Info.ClassName)
        Assert.Equal("SAFFPImpExp.FPExp", Info.ClassToReplace)
        Assert.Equal(SAFPluginTypeEnum.lngSAFExportPlugin, Info.PluginType)
        Assert.Equal({"FPReport"}, Info.SupportedSAFTypes)
        Assert.IsType(Of FPExp)(Plugins.CreatePlugin("FPExp"))
        ' Lookup ignores case, and an unknown name gives Nothing rather than throwing.
        Assert.IsType(Of FPExp)(Plugins.CreatePlugin("fpexp"))
        Assert.Null(Plugins.CreatePlugin("FPImp"))
    End Sub

    <Fact>
    Public Sub PublishesTheFileMaskInTheChosenLanguage()
        Assert.Equal("XBRL file (*.zip)|*.zip", ParamsValue(Plugins.CreatePlugin("FPExp").Properties, {"FileMask"}))
        Assert.Equal("XBRL fail (*.zip)|*.zip", ParamsValue(Plugins.CreatePlugin("FPExp", SAFLanguageEnum.saflngEST).Properties, {"FileMask"}))
    End Sub

    <Fact>
    Public Sub SStrFillsPlaceholdersAndFallsBackToEnglish()
        ' The string table is loaded before SStr is called.
        LoadSAFStrings()
        gSAFLanguage = SAFLanguageEnum.saflngEST
        ' A spare parameter is appended; a %s without one is left empty.
        Assert.Equal("Fail a.zip on juba olemas, kas kirjutada üle?b", SStr(safStrings.str_OverwriteFile, "a.zip", "b"))
        ' The single argument fills the placeholder, so "x" turns the mask's "*.zip" into
        ' "*x.zip".
        Assert.Equal("XBRL fail (*x.zip)|*.zip", SStr(safStrings.strFileMask, "x"))
        ' A language without text of its own reads English.
        gSAFLanguage = SAFLanguageEnum.saflngRUS
        Assert.Equal("No data to export", SStr(safStrings.str_NoData))
        gSAFLanguage = SAFLanguageEnum.lngLatvian
        Assert.Equal("No data to export", SStr(safStrings.str_NoData))
        ' str_Last reads as empty text.
        Assert.Equal("", SStr(safStrings.str_Last))
    End Sub

End Class
