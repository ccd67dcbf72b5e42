''' <summary>
''' Writes the run's log and its CSV dumps: the file dir + filenm is created anew, and each
''' message becomes one line, as given.
''' </summary>
Public Class FileLogger
    Private ReadOnly filepath As String

    Public Sub New(ByVal filenm As String, ByVal dir As String)
        filepath = dir & filenm
        IO.File.WriteAllText(filepath, "")
    End Sub

    Public Sub writelog(ByVal message As String, ByVal entrytype As EventLogEntryType)
        IO.File.AppendAllText(filepath, message & Environment.NewLine)
    End Sub
End Class
