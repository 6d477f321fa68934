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
  End Class

End Namespace
