Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports KernTabs
Imports LMHypKernelWrp10
Imports LMPopup

' Does the host editor's part for one popup on a page, on the stand-in host in stubs/:
'   LMPopupExample.exe [--mobile] PAGE [SOURCE]
Module Program

  ''' <summary>
  ''' First line of every saved page; while a page is being read, the kernel holds the file's own
  ''' version instead, and this value is put back afterwards.
  ''' </summary>
  Const PageVersion As String = "10.0.0.0"

  Sub Main(ByVal args As String())
    ' The flag is recognised only as the first argument and is then dropped, so PAGE is args(0)
    ' from here on.
    Dim mobile As Boolean = args.Length > 0 AndAlso args(0) = "--mobile"
    If mobile Then args = args.Skip(1).ToArray()
    If args.Length < 1 Then
      Console.WriteLine("usage: LMPopupExample.exe [--mobile] PAGE [SOURCE]")
      Return
    End If
    Dim page As String = args(0)

    ' Place a popup on the page as the host does.
    Dim kernel As New CLMKernel(mobile)
    Dim wrp As CLMObject = Nothing
    kernel.GetObjectFromName(kernel.AddObjectNoDlgDim0("LMPopup"), wrp)
    Dim popup As OBJPopup = NewPopup(wrp)

    If File.Exists(page) Then
      ' The file is read in the order it is written below: the version line, the marker line, then
      ' the popup's own data, which Load takes from the same reader.
      Dim fio As New KernFileIO.KernFileIO(File.ReadAllText(page))
      Dim line As String = ""
      fio.LoadStringW(line)
      kernel.PageVersion = line
      fio.LoadStringW(line)
      ' OrElse skips Load when the marker differs; on either failure a second popup is placed on
      ' the same wrapper and the loaded one is dropped.
      If line <> popup.SetPageMarkerTag() OrElse Not popup.Load(fio) Then
        Console.WriteLine("The popup in " & page & " could not be loaded; a new popup is used.")
        popup = NewPopup(wrp)
      End If
      kernel.PageVersion = PageVersion
    End If

    If args.Length > 1 Then
      ' An "OBJ:" argument first places a 100 by 30 LMTEXT object under the name after the prefix,
      ' so "OBJ:Text1" asks for "Text1"; m_src still gets the whole argument, prefix included.
      If args(1).StartsWith("OBJ:") Then
        Dim child As CLMObject = Nothing
        kernel.GetObjectFromName(kernel.AddObjectNoDlgDim0("LMTEXT", args(1).Substring(4)), child)
        child.w = 100
        child.h = 30
      End If
      popup.m_src = args(1)
      popup.OnActivated()
    End If

    Application.EnableVisualStyles()
    ' Run returns only when the window closes, so the save and export below include every edit
    ' made in it.
    Application.Run(New EditorWindow(popup, wrp))

    Dim saved As New KernFileIO.KernFileIO()
    saved.WriteString(PageVersion)
    saved.WriteString(popup.SetPageMarkerTag())
    popup.Save(saved)
    saved.WriteString("}")
    File.WriteAllText(page, saved.Text)
    ' Written beside the page, so "page.txt" gives "page.txt.html".
    File.WriteAllText(page & ".html", ExportPage(popup, wrp))
  End Sub

  Private Function NewPopup(ByVal wrp As CLMObject) As OBJPopup
    Dim popup As New OBJPopup()
    Call New KernManage.CKernelManage().PlaceManageObject(wrp, popup)
    Return popup
  End Function

  ' The page as the host exports it: the popup's CSS, its HTML and its script.
  Private Function ExportPage(ByVal popup As OBJPopup, ByVal wrp As CLMObject) As String
    Dim name As String = wrp.objectname
    Dim css As New KernFileIO.KernFileIO()
    ' For an object named P at 10,20, sized 300 by 200, with min_height 0, the rule is
    ' "#P{position:absolute;left:10px;top:20px;width:300px;height:200px;min-height:0px;}".
    Dim rule As String = "#" & name & "{position:absolute;left:" & wrp.x & "px;top:" & wrp.y & "px;width:" & wrp.w & "px;height:" & wrp.h & "px;min-height:" & wrp.min_height & "px;}"
    popup.ExportCSSObject(css, rule, "", name, 1, wrp.IsInitialyVisible, wrp.x, wrp.y, wrp.w, wrp.h)
    Dim html As New KernFileIO.KernFileIO()
    Dim tab As Integer = 0
    popup.ExportHTMLLayoutObjectPre(html, "", "", "", name, tab)
    popup.ExportHTMLLayoutObjectNext(html, "", tab)
    Dim script As New KernFileIO.KernFileIO()
    popup.ExportToDHTML(script, name, """" & name & """")
    ' The script buffer serves as both fio and fiojs, so both outputs land in the one script
    ' block.
    popup.ExportDHTMLOtherScriptNext(script, 1, script)
    Return "<!DOCTYPE html>" & vbCrLf & "<html><head><style>" & vbCrLf & css.Text & "</style></head><body>" & vbCrLf & html.Text &
           "<script>" & vbCrLf & script.Text & "</script>" & vbCrLf & "</body></html>" & vbCrLf
  End Function

End Module

' The host's window for the popup: its drawing and thumbnail, and its tabs.
Public Class EditorWindow
  Inherits Form

  Private ReadOnly m_popup As OBJPopup
  Private ReadOnly m_wrp As CLMObject
  Private ReadOnly m_drawing As New PictureBox With {.Dock = DockStyle.Fill}
  Private ReadOnly m_thumbnail As New PictureBox With {.Dock = DockStyle.Bottom, .Height = 120}
  Private ReadOnly m_tabs As New TabControl With {.Dock = DockStyle.Right, .Width = 420}
  ''' <summary>
  ''' The tabs write straight into the popup without telling the window, so this timer repaints both
  ''' views every 250 ms and an edit shows within a quarter second.
  ''' </summary>
  Private WithEvents m_redraw As New Timer With {.Interval = 250, .Enabled = True}

  Public Sub New(ByVal popup As OBJPopup, ByVal wrp As CLMObject)
    m_popup = popup
    m_wrp = wrp
    Text = popup.GetPresetName() & " - " & wrp.objectname
    Size = New Size(1000, 620)
    AddHandler m_drawing.Paint, Sub(s, e) m_popup.Draw(e.Graphics, 0, 0, m_wrp.w, m_wrp.h)
    AddHandler m_thumbnail.Paint, Sub(s, e) m_popup.DrawThumbnail(e.Graphics, 120, 120)

    popup.ShowTabElement(AddTab("Popup"))
    AddTab("Properties").Controls.Add(New PropertyGrid With {.Dock = DockStyle.Fill, .SelectedObject = popup.GetPropertyClass()})
    popup.SetTabOptions(AddHostTab("Options"))
    popup.SetTabActions(AddHostTab("Actions"))
    popup.SetTabRollOver(AddHostTab("Roll-over"))
    Dim branch As CLMBranch = Nothing
    wrp.GetBranch(0, branch)
    Dim link As CLMHostTab = popup.GetTabLink(AddHostTab("Link"))
    link.Init(branch, "")
    link.Visible = True
    popup.SetTabPosition(AddHostTab("Position"))

    ' Added first, the Fill box sits at the front of the z-order and is docked last, so it takes
    ' the room the thumbnail and the tabs leave.
    Controls.Add(m_drawing)
    Controls.Add(m_thumbnail)
    Controls.Add(m_tabs)
  End Sub

  Private Function AddTab(ByVal title As String) As TabPage
    Dim page As New TabPage(title)
    m_tabs.TabPages.Add(page)
    Return page
  End Function

  Private Function AddHostTab(ByVal title As String) As CLMHostTab
    Dim tab As New CLMHostTab()
    AddTab(title).Controls.Add(tab)
    Return tab
  End Function

  ' A change made in any tab shows in the drawing.
  Private Sub m_redraw_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles m_redraw.Tick
    m_drawing.Invalidate()
    m_thumbnail.Invalidate()
  End Sub

End Class
