' Registers and creates a single CSV export plugin for the host. PluginTypes describes it (class
' names, export kind, supported type, per-language descriptions), and CreatePlugin builds it by
' name after setting the shared language. The constructor loads UI strings before either call can
' run.
Option Compare Text
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET

Public Class DefaultPlugin
  Implements ISAFPluginNET

  Private Sub Class_Initialize_Renamed()
    ' load UI strings
    UIStrings.LoadSAFStrings()
  End Sub

  Public Sub New()
    Class_Initialize_Renamed()
  End Sub

  Private Function ISAFPluginNET_CreatePlugin(ByVal Name As String, Optional ByVal Language As SAFTypeLibNET.SAFLanguageEnum = SAFTypeLibNET.SAFLanguageEnum.SAFLangEN) As ISAFImportExportNET Implements ISAFPluginNET.CreatePlugin
    ' The language is stored in a shared setting that every later reader sees, not just this
    ' instance.
    ServFunctions.SAFServFunctions.SAFLang = Language
   Dim Retval As ISAFImportExportNET = Nothing
    ' Option Compare Text makes this match ignore case; any other name returns Nothing.
    Select Case Name
      Case "NordeaFactExp2013"
        Retval = New NordeaFactExp2013
    End Select
    Return Retval
  End Function

  Private Function ISAFPluginNET_PluginTypes() As HashSet(Of IPluginTypeInfoNET) Implements ISAFPluginNET.PluginTypes
    Dim Res As New HashSet(Of IPluginTypeInfoNET)

    Dim NordeaFactExp2013 As IPluginTypeInfoNET = New PluginTypeInfoNET
    With NordeaFactExp2013
      .ClassName = "SAFNordeaFactExpNET.NordeaFactExp2013"
      .ClassToReplace = "SAFNordeaFactExport.NordeaFactExp2013"
      .PluginType = SAFTypeLibNET.SAFPluginTypeEnum.SAFTypeExport
      ' "SDInvoice" is the only data type this export advertises.
      .SupportedSAFTypes = New HashSet(Of String)
      .SupportedSAFTypes.Add("SDInvoice")

      .Description = New Dictionary(Of SAFTypeLibNET.SAFLanguageEnum, String)
      .Description.Add(SAFTypeLibNET.SAFLanguageEnum.SAFLangEN, "SAF Nordea factoring export 2013 (CSV)")
      .Description.Add(SAFTypeLibNET.SAFLanguageEnum.SAFLangEE, "SAF Nordea faktooringute eksport 2013 (CSV)")
      .Description.Add(SAFTypeLibNET.SAFLanguageEnum.SAFLangSE, "SAF Nordea factoring export 2013 (CSV)")
    End With
    Res.Add(NordeaFactExp2013)

    Return Res
  End Function
End Class
