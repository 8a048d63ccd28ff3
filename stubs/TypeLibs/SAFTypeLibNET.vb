' Stand-in for the host program's SAFTypeLibNET type library: only the types and members the plug-in uses.
Namespace SAFTypeLibNET

    Public Enum SAFLanguageEnum
        SAFLangEN = 3
        SAFLangEE = 4
        SAFLangSE = 6
    End Enum

    Public Enum SAFPluginTypeEnum
        SAFTypeExport = 1
    End Enum

    Public Enum SAFRecordSetType
        rtForwardOnly = 0
    End Enum

    <Flags>
    Public Enum SAFMsgBoxStyle
        smbOkOnly = 0
        smbYesNo = 4
        smbQuestion = 32
        smbExclamation = 48
        smbInformation = 64
    End Enum

    Public Enum SAFMsgBoxResult
        smbrYes = 6
        smbrNo = 7
    End Enum

    Public Enum enuSAFNotifies
        ehNumberRecords = 1
        ehExportingRecord
        ehStartLoop
        ehEndLoop
    End Enum

    Public Interface ISAFCallback
        Function MsgBox(ByVal Id As Integer, ByVal Text As String, ByVal Style As SAFMsgBoxStyle, ByVal Title As String, ByVal HelpFile As String, ByVal HelpContext As Integer) As SAFMsgBoxResult
        Function Notify(ByVal Id As Integer, ByVal Notification As enuSAFNotifies, ByVal Text As String, ByVal Value As Object) As Boolean
    End Interface

    Public Interface ISAFObject
        ReadOnly Property SAFConnect As ISAFConnect
        ReadOnly Property SAFType As String
        ReadOnly Property Filter As String
        ReadOnly Property Count As Integer
        ReadOnly Property Field(ByVal Name As String) As Object
        Sub FirstRec()
        Sub NextRec()
        ReadOnly Property EOF As Boolean
    End Interface

    Public Interface ISAFConnect
        Function GetUserOption(ByVal Id As Integer, ByVal Section As String, ByVal Key As String, ByVal DefaultValue As Object, ByVal AllUsers As Boolean) As Object
        Sub SetUserOption(ByVal Id As Integer, ByVal Section As String, ByVal Key As String, ByVal Value As Object, ByVal AllUsers As Boolean)
        ReadOnly Property Parent As ISAFApplication
    End Interface

    Public Interface ISAFApplication
        Function InitObject(ByVal SAFType As String, ByVal Fields As String, ByVal Filter As String, ByVal Order As String, ByVal RecordSetType As SAFRecordSetType) As ISAFObject
    End Interface

End Namespace
