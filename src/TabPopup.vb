Imports System.Windows.Forms

' The popup's own settings tab: a control for each setting the user sets on a popup. One tab is
' kept per plug-in and pointed at each popup in turn; a change is written to the popup at once.
Public Class TabPopup
  Inherits UserControl

  ''' <summary>
  ''' Replaced by Reset. The closures built in Init read this field each time they run rather than
  ''' capturing a popup, so after Reset every row shows and edits the new popup.
  ''' </summary>
  Private m_popup As OBJPopup
  Private m_objectwrp As LMHypKernelWrp10.CLMObject

  Private ReadOnly m_ResMan As New Resources.ResourceManager("LMPopup.strings", GetType(TabPopup).Assembly)
  Private ReadOnly m_layout As New TableLayoutPanel With {.Dock = DockStyle.Top, .ColumnCount = 2, .AutoSize = True}

  ' Each control's way of showing the current popup's value, run by Init and Reset.
  Private ReadOnly m_showvalues As New List(Of Action)
  ''' <summary>
  ''' Set while ShowValues copies the popup into the controls, whose change events would otherwise
  ''' write those values back. For example, an opacity of 150 is shown as 100, and without this flag
  ''' 100 would be stored.
  ''' </summary>
  Private m_showing As Boolean

  Public Sub New(ByVal popup As OBJPopup, ByVal objectwrp As LMHypKernelWrp10.CLMObject)
    m_popup = popup
    m_objectwrp = objectwrp
    Dock = DockStyle.Fill
    AutoScroll = True
  End Sub

  ''' <summary>
  ''' Must run once after construction and before the tab is shown; the rows appear in call order,
  ''' and a second call would add every row again.
  ''' </summary>
  Public Sub Init()
    AddText("RES_LBL_TITLE", Function() m_popup.m_popuptitle, Sub(v) m_popup.m_popuptitle = v)
    AddText("RES_LBL_BACKCOLOR1", Function() m_popup.m_BackgroundColor1, Sub(v) m_popup.m_BackgroundColor1 = v)
    AddText("RES_LBL_BACKCOLOR2", Function() m_popup.m_BackgroundColor2, Sub(v) m_popup.m_BackgroundColor2 = v)

    Dim gradients As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ' Six names, RES_GRADIENT0 to RES_GRADIENT5, whose positions are the m_GradientStyle values.
    For i As Integer = 0 To 5
      gradients.Items.Add(m_ResMan.GetString("RES_GRADIENT" & i))
    Next
    AddList("RES_LBL_GRADIENT", gradients, Function() m_popup.m_GradientStyle, Sub(v) m_popup.m_GradientStyle = v)

    AddCheck("RES_LBL_MODAL", Function() m_popup.m_modal, Sub(v) m_popup.m_modal = v)
    ' Opacity tops out at 100; the other number boxes allow up to 10000.
    AddNumber("RES_LBL_MODALOPACITY", 100, Function() m_popup.m_modalopacity, Sub(v) m_popup.m_modalopacity = v)
    AddCheck("RES_LBL_CAPTION", Function() m_popup.m_caption, Sub(v) m_popup.m_caption = v)
    AddCheck("RES_LBL_MOVEABLE", Function() m_popup.m_moveable, Sub(v) m_popup.m_moveable = v)
    AddCheck("RES_LBL_SIZEABLE", Function() m_popup.m_sizeable, Sub(v) m_popup.m_sizeable = v)
    AddCheck("RES_LBL_CENTER", Function() m_popup.m_center, Sub(v) m_popup.m_center = v)
    AddCheck("RES_LBL_CLOSEONESCAPE", Function() m_popup.m_closeonescape, Sub(v) m_popup.m_closeonescape = v)
    AddCheck("RES_LBL_CLOSECLICKOUTSIDE", Function() m_popup.m_closeclickoutside, Sub(v) m_popup.m_closeclickoutside = v)

    AddNumber("RES_LBL_MINWIDTH", 10000, Function() m_popup.m_popopMinSize.Width, Sub(v) m_popup.m_popopMinSize.Width = v)
    AddNumber("RES_LBL_MINHEIGHT", 10000, Function() m_popup.m_popopMinSize.Height, Sub(v) m_popup.m_popopMinSize.Height = v)
    AddNumber("RES_LBL_MAXWIDTH", 10000, Function() m_popup.m_popopMaxSize.Width, Sub(v) m_popup.m_popopMaxSize.Width = v)
    AddNumber("RES_LBL_MAXHEIGHT", 10000, Function() m_popup.m_popopMaxSize.Height, Sub(v) m_popup.m_popopMaxSize.Height = v)

    AddEffect("RES_LBL_EFFECTOPEN", Function() m_popup.m_EffectOpen, Sub(v) m_popup.m_EffectOpen = v)
    AddNumber("RES_LBL_EFFECTOPENDURATION", 10000, Function() m_popup.m_EffectOpenDuration, Sub(v) m_popup.m_EffectOpenDuration = v)
    AddEffect("RES_LBL_EFFECTCLOSE", Function() m_popup.m_EffectClose, Sub(v) m_popup.m_EffectClose = v)
    AddNumber("RES_LBL_EFFECTCLOSEDURATION", 10000, Function() m_popup.m_EffectCloseDuration, Sub(v) m_popup.m_EffectCloseDuration = v)

    Controls.Add(m_layout)
    ShowValues()
  End Sub

  ''' <summary>
  ''' Points the rows already built at another popup and refreshes them; Init is not run again.
  ''' </summary>
  Public Sub Reset(ByVal popup As OBJPopup, ByVal objectwrp As LMHypKernelWrp10.CLMObject)
    m_popup = popup
    m_objectwrp = objectwrp
    ShowValues()
  End Sub

  Private Sub ShowValues()
    m_showing = True
    For Each showvalue As Action In m_showvalues
      showvalue()
    Next
    m_showing = False
  End Sub

  Private Sub AddRow(ByVal labelname As String, ByVal ctl As Control)
    m_layout.Controls.Add(New Label With {.Text = m_ResMan.GetString(labelname), .AutoSize = True, .Anchor = AnchorStyles.Left})
    m_layout.Controls.Add(ctl)
  End Sub

  Private Sub AddText(ByVal labelname As String, ByVal getvalue As Func(Of String), ByVal setvalue As Action(Of String))
    Dim box As New TextBox With {.Width = 200}
    m_showvalues.Add(Sub() box.Text = getvalue())
    ' Written on every keystroke, so the popup holds each intermediate text.
    AddHandler box.TextChanged, Sub() If Not m_showing Then setvalue(box.Text)
    AddRow(labelname, box)
  End Sub

  Private Sub AddCheck(ByVal labelname As String, ByVal getvalue As Func(Of Boolean), ByVal setvalue As Action(Of Boolean))
    Dim box As New CheckBox With {.AutoSize = True}
    m_showvalues.Add(Sub() box.Checked = getvalue())
    AddHandler box.CheckedChanged, Sub() If Not m_showing Then setvalue(box.Checked)
    AddRow(labelname, box)
  End Sub

  Private Sub AddNumber(ByVal labelname As String, ByVal maximum As Integer, ByVal getvalue As Func(Of Integer), ByVal setvalue As Action(Of Integer))
    Dim box As New NumericUpDown With {.Maximum = maximum}
    ' Assigning a Value outside Minimum (0 by default) and Maximum throws, so the value is clamped
    ' for display: a duration of 20000 shows as 10000, and the popup keeps 20000 until the box is
    ' changed.
    m_showvalues.Add(Sub() box.Value = Math.Min(Math.Max(getvalue(), 0), maximum))
    AddHandler box.ValueChanged, Sub() If Not m_showing Then setvalue(box.Value)
    AddRow(labelname, box)
  End Sub

  Private Sub AddList(ByVal labelname As String, ByVal box As ComboBox, ByVal getindex As Func(Of Integer), ByVal setindex As Action(Of Integer))
    box.Width = 200
    ' An out-of-range index shows no selection instead of throwing; a gradient style of 7 against
    ' six items gives -1.
    m_showvalues.Add(Sub() box.SelectedIndex = If(getindex() >= 0 AndAlso getindex() < box.Items.Count, getindex(), -1))
    ' -1, meaning no selection, is never written back, so a blank list never changes the popup.
    AddHandler box.SelectedIndexChanged, Sub() If Not m_showing And box.SelectedIndex >= 0 Then setindex(box.SelectedIndex)
    AddRow(labelname, box)
  End Sub

  ' The effects are listed by their localised names; the popup keeps the jQuery name.
  Private Sub AddEffect(ByVal labelname As String, ByVal getvalue As Func(Of String), ByVal setvalue As Action(Of String))
    Dim box As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    ' The items come from the popup that is current at Init; Reset does not refill them.
    m_popup.m_ListjQueryEffects.FillCombo(box)
    ' The index is used both as the combo position and as the position in m_ListEffects, so
    ' FillCombo must add the effects in that list's order. A stored name absent from the list
    ' makes FindIndex give -1, which AddList shows as no selection.
    AddList(labelname, box,
            Function() Array.FindIndex(m_popup.m_ListjQueryEffects.m_ListEffects, Function(effect) effect.m_effect = getvalue()),
            Sub(i) setvalue(m_popup.m_ListjQueryEffects.m_ListEffects(i).m_effect))
  End Sub

End Class
