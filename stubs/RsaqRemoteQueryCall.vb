' Stand-in for the SAP system's function RSAQ_REMOTE_QUERY_CALL behind the SAP .NET Connector.
' A query is a tab-separated UTF-8 text file <destination folder>/<USERGROUP>/<QUERY>.txt: its
' first line the field names, then one line a record.
Imports System.Text

Public Interface IRfcFunction
    Sub SetValue(name As String, value As Object)
    Sub Invoke(destination As RfcDestination)
    Function GetTable(name As String) As IRfcTable
End Interface

Public Class RsaqRemoteQueryCall
    Implements IRfcFunction

    ''' <summary>
    ''' The fields of structure RSAQLDESC, one row a query field.
    ''' </summary>
    Private Shared ReadOnly DescFields As String() = {"LID", "FPOS", "FCONT", "FCURPOS", "FGRAF", "FTYP", "FLEN", "FDEC", "FOLEN", "FCUR", "FADD", "FDESC", "FNAME", "FCOL", "FNAMENEW", "FNAMEINT", "FKEY", "FGTYP", "FNZERO", "FSUM", "FSONLY", "FSORT", "FSODS", "FSUBT", "FLPOS", "FNUMB", "FNUMBT", "FNOSUM", "FSONP"}
    ''' <summary>
    ''' The width of field LINE of structure RSAQLDATA.
    ''' </summary>
    Private Const LineWidth As Integer = 72

    Private ReadOnly values As New Dictionary(Of String, Object)
    Private ReadOnly tables As New Dictionary(Of String, IRfcTable)

    Public Sub SetValue(name As String, value As Object) Implements IRfcFunction.SetValue
        values(name) = value
    End Sub

    Public Function GetTable(name As String) As IRfcTable Implements IRfcFunction.GetTable
        Return tables(name)
    End Function

    ''' <summary>
    ''' Reads the query and fills LISTDESC (one row a field) and LDATA (the records as one stream
    ''' of "NNN:value" items, cut into LINE rows).
    ''' </summary>
    Public Sub Invoke(destination As RfcDestination) Implements IRfcFunction.Invoke
        Dim fileName As String = Path.Combine(destination.Folder, values("USERGROUP"), values("QUERY") & ".txt")
        If Not File.Exists(fileName) Then Throw New RfcAbapClassException("Query " & values("QUERY") & " of user group " & values("USERGROUP") & " does not exist.")
        Dim lines As String() = File.ReadAllLines(fileName, Encoding.UTF8).Where(Function(line) line <> "").ToArray()
        Dim names As String() = lines(0).Split(ControlChars.Tab)
        Dim records As String()() = lines.Skip(1).Select(Function(line) line.Split(ControlChars.Tab)).ToArray()

        Dim listdesc As New RfcTable("RSAQLDESC")
        ' A field's output length is its longest value.
        Dim widths As Integer() = names.Select(Function(name, i) records.Select(Function(record) record(i).Length).DefaultIfEmpty(0).Max()).ToArray()
        For i As Integer = 0 To names.Length - 1
            Dim desc As String() = Enumerable.Repeat("", DescFields.Length).ToArray()
            desc(1) = (i + 1).ToString()   ' FPOS
            desc(5) = "C"                  ' FTYP
            desc(6) = widths(i).ToString() ' FLEN
            desc(8) = widths(i).ToString() ' FOLEN
            desc(11) = names(i)            ' FDESC
            desc(12) = names(i)            ' FNAME
            listdesc.AddRow(DescFields, desc)
        Next

        Dim stream As String = String.Join(",", records.Select(Function(record) String.Join(";", record.Select(Function(value, i) widths(i).ToString("000") & ":" & value.PadRight(widths(i)))))) & ";/"
        Dim ldata As New RfcTable("RSAQLDATA")
        For start As Integer = 0 To stream.Length - 1 Step LineWidth
            ldata.AddRow({"LINE"}, {stream.Substring(start, Math.Min(LineWidth, stream.Length - start))})
        Next

        tables("LISTDESC") = listdesc
        tables("LDATA") = ldata
    End Sub
End Class
