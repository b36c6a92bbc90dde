' Stand-in for the OleDb command and parameters of System.Data.OleDb, which Mono does not implement:
' its OleDbCommand throws NotImplementedException, even from its finalizer. Code in the QUALERA
' namespaces binds to these types before the imported System.Data.OleDb ones; SQLTools runs them.
Namespace QUALERA

    Public Class OleDbCommand
        Implements IDisposable

        Private _commandText As String
        Private ReadOnly _parameters As New OleDbParameterCollection

        Public Sub New(ByVal commandText As String)
            _commandText = commandText
        End Sub

        Public Property CommandText() As String
            Get
                Return _commandText
            End Get
            Set(ByVal Value As String)
                _commandText = Value
            End Set
        End Property

        Public ReadOnly Property Parameters() As OleDbParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbParameter
        Public ParameterName As String
        Public Value As Object
    End Class

    ''' <summary>
    ''' Positional parameters, in the order of the command's ? marks.
    ''' </summary>
    Public Class OleDbParameterCollection
        Inherits System.Collections.ObjectModel.Collection(Of OleDbParameter)

        Public Function AddWithValue(ByVal parameterName As String, ByVal value As Object) As OleDbParameter
            Dim parameter As New OleDbParameter
            parameter.ParameterName = parameterName
            parameter.Value = value
            Add(parameter)
            Return parameter
        End Function
    End Class

End Namespace
