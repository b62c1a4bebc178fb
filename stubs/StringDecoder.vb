' Stand-in for the program's string decoder, which is not in this repository. The program hides its
' own texts behind numeric keys; this hands back each key as its decimal text and decodes nothing.
' Digits only keep the Convert.ToInt64(..., 16) and String.Format calls on these texts working.
Module StringDecoder
  Public Function Decode(key As Integer) As String
    Return key.ToString()
  End Function
End Module
