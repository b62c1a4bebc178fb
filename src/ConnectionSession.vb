''' <summary>
''' Makes what follows Open run as the given user on the network, until Close.
''' </summary>
Public Class ConnectionSession
  Private Const LOGON32_LOGON_NEW_CREDENTIALS As Integer = 9
  Private Const LOGON32_PROVIDER_WINNT50 As Integer = 3

  Private ReadOnly userName As String
  Private ReadOnly password As String
  Private token As IntPtr
  Private context As WindowsImpersonationContext

  Public Sub New(userName As String, password As String)
    Me.userName = userName
    Me.password = password
  End Sub

  Public Sub Open()
    ' A name written DOMAIN\user is split into domain and user.
    Dim domain As String = Nothing
    Dim user As String = userName
    Dim separator As Integer = userName.IndexOf("\"c)
    If separator >= 0 Then
      domain = userName.Substring(0, separator)
      user = userName.Substring(separator + 1)
    End If
    If Not NativeMethods.LogonUser(user, domain, password, LOGON32_LOGON_NEW_CREDENTIALS, LOGON32_PROVIDER_WINNT50, token) Then
      Throw New Win32Exception(Marshal.GetLastWin32Error())
    End If
    context = WindowsIdentity.Impersonate(token)
  End Sub

  Public Sub Close()
    If context IsNot Nothing Then
      context.Undo()
    End If
    NativeMethods.CloseHandle(token)
  End Sub
End Class
