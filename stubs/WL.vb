' Stand-in for WL.CClasseWDL, part of the runtime that the LordaLia client library was built with,
' which is not on this machine. TermVM ends that runtime; here it only says so.
Namespace WL

    Public Class CClasseWDL
        Public Shared Sub TermVM()
            Console.WriteLine("WL runtime ended.")
        End Sub
    End Class

End Namespace
