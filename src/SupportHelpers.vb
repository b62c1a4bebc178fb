Module SupportHelpers
  Public Function IsDebugMode() As Boolean
    Return Debugger.IsAttached
  End Function

  ''' <summary>
  ''' The password is given as Base64 of its UTF-8 text. Text that is not Base64 throws.
  ''' </summary>
  Public Function DecodePassword(password As String) As String
    Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(password))
  End Function

  ' The name carries the prefix that ParseArguments adds, which is removed before comparing.
  Public Function IsLocalComputer(computerName As String) As Boolean
    Dim name As String = computerName.Replace(StringDecoder.Decode(615664655), String.Empty).ToLower
    Return name = Environment.MachineName.ToLower OrElse name = "localhost"
  End Function

  ''' <summary>
  ''' Logs the error and writes the error document for the monitoring system. A warning ends with
  ''' exit code 1, an error with 2.
  ''' </summary>
  Public Sub HandleError(ex As Exception, log As ResultLog, isWarning As Boolean)
    log.Write(ex.Message, True)
    Console.WriteLine(<result><error>1</error><text><%= ex.Message %></text></result>)
    Environment.ExitCode = If(isWarning, 1, 2)
  End Sub

  ' Ends the program, since its callers go on after the call.
  Public Sub ShowUsage(title As String, usageLines As List(Of String), log As ResultLog, channelNames As List(Of String), isWarning As Boolean)
    log.Write(title, True)
    For Each line As String In usageLines
      log.Write(line, True)
    Next
    log.Write("Channels:", True)
    For Each name As String In channelNames
      log.Write(name, True)
    Next
    Environment.Exit(If(isWarning, 1, 2))
  End Sub
End Module
