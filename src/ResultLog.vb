''' <summary>
''' The program's log, written to standard error so that standard output carries only the result
''' document.
''' </summary>
Public Class ResultLog
  ' The arguments go on one line, with every given secret masked.
  Public Sub Write(args As ReadOnlyCollection(Of String), secrets As String())
    Dim line As String = String.Join(" ", args)
    For Each secret As String In secrets
      If secret <> String.Empty Then
        line = line.Replace(secret, "********")
      End If
    Next
    Console.Error.WriteLine(line)
  End Sub

  Public Sub Write(text As String, newLine As Boolean)
    Console.Error.Write(text)
    If newLine Then
      Console.Error.WriteLine()
    End If
  End Sub
End Class
