' Stand-in for the SAP .NET Connector's table: rows of one structure, whose ToString gives
' "TABLE  " and then each row as "[STRUCTURE <structure> { FIELD <name>=<value> ... }]", joined by one blank.
Public Interface IRfcTable
    ReadOnly Property Count As Integer
End Interface

Public Class RfcTable
    Implements IRfcTable

    Private ReadOnly structureName As String
    Private ReadOnly rows As New List(Of String)

    Public Sub New(structureName As String)
        Me.structureName = structureName
    End Sub

    ''' <summary>
    ''' Adds one row from its field names and values, in order.
    ''' </summary>
    Public Sub AddRow(names As String(), values As String())
        rows.Add(String.Concat(names.Select(Function(name, i) " FIELD " & name & "=" & values(i))))
    End Sub

    Public ReadOnly Property Count As Integer Implements IRfcTable.Count
        Get
            Return rows.Count
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return "TABLE  " & String.Join(" ", rows.Select(Function(row) "[STRUCTURE " & structureName & " {" & row & " }]"))
    End Function
End Class
