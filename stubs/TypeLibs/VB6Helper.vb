' Stand-in for the host program's VB6Helper library: VB6's Format for the formats the plug-in uses,
' "YYYYMMDD" on a date and "#.00" or "###" on a number, each also on its text. Other values come back as text.
Public Module VB6Helper

    Public Function Vb6Format(ByVal Value As Object, ByVal Format As String) As String
        If Format = "YYYYMMDD" Then
            If IsDate(Value) Then Return CDate(Value).ToString("yyyyMMdd")
        ElseIf IsNumeric(Value) Then
            Return CDec(Value).ToString(Format)
        End If
        Return CStr(Value)
    End Function

End Module
