' Stand-in for the SAP .NET Connector's destinations: no SAP system can be had here, so a
' destination is a folder of query files (see RsaqRemoteQueryCall), named in the program's
' appSettings with key = destination name and value = folder.
Imports System.Configuration

Public NotInheritable Class RfcDestinationManager
    ''' <summary>
    ''' Looks the destination up in appSettings; a relative folder is taken from the current directory.
    ''' </summary>
    Public Shared Function GetDestination(name As String) As RfcDestination
        Dim folder As String = ConfigurationManager.AppSettings(name)
        If folder Is Nothing Then Throw New ArgumentException("Destination " & name & " is not configured.")
        Return New RfcDestination(Path.GetFullPath(folder))
    End Function
End Class

Public Class RfcDestination
    Friend ReadOnly Folder As String

    Friend Sub New(folder As String)
        Me.Folder = folder
    End Sub

    Public ReadOnly Property Repository As New RfcRepository
End Class

Public Class RfcRepository
    Public Function CreateFunction(name As String) As IRfcFunction
        If name <> "RSAQ_REMOTE_QUERY_CALL" Then Throw New ArgumentException("Function " & name & " is not known.")
        Return New RsaqRemoteQueryCall
    End Function
End Class
