' Stand-in for the host program's SAFParamsTypeLib: a collection of named values, names matched without regard to case.
Namespace SAFParamsTypeLib

    Public Interface ISAFParams
        Function Exists(ByVal Name As String) As Boolean
    End Interface

    Public Class SAFParams
        Inherits Dictionary(Of String, Object)
        Implements ISAFParams

        Public Sub New()
            MyBase.New(StringComparer.OrdinalIgnoreCase)
        End Sub

        Public Function Exists(ByVal Name As String) As Boolean Implements ISAFParams.Exists
            Return ContainsKey(Name)
        End Function
    End Class

    Public Module SAFParamsFunctions

        Public Function CreateParams() As ISAFParams
            Return New SAFParams
        End Function

        ' A name that is not there reads as Nothing.
        Public Property ParamsValue(ByVal Params As ISAFParams, ByVal Name As String) As Object
            Get
                Dim Value As Object = Nothing
                DirectCast(Params, SAFParams).TryGetValue(Name, Value)
                Return Value
            End Get
            Set(ByVal Value As Object)
                DirectCast(Params, SAFParams)(Name) = Value
            End Set
        End Property

    End Module

End Namespace
