' Part of the FedEx and Blue Dart stand-ins: the counter file from which they issue numbers that
' never repeat, in place of the courier's own server.
Friend Module WaybillCounter
    ''' <summary>
    ''' Issues Count numbers after the last one kept in the file (FirstNumber when there is no file)
    ''' and keeps the last of them in the file.
    ''' </summary>
    Friend Function NextNumbers(ByVal CounterFile As String, ByVal FirstNumber As Long, ByVal Count As Long) As List(Of String)
        Dim Last As Long = FirstNumber - 1
        Dim Numbers As New List(Of String)
        If File.Exists(CounterFile) Then
            Last = CLng(File.ReadAllText(CounterFile).Trim)
        End If
        For I As Long = 1 To Count
            Last = Last + 1
            Numbers.Add(Last.ToString)
        Next
        File.WriteAllText(CounterFile, Last.ToString)
        Return Numbers
    End Function
End Module
