Imports QUALERA.SAP.RFC

''' <summary>
''' Loads the saved logon settings, connects and prints the rows of the SAP table named as the first
''' argument (T002 by default).
''' </summary>
Module Program

    Function Main(ByVal args As String()) As Integer
        Dim tableName As String = If(args.Length > 0, args(0), "T002")
        Using conn As New Connection
            conn.LoadSettings()
            Try
                conn.Connect()
                Dim rows As System.Data.DataTable = conn.GetTable(tableName).CopyToDataTable()
                For Each row As System.Data.DataRow In rows.Rows
                    Console.WriteLine(String.Join(vbTab, row.ItemArray))
                Next
                Return 0
            Catch ex As QUALERA.License.LicenseException
                Console.WriteLine("Connect refused: " & ex.Message)
                Return 1
            Catch ex As RFCException
                Console.WriteLine("SAP error: " & ex.Message)
                Return 1
            End Try
        End Using
    End Function

End Module
