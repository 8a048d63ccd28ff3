' Stand-in for the host program: the connection to the company database (a SQLite file), the user options
' kept there, and the registers it opens for a plug-in.
Imports Mono.Data.Sqlite
Imports Mellaria.SAF.SAFTypeLibNET

Public Class HostConnect
    Implements ISAFConnect, ISAFApplication

    Private ReadOnly Connection As SqliteConnection

    Public Sub New(ByVal Database As String)
        Connection = New SqliteConnection("Data Source=" & Database)
        Connection.Open()
    End Sub

    Public ReadOnly Property Parent As ISAFApplication Implements ISAFConnect.Parent
        Get
            Return Me
        End Get
    End Property

    Public Function GetUserOption(ByVal Id As Integer, ByVal Section As String, ByVal Key As String, ByVal DefaultValue As Object, ByVal AllUsers As Boolean) As Object Implements ISAFConnect.GetUserOption
        Dim Value As Object = Command("SELECT Value FROM useroption WHERE Id = ? AND Section = ? AND Key = ?", Id, Section, Key).ExecuteScalar()
        Return If(Value Is Nothing, DefaultValue, Value)
    End Function

    Public Sub SetUserOption(ByVal Id As Integer, ByVal Section As String, ByVal Key As String, ByVal Value As Object, ByVal AllUsers As Boolean) Implements ISAFConnect.SetUserOption
        Command("INSERT OR REPLACE INTO useroption (Id, Section, Key, Value) VALUES (?, ?, ?, ?)", Id, Section, Key, Value).ExecuteNonQuery()
    End Sub

    ' A SAFType that is a SELECT statement runs as given; SDInvoice is each invoice with its company and
    ' currency, the asked-for Fields added. Nothing when the database refuses the statement.
    Public Function InitObject(ByVal SAFType As String, ByVal Fields As String, ByVal Filter As String, ByVal Order As String, ByVal RecordSetType As SAFRecordSetType) As ISAFObject Implements ISAFApplication.InitObject
        Dim Sql As String = SAFType
        If Not SAFType.TrimStart().StartsWith("select", StringComparison.OrdinalIgnoreCase) Then
            If Not SAFType.Equals("SDInvoice", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Sql = "SELECT sdinvoice.*, grcompany.Code AS ""GRCompany.Code"", grcurrency.Code AS ""GRCurrency.Code"""
            For Each Field In Fields.Split(","c).Select(Function(F) F.Trim()).Where(Function(F) F <> "")
                Sql &= ", " & Field & " AS """ & Field & """"
            Next
            Sql = "SELECT * FROM (" & Sql & " FROM sdinvoice LEFT JOIN grcompany ON grcompany.ID = sdinvoice.CompanyID LEFT JOIN grcurrency ON grcurrency.ID = sdinvoice.CurrencyID)"
            If Filter <> "" Then Sql &= " WHERE " & Filter
            If Order <> "" Then Sql &= " ORDER BY " & Order
        End If
        Try
            Return New HostObject(Me, SAFType, Filter, Command(Sql).ExecuteReader())
        Catch ex As SqliteException
            Return Nothing
        End Try
    End Function

    Private Function Command(ByVal Sql As String, ByVal ParamArray Values() As Object) As SqliteCommand
        Dim Cmd As New SqliteCommand(Sql, Connection)
        For Each Value In Values
            Cmd.Parameters.Add(New SqliteParameter With {.Value = Value})
        Next
        Return Cmd
    End Function

End Class

' A register's records, read whole; the first record is current. Field names match in any case and an
' empty value reads as "".
Public Class HostObject
    Implements ISAFObject

    Private ReadOnly Rows As New List(Of Dictionary(Of String, Object))
    Private Position As Integer

    Public Sub New(ByVal Connect As ISAFConnect, ByVal SAFType As String, ByVal Filter As String, ByVal Reader As IDataReader)
        SAFConnect = Connect
        Me.SAFType = SAFType
        Me.Filter = Filter
        Using Reader
            While Reader.Read()
                Dim Row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                For I = 0 To Reader.FieldCount - 1
                    If Not Row.ContainsKey(Reader.GetName(I)) Then Row.Add(Reader.GetName(I), If(Reader.IsDBNull(I), "", Reader.GetValue(I)))
                Next
                Rows.Add(Row)
            End While
        End Using
    End Sub

    Public ReadOnly Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect
    Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
    Public ReadOnly Property Filter As String Implements ISAFObject.Filter

    Public ReadOnly Property Count As Integer Implements ISAFObject.Count
        Get
            Return Rows.Count
        End Get
    End Property

    Public ReadOnly Property Field(ByVal Name As String) As Object Implements ISAFObject.Field
        Get
            Return Rows(Position)(Name)
        End Get
    End Property

    Public Sub FirstRec() Implements ISAFObject.FirstRec
        Position = 0
    End Sub

    Public Sub NextRec() Implements ISAFObject.NextRec
        Position += 1
    End Sub

    Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
        Get
            Return Position >= Rows.Count
        End Get
    End Property

End Class
