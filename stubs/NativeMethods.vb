' Stand-in for the Windows sign-in calls LogonUser (advapi32.dll) and CloseHandle (kernel32.dll),
' which this machine lacks. LogonUser signs nobody in: it hands back the current identity's token.
Module NativeMethods
  Public Function LogonUser(userName As String, domain As String, password As String, logonType As Integer, logonProvider As Integer, ByRef token As IntPtr) As Boolean
    token = WindowsIdentity.GetCurrent().Token
    Return True
  End Function

  Public Function CloseHandle(handle As IntPtr) As Boolean
    Return True
  End Function
End Module
