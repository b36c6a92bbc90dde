' Loads replicator definitions from the database when constructed and keeps them as a typed list
' of Replicator objects. The constructor queries the saprReplicator table for IDs and builds one
' Replicator per row, so the list reflects the table as it was at creation time. Add, Remove, the
' indexer and ToArray then work only on that in-memory list.
Imports System.Data
Imports System.Data.OleDb

Friend Class ReplicatorCollection
	Inherits System.Collections.CollectionBase

#Region " METHODS "
	Public Sub New()
		' Get all replicators
		RetrieveAllSapReplicators()
	End Sub

	Private Sub RetrieveAllSapReplicators()
		Dim cmd As OleDbCommand = Nothing
		Dim dt As DataTable = Nothing

		Try
			cmd = New OleDbCommand("select [ID] from saprReplicator")
			dt = QUALERA.Data.SQLTools.ExecuteFillDataTable(cmd)

			Dim drow As DataRow
			For Each drow In dt.Rows
				' Only the ID column is read, and each Replicator is built from that value
				' converted to text.
				Dim rep As New Replicator(drow(0).ToString)
				Me.Add(rep)
			Next
		Catch ex As System.Runtime.InteropServices.COMException
			' One specific COM error code is rewrapped as a ValidationException with a
			' connectivity message; every other exception propagates.
			If ex.ErrorCode = -2147201022 Then
				Throw New ValidationException("SAP Replicator: SQL Connectivity (Server Object is not Available).", ex)
			Else
				Throw ex
			End If
		Catch ex As Exception
			Throw ex
		Finally
			If Not dt Is Nothing Then dt.Dispose()
			If Not cmd Is Nothing Then cmd.Dispose()
		End Try
	End Sub

	Friend Sub Add(ByVal replicator As Replicator)
		Me.List.Add(replicator)
	End Sub

	Friend Sub Remove(ByVal replicator As Replicator)
		Me.List.Remove(replicator)
	End Sub

	Friend Default ReadOnly Property Item(ByVal index As Integer) As Replicator
		Get
			Return CType(Me.List(index), Replicator)
		End Get
	End Property

	Friend Function ToArray() As Replicator()
		' The upper bound is Count - 1, so an empty collection yields a zero-length array instead
		' of failing.
		Dim arr As Replicator() = New Replicator(Me.List.Count - 1) {}
		Me.List.CopyTo(arr, 0)

		Return arr
	End Function
#End Region
End Class
