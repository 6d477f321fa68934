' Stand-in for the host's LMIFRAME plug-in: an object that shows the page at m_src.
Namespace LMIFrame

  Public Class OBJIFrame
    Inherits KernelManageObject.CLMManageObject

    Public m_src As String
  End Class

End Namespace
