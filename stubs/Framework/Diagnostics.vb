' Stand-in for the maker's QUALERA.Diagnostics framework, which can't be had: Trace and Log write
' their text out through System.Diagnostics.Trace and standard error.
Namespace QUALERA.Diagnostics

    Public Enum LogEntryTypes
        Information
        Warning
        [Error]
    End Enum

    Public NotInheritable Class Trace
        Public Shared Sub Write(ByVal message As String)
            System.Diagnostics.Trace.WriteLine(message)
        End Sub
    End Class

    Public NotInheritable Class Log
        Public Shared Sub Write(ByVal message As String, ByVal entryType As LogEntryTypes)
            Console.Error.WriteLine(entryType.ToString() & ": " & message)
        End Sub

        Public Shared Sub Write(ByVal ex As Exception)
            Write(ex.ToString(), LogEntryTypes.Error)
        End Sub
    End Class

End Namespace
