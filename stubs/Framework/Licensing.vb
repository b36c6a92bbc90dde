' Stand-in for the maker's licence framework (QUALERA.MIS.MISLicenses and QUALERA.License), which
' can't be had. It always refuses: LoadLicenses finds no licence, so no licence is ever valid.
Namespace QUALERA.License

    Public Enum EnumProductNumber
        SAP
    End Enum

    Public Class License
        Public ReadOnly Property ExpiryDate() As Date
            Get
                Return Date.MinValue
            End Get
        End Property
    End Class

    Public Class LicenseException
        Inherits ApplicationException

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace

Namespace QUALERA.MIS

    Public Class MISLicenses
        Implements IDisposable

        ''' <summary>
        ''' There is no licence store behind this stand-in: nothing is ever found.
        ''' </summary>
        Public Function LoadLicenses() As Boolean
            Return False
        End Function

        Default Public ReadOnly Property Item(ByVal product As QUALERA.License.EnumProductNumber) As QUALERA.License.License
            Get
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property IsExpired() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
