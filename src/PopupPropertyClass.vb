Imports System.ComponentModel
Imports System.Drawing

' The popup's settings as the host's property grid shows them; each property reads and writes
' the popup's field.
Public Class PopupPropertyClass

  ''' <summary>
  ''' Every property reads and writes this popup's fields directly, so a grid edit reaches the popup
  ''' at once; TabPopup shows it at its next ShowValues.
  ''' </summary>
  Private ReadOnly m_popup As OBJPopup

  ''' <summary>
  ''' Bound to one popup for its whole life; nothing here follows a later change of popup.
  ''' </summary>
  Public Sub New(ByVal objectwrp As LMHypKernelWrp10.CLMObject, ByVal popup As OBJPopup)
    m_popup = popup
  End Sub

  Public Property Title() As String
    Get
      Return m_popup.m_popuptitle
    End Get
    Set(ByVal value As String)
      m_popup.m_popuptitle = value
    End Set
  End Property

  Public Property Modal() As Boolean
    Get
      Return m_popup.m_modal
    End Get
    Set(ByVal value As Boolean)
      m_popup.m_modal = value
    End Set
  End Property

  Public Property Caption() As Boolean
    Get
      Return m_popup.m_caption
    End Get
    Set(ByVal value As Boolean)
      m_popup.m_caption = value
    End Set
  End Property

  Public Property Moveable() As Boolean
    Get
      Return m_popup.m_moveable
    End Get
    Set(ByVal value As Boolean)
      m_popup.m_moveable = value
    End Set
  End Property

  Public Property Sizeable() As Boolean
    Get
      Return m_popup.m_sizeable
    End Get
    Set(ByVal value As Boolean)
      m_popup.m_sizeable = value
    End Set
  End Property

  ''' <summary>
  ''' Any integer passes straight through here; only TabPopup's box keeps its own edits within 0 to
  ''' 100.
  ''' </summary>
  Public Property ModalOpacity() As Integer
    Get
      Return m_popup.m_modalopacity
    End Get
    Set(ByVal value As Integer)
      m_popup.m_modalopacity = value
    End Set
  End Property

  Public Property Centered() As Boolean
    Get
      Return m_popup.m_center
    End Get
    Set(ByVal value As Boolean)
      m_popup.m_center = value
    End Set
  End Property

  ''' <summary>
  ''' Size is a structure, so after a Width or Height edit the grid hands back a whole new Size, and
  ''' the setter replaces both parts at once.
  ''' </summary>
  Public Property MinSize() As Size
    Get
      Return m_popup.m_popopMinSize
    End Get
    Set(ByVal value As Size)
      m_popup.m_popopMinSize = value
    End Set
  End Property

  Public Property MaxSize() As Size
    Get
      Return m_popup.m_popopMaxSize
    End Get
    Set(ByVal value As Size)
      m_popup.m_popopMaxSize = value
    End Set
  End Property

  ' Shown and chosen by its localised name; the popup keeps the jQuery name.
  <TypeConverter(GetType(EffectConverter))>
  Public Property EffectOpen() As String
    Get
      ' The stored jQuery name is turned into its localised name for display, and the setter turns
      ' the chosen localised name back; the field gets whatever GetPhysicalName returns for it.
      Return m_popup.m_ListjQueryEffects.GetLocalisedName(m_popup.m_EffectOpen)
    End Get
    Set(ByVal value As String)
      m_popup.m_EffectOpen = m_popup.m_ListjQueryEffects.GetPhysicalName(value)
    End Set
  End Property

  Public Property EffectOpenDuration() As Integer
    Get
      Return m_popup.m_EffectOpenDuration
    End Get
    Set(ByVal value As Integer)
      m_popup.m_EffectOpenDuration = value
    End Set
  End Property

  ' Shown and chosen by its localised name; the popup keeps the jQuery name.
  <TypeConverter(GetType(EffectConverter))>
  Public Property EffectClose() As String
    Get
      Return m_popup.m_ListjQueryEffects.GetLocalisedName(m_popup.m_EffectClose)
    End Get
    Set(ByVal value As String)
      m_popup.m_EffectClose = m_popup.m_ListjQueryEffects.GetPhysicalName(value)
    End Set
  End Property

  Public Property EffectCloseDuration() As Integer
    Get
      Return m_popup.m_EffectCloseDuration
    End Get
    Set(ByVal value As Integer)
      m_popup.m_EffectCloseDuration = value
    End Set
  End Property

  Public Property CloseOnEscape() As Boolean
    Get
      Return m_popup.m_closeonescape
    End Get
    Set(ByVal value As Boolean)
      m_popup.m_closeonescape = value
    End Set
  End Property

  Public Property CloseOnClickOutside() As Boolean
    Get
      Return m_popup.m_closeclickoutside
    End Get
    Set(ByVal value As Boolean)
      m_popup.m_closeclickoutside = value
    End Set
  End Property

  Public Property BackgroundColor1() As String
    Get
      Return m_popup.m_BackgroundColor1
    End Get
    Set(ByVal value As String)
      m_popup.m_BackgroundColor1 = value
    End Set
  End Property

  Public Property BackgroundColor2() As String
    Get
      Return m_popup.m_BackgroundColor2
    End Get
    Set(ByVal value As String)
      m_popup.m_BackgroundColor2 = value
    End Set
  End Property

  ''' <summary>
  ''' An index into the gradient names; TabPopup lists six, 0 to 5, and shows no selection for any
  ''' other value.
  ''' </summary>
  Public Property GradientStyle() As Integer
    Get
      Return m_popup.m_GradientStyle
    End Get
    Set(ByVal value As Integer)
      m_popup.m_GradientStyle = value
    End Set
  End Property

  ' Lists the effects' localised names in the grid.
  Private Class EffectConverter
    Inherits StringConverter

    ''' <summary>
    ''' True makes the grid offer a drop-down of the values below instead of a plain text box.
    ''' </summary>
    Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
      Return True
    End Function

    ''' <summary>
    ''' Exclusive, so the grid accepts only a listed name, and the effect setters receive nothing
    ''' outside the list.
    ''' </summary>
    Public Overrides Function GetStandardValuesExclusive(ByVal context As ITypeDescriptorContext) As Boolean
      Return True
    End Function

    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
      ' Builds a fresh jQueryEffectList on each call rather than reading the popup's
      ' m_ListjQueryEffects, so the names offered come from a new list while the setters map them
      ' through the popup's own list.
      Return New StandardValuesCollection(New OBJPopup.jQueryEffectList().GetLocalisedStrings())
    End Function
  End Class

End Class
