' Stand-in for the host editor's standard tabs (options, actions, roll-over, link, position):
' each shows the object it is given in a PropertyGrid and, for actions, the event names.
Imports System.Windows.Forms

Namespace KernTabs

  Public Class CLMHostTab
    Inherits UserControl

    Public ReadOnly Grid As New PropertyGrid With {.Dock = DockStyle.Fill}
    Public ReadOnly EventList As New ListBox With {.Dock = DockStyle.Bottom, .Visible = False}

    Public Sub New()
      Controls.Add(Grid)
      Controls.Add(EventList)
      Dock = DockStyle.Fill
      Visible = False
    End Sub

    Public Sub Init(ByVal obj As Object, ByVal title As String)
      Text = title
      Grid.SelectedObject = obj
    End Sub

    Public Sub Init(ByVal obj As Object, ByVal title As String, ByVal canAdd As Boolean, ByVal canRemove As Boolean, ByVal events As String(), ByVal descriptions As String())
      Init(obj, title)
      EventList.Items.Clear()
      For i As Integer = 0 To events.Length - 1
        EventList.Items.Add(events(i) & ": " & descriptions(i))
      Next
      EventList.Visible = True
    End Sub

    ' Which position settings the object offers; the stand-in shows them all in its grid.
    Public Sub InitTP(ByVal obj As Object, ByVal ParamArray options As Boolean())
      Init(obj, "")
    End Sub
  End Class

End Namespace
