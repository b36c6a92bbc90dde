Imports Ude


Partial Friend Class Win32
End Class
