' Stand-in for the SAP .NET Connector's exception for an error raised in the SAP system.
Public Class RfcAbapClassException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
