' Holds the plugin's user-facing texts in English and Estonian and returns them by enum key in the
' current language. LoadSAFStrings fills a shared two-dimensional table through Map_Str, and SStr
' later reads from it. LoadSAFStrings has to run first, or SStr indexes an unallocated array. SStr
' picks the column from SAFServFunctions.SAFLang, falls back to English, and fills %s placeholders
' from its arguments in order.
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.ServFunctions

Module UIStrings

    ' This module is used for String integrity of the plugin.
    ' DO NOT modify this module/ file, except adding or modifing translation from this module!
    '
    ' To add new strings :
    ' do not forget to add string also in Enum section of this file.
    ' (only below str_Last, never before!)

#Region "Strings "
    ''' <summary>
    ''' SStr returns text only for values strictly between str_First and str_Last, and the table is
    ''' sized by str_Last. The three members after str_Last are aliases set to earlier values, so
    ''' they share those rows' text.
    ''' </summary>
    Public Enum safStrings
        str_First = 0
        strIFileMask
        strFileMask2013
        strmboxAbort
        strmboxCancel
        strmboxHelp
        strmboxIgnore
        strmboxNo
        strmboxOK
        strmboxRetry
        strmboxYes
        strmboxReport
        strmboxDontDisplay
        strYes
        strNo
        msg_ExSuccess
        msg_ExError
        msg_OverwriteFile
        msg_DontExist
        msg_CannotExport
        msg_ClientCodeWrong
        msg_ClientCodeWrong2013
        msg_CurrencyWrong
        msg_NordeaFactCodeMissing
        msg_DeptorsNoEmpty
        msg_DebtorsNoEmpty2013
        msg_DocDateGreater
        msg_PromptDateEmpty
        msg_MultipleCurrency
        msg_Export
        msg_sav
        str_Last
        msg_RegNoUse = msg_DebtorsNoEmpty2013
        msg_NordeaFactCodeUse = msg_DeptorsNoEmpty
        msg_FileMaskSEPA = strFileMask2013
    End Enum

    ''' <summary>
    ''' Rows are indexed by safStrings value and columns by language ID. Columns 0 to 2 are
    ''' allocated but never filled.
    ''' </summary>
    Private strArray(,) As String

    ''' <summary>
    ''' Must run before any SStr call. Calling it again rebuilds the table from scratch, because
    ''' ReDim without Preserve discards the old contents.
    ''' </summary>
    Public Sub LoadSAFStrings()

        ' Language IDs: 3 = English, 4 = Estonian, 5 = Russian
        ReDim strArray(safStrings.str_Last, 5)

        ' Each file mask carries two %s placeholders, one in the description and one in the filter
        ' pattern after the | separator.
        Map_Str(safStrings.strIFileMask, "Nordea export file (*%s.txt)|*%s.txt", "Nordea andmevahetusfail (*%s.txt)|*%s.txt")
        Map_Str(safStrings.strFileMask2013, "Nordea export file 2013 (*%s.csv)|*%s.csv", "Nordea andmevahetusfail 2013 (*%s.csv)|*%s.csv")

        Map_Str(safStrings.strYes, "Yes", "Jah")
        Map_Str(safStrings.strNo, "No", "Ei")

        Map_Str(safStrings.msg_ExSuccess, "Data exported successfully", "Andmete eksport lõppes edukalt")
        Map_Str(safStrings.msg_ExError, "Export error - aborted. File can be already opened.", "Viga ekspordil - katkestatud. Fail võib olla juba avatud.")
        Map_Str(safStrings.msg_OverwriteFile, "File already exists. Overwrite?", "Selline fail on juba olemas, kas kirjutada üle?")
        Map_Str(safStrings.msg_DontExist, "Report has no data.", "Andmed puuduvad.")
        Map_Str(safStrings.msg_CannotExport, "Export failed. Invalid data.", "Viga ekspordil - katkestatud. Mõned andmed puuduvad.")
        Map_Str(safStrings.msg_ClientCodeWrong, "Client code must be numeric and not greater than 4 positions", "Nordea omafirma kood peab olema numbriline ja neljakohaline")
        Map_Str(safStrings.msg_ClientCodeWrong2013, "Client code must be filled in options and not greater than 7 positions.", "Nordea omafirma kood peab olema valikutes täidetud " _
        + vbCrLf + "ja mitte pikem kui seitse positsiooni.")
        Map_Str(safStrings.msg_CurrencyWrong, "Currency %s not known", "Tundmatu valuuta %s")
        Map_Str(safStrings.msg_NordeaFactCodeMissing, "Nordea factoring code field is missing", "Firma kaardil puudub väli U_NordeaFactCode")
        Map_Str(safStrings.msg_DeptorsNoEmpty, "Nordea factoring code for %s is empty", "Firmal %s Nordea faktoringu kood peab olema täidetud")
        Map_Str(safStrings.msg_DebtorsNoEmpty2013, "Registry number for %s is empty", "Firmal %s Reg.Nr. peab olema täidetud")
        Map_Str(safStrings.msg_DocDateGreater, "Document %s. Docdate cant be from future period", "Dokumendi %s kuupäev on suurem kui tänane kuupäev")
        Map_Str(safStrings.msg_PromptDateEmpty, "Dokument %s. Prompt date is empty", "Dokumendi %s maksetähtaeg on puudu")
        Map_Str(safStrings.msg_MultipleCurrency, "Documents with different currencies are selected", "Tohib valida ainult samas valuutas dokumente")


        Map_Str(safStrings.msg_Export, "Exporting data... ", "Andmete eksportimine...")

        Map_Str(safStrings.msg_sav, "Saving data file...", "Andmete faili salvestamine...")

        ' The & marks the access-key letter of each button caption.
        Map_Str(safStrings.strmboxOK, "&OK", "&OK")
        Map_Str(safStrings.strmboxAbort, "&Abort", "K&atkesta")
        Map_Str(safStrings.strmboxCancel, "&Cancel", "Ka&tkesta")
        Map_Str(safStrings.strmboxIgnore, "&Ignore", "&Ignoreeri")
        Map_Str(safStrings.strmboxHelp, "&Help", "A&bi")
        Map_Str(safStrings.strmboxNo, "&No", "&Ei")
        Map_Str(safStrings.strmboxRetry, "&Retry", "P&roovi veel")
        Map_Str(safStrings.strmboxYes, "&Yes", "&Jah")
        Map_Str(safStrings.strmboxReport, "Re&port...", "Re&port...")
        Map_Str(safStrings.strmboxDontDisplay, "&Don't display this dialog", "Ära seda dialoogi enam &näita")

    End Sub

#End Region

#Region "Public Function SStr(sID as string,Params as String()) as string"

    Public Function SStr(ByVal sID As safStrings, ByVal ParamArray Params() As Object) As String

        Dim arrTmp() As String = Nothing
        Dim ind As Integer, Cnt As Integer
        Dim Result As String = ""
        ' Keys outside the open range, including the two sentinels, yield an empty string.
        If (sID > safStrings.str_First And sID < safStrings.str_Last) Then
            ' Any other language ID leaves Result empty, so the English column below is used.
            If (SAFServFunctions.SAFLang >= 3 And SAFServFunctions.SAFLang <= 5) Then Result = strArray(sID, SAFServFunctions.SAFLang)
            ' This also covers a language column left empty, though Map_Str already copies English
            ' into such columns.
            If (Len(Result) = 0) Then Result = strArray(sID, 3)
            ' With no arguments UBound is -1, so the %s markers stay in the text unchanged.
            If (UBound(Params) >= 0) Then
                arrTmp = Split(Result, "%s")
                Result = ""
                Cnt = UBound(Params)
                ' Loops over whichever is longer, pieces or arguments, interleaving them. For
                ' "Currency %s not known" with "USD", Split gives "Currency " and " not known",
                ' Cnt is 1, and the result is "Currency USD not known". Surplus placeholders
                ' become empty, so a file mask given only "X" yields "Nordea export file
                ' (*X.txt)|*.txt". Surplus arguments are appended at the end.
                If (UBound(arrTmp) > Cnt) Then Cnt = UBound(arrTmp)
                For ind = 0 To Cnt
                    If (ind <= UBound(arrTmp)) Then Result = Result & arrTmp(ind)
                    If (ind <= UBound(Params)) Then Result = Result & CStr(Params(ind))
                Next
            End If
        Else
            Result = ""
        End If

        Return Result
    End Function


    ''' <summary>
    ''' Stores one row across every language column, with Estonian and Russian falling back to the
    ''' English text when empty. No call passes a Russian text, so column 5 always repeats English.
    ''' </summary>
    Private Sub Map_Str(ByRef sID As safStrings, ByRef s_Eng As String, ByRef s_Est As String, Optional ByRef s_Rus As String = "")

        strArray(sID, 3) = s_Eng
        strArray(sID, 4) = If(Len(s_Est) > 0, s_Est, s_Eng)
        strArray(sID, 5) = If(Len(s_Rus) > 0, s_Rus, s_Eng)

    End Sub


#End Region


End Module
