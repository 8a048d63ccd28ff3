' Stand-in for the host program's ServFunctions library: the language setting that the whole plug-in shares.
Namespace ServFunctions

    Public Class SAFServFunctions
        Public Shared SAFLang As SAFTypeLibNET.SAFLanguageEnum = SAFTypeLibNET.SAFLanguageEnum.SAFLangEN
    End Class

End Namespace
