' Exports the selected invoice records as a semicolon-separated text file made of a header line,
' one line per record and a trailer of counts and sums. ExportData drives the whole run: it turns
' the selection into a filter with SetFilter, reloads the records through the connection, extends
' the target name with SetFileName, then builds the whole file text in memory and writes it only
' when no company lacks its identifying code. The constructor and SetOptions fill the shared
' property set that ExportData reads. Missing codes and runtime errors are appended to a file
' named after the passed file name with ".err" added. Option Compare Text makes the = and <>
' string comparisons below case-insensitive.
Option Compare Text
Imports Mellaria.SAF.VB6Helper
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions

Public Class NordeaFactExp2013
    Implements Mellaria.SAF.SAFPluginNET.ISAFImportExportNET

    Dim me_Callback As ISAFCallback
    Dim me_Properties As ISAFParams
    'Reference to the file opened in REGNAV
    Dim me_SAFObject As ISAFObject
    ''' <summary>
    ''' Selection as passed to ExportData; SetFilter accepts an array of IDs, a single number, a
    ''' filter string or Nothing.
    ''' </summary>
    Dim me_Selection As Object
    ''' <summary>
    ''' Target path; SetFileName may add ".csv" to it, and only this adjusted name receives the
    ''' export.
    ''' </summary>
    Dim me_FileName As String
    ''' <summary>
    ''' The numeric value of the member is written into each record line as the document type, so 1
    ''' means invoice and 2 means credit note.
    ''' </summary>
    Private Enum BatchType
        eInvoice = 1
        eCreditInvoice = 2
    End Enum
    Dim TempPath As String
    Dim TempFile As String
    ''' <summary>
    ''' Record filter built by SetFilter and passed to InitObject in ExportData.
    ''' </summary>
    Dim tmpFilter As String


    Private WriteOnly Property ISAFImportExportNET_Callback() As SAFTypeLibNET.ISAFCallback Implements SAFPluginNET.ISAFImportExportNET.Callback
        Set(ByVal value As SAFTypeLibNET.ISAFCallback)
            me_Callback = value
        End Set
    End Property

    Private Property ISAFImportExportNET_Properties() As SAFParamsTypeLib.ISAFParams Implements SAFPluginNET.ISAFImportExportNET.Properties
        Get
            Return me_Properties
        End Get
        Set(ByVal value As SAFParamsTypeLib.ISAFParams)
            me_Properties = value
        End Set
    End Property

    ''' <summary>
    ''' Returns no value; success or failure is reported only through message boxes, the callback
    ''' and the ".err" file.
    ''' </summary>
    Private Function ISAFImportExportNET_ExportData(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object, ByVal FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ExportData
        On Error GoTo ErrorHandler
        Dim ErrorText As String

        Dim RegNoOption As Boolean

        Dim BatchNo As Integer
        Dim TmpCurr As String
        Dim RecBatchType As BatchType
        Dim CustRegNo As String
        Dim CSVStr As String
        Dim CompanyName As String

        'Dictionary of clients with no value in NordeaCode field
        Dim CompaniesWithMissingNordeaCode As Collections.Generic.Dictionary(Of String, String)

        Dim ClientCode As String

        Dim Fil As System.IO.StreamWriter
        Dim TrailerStr As String
        Dim HeaderStr As String
        Dim RecCount As Integer
        Dim TotalAmount As Decimal
        Dim CurrencyStr As String
        Dim CreditNoteCount As Integer
        Dim CreditNoteAmount As Decimal
        Dim InvoiceCount As Integer
        Dim InvoiceAmount As Decimal
        Dim NowPercentage As Double
        Dim RowNumber As Integer

        Dim FileText As String = ""
        Dim ErrorsOut As String = ""
        Dim FileOpen As Boolean 'Indicates if Fil is open

        me_Selection = Selection
        me_FileName = FileName
        me_SAFObject = SAFObject
        ' SetFilter falls back to me_SAFObject.Filter when there is no selection, so the field
        ' must be assigned before this call.
        SetFilter() 'Set the filter to export the right records

        ' From here on me_SAFObject is Nothing until InitObject reloads it, so the option lookup
        ' below goes through the SAFObject parameter.
        me_SAFObject = Nothing
        RegNoOption = SAFObject.SAFConnect.GetUserOption(0, "Export", "SDInvoice.NordeaFactExportUseRegNo", True, False)

        If RegNoOption = False Then
            'Check if something exists in U_Nordeafactcode
            Dim so As SAFTypeLibNET.ISAFObject = SAFObject.SAFConnect.Parent.InitObject("select u_nordeafactcode from grcompany where 1=0", "", "", "", SAFTypeLibNET.SAFRecordSetType.rtForwardOnly)
            If so Is Nothing Then
                me_Callback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_NordeaFactCodeMissing), SAFMsgBoxStyle.smbExclamation + SAFMsgBoxStyle.smbOkOnly, "", "", 0)
                GoTo ExitProc 'There isn't something in grcompany.u_nordeafactcode
            End If
        End If

        Dim FieldstoExp As String
        If RegNoOption Then
            FieldstoExp = "grcompany.regno, sourcedocno"
        Else
            FieldstoExp = "grcompany.u_nordeafactcode, sourcedocno"
        End If

        'Initialize the object with all the records
        me_SAFObject = SAFObject.SAFConnect.Parent.InitObject(SAFObject.SAFType, FieldstoExp, tmpFilter, "", SAFTypeLibNET.SAFRecordSetType.rtForwardOnly)

        SetFileName()

        CompaniesWithMissingNordeaCode = New Collections.Generic.Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        ClientCode = me_SAFObject.SAFConnect.GetUserOption(0, "Export", "SDInvoice.NordeaFactClientCode", "", False)
        ' The client code must be 1 to 7 characters long; an empty or longer value stops the
        ' export before any file is touched.
        If Len(ClientCode) > 7 OrElse ClientCode = "" Then
            me_Callback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_ClientCodeWrong2013), SAFMsgBoxStyle.smbExclamation, "", "", 0)
            GoTo ExitProc
        End If

        ' Errors during the existence check or the question are ignored so the export continues.
        On Error Resume Next

        'If the file already exists, get user permission for overwrite
        If System.IO.File.Exists(me_FileName) Then
            If me_Callback.MsgBox(123, UIStrings.SStr(UIStrings.safStrings.msg_OverwriteFile), SAFMsgBoxStyle.smbQuestion + SAFMsgBoxStyle.smbYesNo, "", "", 0) = SAFTypeLibNET.SAFMsgBoxResult.smbrNo Then
                GoTo ExitProc
            End If
        End If

        On Error GoTo ErrorHandler
        'Gets the percentage of each record
        If me_SAFObject.Count <> 0 Then
            ' Progress step per record, counting one extra step for the initial notification; with
            ' 4 records the step is 20, and RowNumber (starting at 2) makes the first record
            ' report 40 % and the last 100 %.
            NowPercentage = 100 / (me_SAFObject.Count + 1)
            RowNumber = 2 'If there's no error file, starts from 2
        Else
            me_Callback.MsgBox(123, UIStrings.SStr(UIStrings.safStrings.msg_DontExist), SAFMsgBoxStyle.smbExclamation, "", "", 0)
            GoTo ExitProc
        End If

        If Not me_Callback.Notify(1, enuSAFNotifies.ehNumberRecords, "", me_SAFObject.Count + 1) Then GoTo ExitProc

        If Not me_Callback.Notify(1, enuSAFNotifies.ehExportingRecord, "", 1) Then GoTo ExitProc

        ' The incremented batch number is saved back only after a successful write, so a cancelled
        ' or failed run reuses the same number next time.
        BatchNo = me_SAFObject.SAFConnect.GetUserOption(0, "Export", "SDInvoice.NordeaFactExportBatchNo", 0, False)
        BatchNo = BatchNo + 1

        ' The currency is read before FirstRec from the record the new set is positioned on; every
        ' record in the loop must match it, otherwise the export stops with a message.
        TmpCurr = Trim(me_SAFObject.Field("GRCurrency.Code"))
        ' Currency "USD" gives field value 3 and any other gives 1, unless the AgreementNumber
        ' property exists, which overrides both.
        If TmpCurr = "USD" Then
            CurrencyStr = "3"
        Else
            CurrencyStr = "1"
        End If
        If Not me_Properties Is Nothing Then
            If me_Properties.Exists("AgreementNumber") Then
                CurrencyStr = ParamsValue(me_Properties, "AgreementNumber")
            End If
        End If


        With me_SAFObject
            .FirstRec() 'Get the first record
            RecCount = 0
            'Header
            HeaderStr = "0;" & BatchNo & ";" & ClientCode & ";" & CurrencyStr & ";" & TmpCurr & ";" & Vb6Format(Today(), "YYYYMMDD") & ";" & BatchNo & vbNewLine
            Do While .EOF = False
                If TmpCurr <> Trim(.Field("GRCurrency.Code")) Then
                    me_Callback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_MultipleCurrency), SAFMsgBoxStyle.smbExclamation + SAFMsgBoxStyle.smbOkOnly, "", "", 0)
                    GoTo ExitProc
                End If
                ' A negative total makes the record a credit note; zero and positive totals count
                ' as invoices.
                If CDec(.Field("TotalAmount")) < 0 Then
                    RecBatchType = BatchType.eCreditInvoice
                Else
                    RecBatchType = BatchType.eInvoice
                End If
                CSVStr = "1;" & BatchNo
                If RegNoOption Then
                    CustRegNo = .Field("GRCompany.Regno")
                    ' A company without a code is still written into FileText, but any entry in
                    ' this dictionary later blocks writing the file.
                    If CustRegNo = "" Then
                        ' The dictionary is keyed by the formatted message and compares
                        ' case-insensitively, so each company is listed once however many of its
                        ' records appear.
                        If Not CompaniesWithMissingNordeaCode.ContainsKey(UIStrings.SStr(UIStrings.safStrings.msg_RegNoUse, .Field("GRCompany.Code"))) Then
                            CompaniesWithMissingNordeaCode.Add(UIStrings.SStr(UIStrings.safStrings.msg_RegNoUse, .Field("GRCompany.Code")), UIStrings.SStr(UIStrings.safStrings.msg_RegNoUse, .Field("GRCompany.Code")))
                        End If
                    End If
                    ' The registration number goes into the fourth field and the custom code into
                    ' the third; the other one is left empty.
                    CSVStr = CSVStr & ";;" & CustRegNo & ";"
                Else
                    CustRegNo = .Field("GRCompany.U_NordeaFactCode")
                    If CustRegNo = "" Then
                        If Not CompaniesWithMissingNordeaCode.ContainsKey(UIStrings.SStr(UIStrings.safStrings.msg_NordeaFactCodeUse, .Field("GRCompany.Code"))) Then
                            CompaniesWithMissingNordeaCode.Add(UIStrings.SStr(UIStrings.safStrings.msg_NordeaFactCodeUse, .Field("GRCompany.Code")), UIStrings.SStr(UIStrings.safStrings.msg_NordeaFactCodeUse, .Field("GRCompany.Code")))
                        End If
                    End If
                    CSVStr = CSVStr & ";" & CustRegNo & ";;"
                End If
                CSVStr = CSVStr & CStr(.Field("Sourcedocno")) & ";" & Vb6Format(.Field("DocDate"), "YYYYMMDD") & ";" & RecBatchType & ";"
                If RecBatchType = BatchType.eInvoice Then
                    InvoiceAmount = InvoiceAmount + CDec(.Field("TotalAmount"))
                    InvoiceCount = InvoiceCount + 1
                    ' Only invoices carry the due date; credit notes leave that field empty.
                    CSVStr = CSVStr & Vb6Format(.Field("PromptDate"), "YYYYMMDD") & ";"
                Else
                    CSVStr = CSVStr & ";"
                    CreditNoteAmount = CreditNoteAmount + CDec(.Field("TotalAmount"))
                    CreditNoteCount = CreditNoteCount + 1
                End If
                ' The amount is formatted with two decimals and the point replaced by a comma, so
                ' 1234.5 becomes "1234,50".
                CSVStr = CSVStr & Replace(Vb6Format(CStr(.Field("TotalAmount")), "#.00"), ".", ",")
                TotalAmount = TotalAmount + CDec(.Field("TotalAmount"))
                RecCount = RecCount + 1
                CSVStr = CSVStr & ";;;;;;;;;;" & vbNewLine
                FileText = FileText & CSVStr
                RowNumber = RowNumber + 1

                If Not me_Callback.Notify(123, enuSAFNotifies.ehExportingRecord, UIStrings.SStr(UIStrings.safStrings.msg_Export) & Vb6Format(NowPercentage * (RowNumber - 1), "###") & " %", Nothing) Then
                    GoTo ExitProc
                End If

                .NextRec()
            Loop

            ' The trailer holds record count, total, credit note count and sum, then invoice count
            ' and sum, without a trailing line break; WriteLine adds one after it.
            TrailerStr = "9;" & RecCount & ";" & Replace(Vb6Format(CStr(TotalAmount), "#.00"), ".", ",") & ";" & CreditNoteCount & ";"
            TrailerStr = TrailerStr & Replace(Vb6Format(CStr(CreditNoteAmount), "#.00"), ".", ",") & ";" & InvoiceCount & ";"
            TrailerStr = TrailerStr & Replace(Vb6Format(CStr(InvoiceAmount), "#.00"), ".", ",")
            ' The header goes in front only now, because the batch data it needs is known before
            ' the loop but the text was kept apart from the record lines.
            FileText = HeaderStr & FileText & TrailerStr
        End With

        If CompaniesWithMissingNordeaCode.Count > 0 Then
            For Each CompanyName In CompaniesWithMissingNordeaCode.Keys
                ErrorsOut = ErrorsOut & If(ErrorsOut = "", "", vbNewLine) & CompanyName
            Next
        End If

        ' FileText always holds at least the header here, so in practice only the absence of
        ' missing codes decides whether the file is written.
        If FileText <> "" And ErrorsOut = "" Then
            ' Opens with append set to False, so an existing file is replaced after the user
            ' agreed to overwrite it.
            Fil = New System.IO.StreamWriter(me_FileName, False, System.Text.Encoding.Default)
            FileOpen = True
            Fil.WriteLine(FileText)
            me_SAFObject.SAFConnect.SetUserOption(0, "Export", "SDInvoice.NordeaFactExportBatchNo", BatchNo, False)
            'Informs user export was succesfull
            me_Callback.MsgBox(1, UIStrings.SStr(UIStrings.safStrings.msg_ExSuccess), SAFMsgBoxStyle.smbInformation, "", "", 0)
        End If

' Reached by the GoTo statements and by normal completion; it closes the export file and reports
' missing codes.
ExitProc:

        On Error Resume Next
        CompaniesWithMissingNordeaCode = Nothing

        'Checks if the file has been opened.
        If Fil Is Nothing = False Then
            Fil.Close()
        End If
        FileOpen = False

        If Trim(ErrorsOut) <> "" Then
            ' The error log is named after the FileName parameter, not the ".csv"-extended name,
            ' and is appended to on each run.
            Fil = New System.IO.StreamWriter(FileName & ".err", True)
            Fil.WriteLine("****** Errors " & Today & " " & TimeOfDay & " ******" & vbNewLine & ErrorsOut)
            Fil.Close()
            If Not me_Callback Is Nothing Then
                me_Callback.Notify(124, enuSAFNotifies.ehEndLoop, " ", Nothing)
                me_Callback.Notify(124, enuSAFNotifies.ehStartLoop, "", Nothing)
                ' Shows the list of companies missing a code between the end-loop and start-loop
                ' notifications.
                Dim f As New Mellaria.SAF.SAFCompNET.frmImpMessagesBase()
                f.Messages = ErrorsOut
                f.ShowDialog()
                f.Dispose()
                f = Nothing
            End If
        End If

        ' Clearing the error state lets normal completion fall through the handler below doing
        ' only cleanup.
        ErrorText = ""
        Err.Clear()

' Reached on a runtime error or by falling through from ExitProc; FileOpen was already reset
' there, so the file is not closed twice.
ErrorHandler:
        If Err.Number <> 0 Then
            ErrorText = Err.Description
        End If
        On Error Resume Next
        CompaniesWithMissingNordeaCode = Nothing
        If FileOpen Then
            Fil.Close()
            FileOpen = False
        End If
        If ErrorText <> "" Then
            Fil = New System.IO.StreamWriter(FileName & ".err", True)
            Fil.WriteLine("****** Errors " & Today & " " & TimeOfDay & " ******" & vbNewLine & ErrorText & vbNewLine & Err.Description)
            Fil.Close()
            If Not me_Callback Is Nothing Then
                me_Callback.Notify(124, enuSAFNotifies.ehEndLoop, " ", Nothing)
                me_Callback.MsgBox(124, ErrorText & vbNewLine & Err.Description, SAFMsgBoxStyle.smbExclamation Or SAFMsgBoxStyle.smbOkOnly, "", "", 0)
            End If
        End If
        Err.Clear()
    End Function

    ''' <summary>
    ''' Returns False without touching the properties when no object is passed; otherwise resets
    ''' FileMask and returns True.
    ''' </summary>
    Private Function ISAFImportExportNET_SetOptions(ByVal SAFObject As SAFTypeLibNET.ISAFObject, ByVal Selection As Object) As Boolean Implements SAFPluginNET.ISAFImportExportNET.SetOptions
        me_SAFObject = SAFObject
        If me_SAFObject Is Nothing Then
            Exit Function
        End If
        ParamsValue(me_Properties, "FileMask") = UIStrings.SStr(UIStrings.safStrings.msg_FileMaskSEPA, "", "")
        ISAFImportExportNET_SetOptions = True
        me_SAFObject = Nothing
    End Function

    ''' <summary>
    ''' Sets default properties at construction: file mask, "Normal" mode and "Ask" as error
    ''' response.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        me_Properties = CreateParams()
        ParamsValue(me_Properties, "FileMask") = UIStrings.SStr(UIStrings.safStrings.msg_FileMaskSEPA, "", "")
        ParamsValue(me_Properties, "Mode") = "Normal"
        ParamsValue(me_Properties, "ErrResponse") = "Ask"
    End Sub

    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        me_Properties = Nothing
        me_SAFObject = Nothing
    End Sub


    ''' <summary>
    ''' Builds tmpFilter; for an array {5, 7} TmpSet becomes ",5,7" and Mid drops the leading comma,
    ''' giving "ID IN (5,7)"; a number 5 gives "ID=5" and a string is used unchanged.
    ''' </summary>
    Private Sub SetFilter()
        Dim I As Integer
        Dim TmpSet As String = ""

        If Not IsNothing(me_Selection) Then
            If IsArray(me_Selection) Then
                For I = LBound(me_Selection) To UBound(me_Selection)
                    TmpSet = TmpSet & "," & CStr(CType(me_Selection, Array).GetValue(I))
                Next
                tmpFilter = "ID IN (" & Mid(TmpSet, 2) & ")"
            ElseIf IsNumeric(me_Selection) Then
                tmpFilter = "ID=" & CStr(me_Selection)
            Else
                'Dealing with a string
                tmpFilter = me_Selection
            End If
        Else
            tmpFilter = me_SAFObject.Filter
        End If
    End Sub

    ''' <summary>
    ''' Adds ".csv" only to names containing a backslash that do not already end in ".csv" in any
    ''' case, so "C:\out\batch" becomes "C:\out\batch.csv" while "batch" stays as is.
    ''' </summary>
    Private Sub SetFileName()
        'Extends filename if its default filename specified in SAF parameters.
        'Keeps user specified filename
        On Error Resume Next
        If Trim(me_FileName) <> "" Then
            If InStr(me_FileName, "\") > 0 Then
                If UCase(Right(me_FileName, 4)) <> ".CSV" Then
                    me_FileName = me_FileName & ".csv"
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Import is not supported; it returns Nothing and the import file mask is empty.
    ''' </summary>
    Public Function ImportData(ByVal SAFConnect As SAFTypeLibNET.ISAFConnect, ByVal FileName As String) As Object Implements SAFPluginNET.ISAFImportExportNET.ImportData
        Return Nothing
    End Function

    Public ReadOnly Property ImportFileMask() As String Implements SAFPluginNET.ISAFImportExportNET.ImportFileMask
        Get
            Return ""
        End Get
    End Property

    Public Property IsNETPlugin() As Boolean Implements SAFPluginNET.ISAFImportExportNET.IsNETPlugin
    Public Property Mode() As String Implements SAFPluginNET.ISAFImportExportNET.Mode

End Class
