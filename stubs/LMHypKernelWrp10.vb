' Stand-in for the host editor's LMHypKernelWrp10 assembly: the page kernel, the object wrapper
' and its branches, with only what the plug-in and the example host use.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Globalization

Namespace LMHypKernelWrp10

  Public Enum LMBoolValue
    LMBV_FALSE = 0
    LMBV_TRUE = 1
  End Enum

  ' Holds the page's objects by name.
  Public Class CLMKernel
    Private ReadOnly m_mobile As Boolean
    Private ReadOnly m_objects As New Dictionary(Of String, CLMObject)

    ' The version of the page being read; a new page has the current one.
    Public PageVersion As String = "10.0.0.0"

    Public Sub New(Optional ByVal mobile As Boolean = False)
      m_mobile = mobile
    End Sub

    Public Function isjQueryMobileVersion() As Boolean
      Return m_mobile
    End Function

    ' Makes an object of that plug-in under a fresh name, or the name given, and returns the name.
    Public Function AddObjectNoDlgDim0(ByVal pluginName As String, Optional ByVal name As String = Nothing) As String
      Dim n As Integer = 1
      Do While name Is Nothing OrElse m_objects.ContainsKey(name)
        name = pluginName & n
        n += 1
      Loop
      Dim obj As New CLMObject(Me, name, pluginName)
      If pluginName = "LMIFRAME" Then obj.manageobject = New LMIFrame.OBJIFrame
      m_objects.Add(name, obj)
      Return name
    End Function

    Public Sub GetObjectFromName(ByVal name As String, ByRef obj As CLMObject)
      m_objects.TryGetValue(name, obj)
    End Sub

    ' The stand-in has no layout to redo after a size change.
    Public Sub ReflectSizeChange(ByVal name As String)
    End Sub

    Public Function GetCurPageVersion() As Double
      Return VersionStringToDouble(PageVersion)
    End Function

    ' "9.0.0.6" style strings, each part weighted so that the numbers are ordered as versions.
    Public Function VersionStringToDouble(ByVal version As String) As Double
      Dim value As Double = 0
      For Each part As String In version.Split("."c)
        value = value * 1000 + Integer.Parse(part, CultureInfo.InvariantCulture)
      Next
      Return value
    End Function

    ' The stand-in palette reads HTML colours (#RRGGBB, #AARRGGBB); an empty or unknown name is
    ' fully transparent. Alpha is a fraction 0-1, the channels 0-255.
    Public Sub FindColorInPalette(ByVal name As String, ByRef alpha As Double, ByRef red As Integer, ByRef green As Integer, ByRef blue As Integer, ByRef rgba As Integer)
      Dim argb As Integer = 0
      Dim hex As String = If(name, "")
      If hex.Length = 7 Then hex = "#FF" & hex.Substring(1)
      If Not hex.StartsWith("#") OrElse hex.Length <> 9 OrElse Not Integer.TryParse(hex.Substring(1), NumberStyles.HexNumber, CultureInfo.InvariantCulture, argb) Then argb = 0
      Dim col As Color = Color.FromArgb(argb)
      alpha = col.A / 255
      red = col.R
      green = col.G
      blue = col.B
      rgba = argb
    End Sub
  End Class

  ' A link from an object: where it leads and the jQuery transition used.
  Public Class CLMBranch
    Public Property Link As String = ""
    Public Property jQEffect As String = ""

    Public Function IsBranchingSomewhere() As Boolean
      Return Link <> ""
    End Function

    Public Function GetLinkToForjQuery() As String
      Return Link
    End Function
  End Class

  ' The host's wrapper of one object on the page.
  Public Class CLMObject
    Private ReadOnly m_kernel As CLMKernel
    Private ReadOnly m_name, m_dllname As String
    Private m_actions As String() = {"Show();", "Hide();", "ToggleVisibleState();", "SetFocus();", "Refresh();"}
    Private m_actionsdesc As String() = {"Show the object", "Hide the object", "Show or hide the object", "Give the object the focus", "Refresh the object"}
    Private ReadOnly m_events As String() = {"OnClick", "OnMouseOver", "OnMouseOut"}
    Private ReadOnly m_eventsdesc As String() = {"Clicked", "Mouse enters", "Mouse leaves"}
    Private ReadOnly m_children As New List(Of String)
    Private ReadOnly m_branch As New CLMBranch

    ' The plug-in object behind this wrapper.
    <Browsable(False)> Public Property manageobject As Object

    Public Sub New(ByVal kernel As CLMKernel, ByVal name As String, ByVal dllname As String)
      m_kernel = kernel
      m_name = name
      m_dllname = dllname
    End Sub

    Public ReadOnly Property objectname() As String
      Get
        Return m_name
      End Get
    End Property

    Public ReadOnly Property dllname() As String
      Get
        Return m_dllname
      End Get
    End Property

    Public Property x As Integer
    Public Property y As Integer
    Public Property w As Integer
    Public Property h As Integer
    Public Property IsInitialyVisible As Boolean = True
    Public Property floating As Integer
    Public Property display As Integer
    Public Property autoheight As Boolean
    Public Property min_height As Integer
    Public Property IsCanBeParent As Boolean
    Public Property IsDockInParentAllowed As LMBoolValue
    Public Property HasAutoHeight As LMBoolValue
    Public Property IsChildsAlign As Integer
    Public Property IsFullWidth As LMBoolValue
    Public Property NeedContentAlignmentToolbar As LMBoolValue
    Public Property NeedPaddingToolbar As LMBoolValue
    Public Property DockInParent As Boolean
    Public Property margin_left As Integer
    Public Property margin_top As Integer
    Public Property margin_right As Integer
    Public Property margin_bottom As Integer
    Public Property padding_left As Integer
    Public Property padding_top As Integer
    Public Property padding_right As Integer
    Public Property padding_bottom As Integer

    Public Sub GetKernel(ByRef kernel As CLMKernel)
      kernel = m_kernel
    End Sub

    Public Sub GetActionsName(ByRef names As String())
      names = m_actions
    End Sub

    Public Sub GetActionsDescription(ByRef descriptions As String())
      descriptions = m_actionsdesc
    End Sub

    Public Sub SetActionsNameDescription(ByVal names As String(), ByVal descriptions As String())
      m_actions = names
      m_actionsdesc = descriptions
    End Sub

    Public Sub GetEventsName(ByRef names As String())
      names = m_events
    End Sub

    Public Sub GetEventsDescription(ByRef descriptions As String())
      descriptions = m_eventsdesc
    End Sub

    Public Sub AddChild(ByVal name As String)
      m_children.Add(name)
    End Sub

    Public Function ChildCount() As Integer
      Return m_children.Count
    End Function

    ' The stand-in object has branch 0 only.
    Public Sub GetBranch(ByVal index As Integer, ByRef branch As CLMBranch)
      branch = If(index = 0, m_branch, Nothing)
    End Sub
  End Class

End Namespace
