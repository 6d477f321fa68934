Public Module VBHelpers

  ' Escapes a string for a single-quoted JavaScript literal: backslash and single quote.
  Public Function Quotify(ByVal text As String) As String
    If text Is Nothing Then Return ""
    Return text.Replace("\", "\\").Replace("'", "\'")
  End Function

End Module
