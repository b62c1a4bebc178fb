''' <summary>
''' Starts the program by handing all control to ScheduledTaskChecker.Run.
''' </summary>
Module Program
  Sub Main()
    ScheduledTaskChecker.Run()
  End Sub
End Module
