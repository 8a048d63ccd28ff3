' Stand-in for the host program: starts the plug-in as the host does and exports sales invoices with it.
' mono SAFHost.exe <database> <export file> <EN|EE|SE> [selection [Name=Value ...]]
Imports Mellaria.SAF.SAFNordeaFactExpNET
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib

Public Module SAFHost

    Public Sub Main(ByVal Args() As String)
        Dim Language = DirectCast([Enum].Parse(GetType(SAFLanguageEnum), "SAFLang" & Args(2), True), SAFLanguageEnum)
        Dim Plugin As ISAFPluginNET = New DefaultPlugin
        Dim TypeInfo = Plugin.PluginTypes().First(Function(T) T.SupportedSAFTypes.Contains("SDInvoice"))
        Console.WriteLine(TypeInfo.Description(Language))
        Dim Exporter = Plugin.CreatePlugin(TypeInfo.ClassName.Substring(TypeInfo.ClassName.LastIndexOf(".") + 1), Language)
        Exporter.Callback = New ConsoleCallback
        For Each Pair In Args.Skip(4)
            Dim Parts = Pair.Split({"="c}, 2)
            ParamsValue(Exporter.Properties, Parts(0)) = Parts(1)
        Next
        Dim Register = New HostConnect(Args(0)).InitObject("SDInvoice", "", "", "", SAFRecordSetType.rtForwardOnly)
        Exporter.SetOptions(Register, Nothing)
        Console.WriteLine(ParamsValue(Exporter.Properties, "FileMask"))
        Exporter.ExportData(Register, Selection(If(Args.Length > 3, Args(3), "")), Args(1))
    End Sub

    ' "1,2,3" gives an array of those IDs, "5" the number 5, other text the filter as it is, and "" Nothing.
    Private Function Selection(ByVal Text As String) As Object
        If Text = "" Then Return Nothing
        Dim Ids = Text.Split(","c)
        If Not Ids.All(Function(Id) IsNumeric(Id)) Then Return Text
        If Ids.Length = 1 Then Return CInt(Text)
        Return Ids.Select(Function(Id) CInt(Id)).ToArray()
    End Function

End Module

' The host's messages on the console: a Yes/No question reads a line, "y" answering Yes and anything else No.
Public Class ConsoleCallback
    Implements ISAFCallback

    Public Function MsgBox(ByVal Id As Integer, ByVal Text As String, ByVal Style As SAFMsgBoxStyle, ByVal Title As String, ByVal HelpFile As String, ByVal HelpContext As Integer) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
        Console.WriteLine(Text)
        If (Style And SAFMsgBoxStyle.smbYesNo) = 0 Then Return Nothing
        Return If(String.Equals(Trim(Console.ReadLine()), "y", StringComparison.OrdinalIgnoreCase), SAFMsgBoxResult.smbrYes, SAFMsgBoxResult.smbrNo)
    End Function

    Public Function Notify(ByVal Id As Integer, ByVal Notification As enuSAFNotifies, ByVal Text As String, ByVal Value As Object) As Boolean Implements ISAFCallback.Notify
        If Trim(Text) <> "" Then Console.WriteLine(Text)
        Return True
    End Function

End Class
