' Stand-in for the host editor's KernManage assembly: finds the plug-in object behind a name.
Imports KernelManageObject
Imports LMHypKernelWrp10

Namespace KernManage

  Public Class CKernelManage
    Public Function GetManageObjectFromName(ByVal kernel As CLMKernel, ByVal name As String) As CLMManageObject
      Dim obj As CLMObject = Nothing
      kernel.GetObjectFromName(name, obj)
      If obj Is Nothing Then Return Nothing
      Return obj.manageobject
    End Function

    ' Hands a new plug-in object its wrapper as the host does: its default size, then Init.
    Public Sub PlaceManageObject(ByVal wrp As CLMObject, ByVal obj As CLMManageObject)
      wrp.manageobject = obj
      obj.m_Privateobjectwrp = wrp
      Dim w, h As Integer
      obj.GetDefaultWH(w, h)
      wrp.w = w
      wrp.h = h
      obj.Init(wrp)
    End Sub
  End Class

End Namespace
