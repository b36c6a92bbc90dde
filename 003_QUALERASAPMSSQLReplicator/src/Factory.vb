' Hands out Replicator and SapField objects by calling their constructors and keeps no state of
' its own. Deriving from MarshalByRefObject lets code in another application domain call it
' through a proxy.
Imports System
Imports System.Data.SqlClient
Imports QUALERA.SAP
Imports QUALERA.SAP.RFC


''' Public Class Factory
''' Purpose:    Serves as the main module to retrieve all information related to 
'''             SAP Replicator.
Public Class Factory
    Inherits MarshalByRefObject

    Public Const ID_TYPE_SIZE As Integer = 128

    Public Function CreateReplicator(ByVal ID As String, ByVal sapTable As String, ByVal sqlTable As String) As Replicator
        Return New Replicator(ID, sapTable, sqlTable)
    End Function

    Public Function CreateReplicator(ByVal ID As String, ByVal sapTable As String, ByVal sqlTable As String, ByVal allowNulls As Boolean) As Replicator
        Return New Replicator(ID, sapTable, sqlTable, allowNulls)
    End Function

    ''' <summary>
    ''' Passing sapTable twice gives the SQL table the same name as the SAP table.
    ''' </summary>
    Public Function CreateReplicator(ByVal ID As String, ByVal sapTable As String) As Replicator
        Return New Replicator(ID, sapTable, sapTable)
    End Function

    Public Function GetReplicator(ByVal ID As String) As Replicator
        Return New Replicator(ID)
    End Function

    Public Function GetReplicators() As Replicator()
        ' Each call builds a fresh ReplicatorCollection and returns its contents as an array.
        Return (New ReplicatorCollection()).ToArray()
    End Function

    Public Function CreateSapField(ByVal fieldId As String) As SapField
        Return New SapField(fieldId)
    End Function
End Class
