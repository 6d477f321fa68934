Imports LMHypKernelWrp10

' Places popups on the stand-in kernel as the host editor does, and reads back what they write.
Module Host

  Function PlacePopup(Optional ByVal mobile As Boolean = False) As OBJPopup
    Return PlacePopup(New CLMKernel(mobile))
  End Function

  Function PlacePopup(ByVal kernel As CLMKernel) As OBJPopup
    Dim wrp As CLMObject = Nothing
    kernel.GetObjectFromName(kernel.AddObjectNoDlgDim0("LMPopup"), wrp)
    Dim popup As New OBJPopup()
    Call New KernManage.CKernelManage().PlaceManageObject(wrp, popup)
    Return popup
  End Function

  Function KernelOf(ByVal popup As OBJPopup) As CLMKernel
    Dim kernel As CLMKernel = Nothing
    popup.m_objectwrp.GetKernel(kernel)
    Return kernel
  End Function

  Function Saved(ByVal popup As OBJPopup) As String
    Dim fio As New KernFileIO.KernFileIO()
    popup.Save(fio)
    Return fio.Text
  End Function

  ' Loads a popup block, as the host reads it from a page of that version.
  Function Load(ByVal popup As OBJPopup, ByVal version As String, ByVal block As String) As Boolean
    KernelOf(popup).PageVersion = version
    Return popup.Load(New KernFileIO.KernFileIO(block))
  End Function

  Function Script(ByVal popup As OBJPopup) As String
    Dim fio As New KernFileIO.KernFileIO()
    popup.ExportDHTMLOtherScriptNext(fio, 1, fio)
    Return fio.Text
  End Function

  Function Css(ByVal popup As OBJPopup) As String
    Dim wrp As CLMObject = popup.m_objectwrp
    Dim fio As New KernFileIO.KernFileIO()
    popup.ExportCSSObject(fio, "#" & wrp.objectname & "{position:absolute;width:" & wrp.w & "px;height:" & wrp.h & "px;min-height:" & wrp.min_height & "px;}", "", wrp.objectname, 1, True, 0, 0, wrp.w, wrp.h)
    Return fio.Text
  End Function

End Module
