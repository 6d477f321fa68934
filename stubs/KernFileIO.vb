' Stand-in for the host editor's KernFileIO assembly. The host's page file is text, one value a
' line, each line ending in CRLF.
Namespace KernFileIO

  Public Class KernFileIO
    Private m_text As String
    Private m_pos As Integer

    Public Sub New(Optional ByVal text As String = "")
      m_text = text
    End Sub

    Public ReadOnly Property Text() As String
      Get
        Return m_text
      End Get
    End Property

    ' Reads the next line; there is none past the end of the file.
    Public Sub LoadStringW(ByRef value As String)
      If m_pos >= m_text.Length Then Throw New IO.EndOfStreamException()
      Dim eol As Integer = m_text.IndexOf(vbCrLf, m_pos)
      If eol < 0 Then eol = m_text.Length
      value = m_text.Substring(m_pos, eol - m_pos)
      m_pos = Math.Min(eol + 2, m_text.Length)
    End Sub

    Public Sub WriteString(ByVal value As String)
      m_text = m_text & value & vbCrLf
    End Sub

    ' Moves the read position by n characters, back when n is negative.
    Public Sub Seek(ByVal n As Integer)
      m_pos = Math.Max(0, m_pos + n)
    End Sub
  End Class

End Namespace
