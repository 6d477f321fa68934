' Stand-in for the host editor's KernelManageObject assembly: the base class of a plug-in's
' objects, with an Overridable member for each one LMPopup overrides and the CSS helpers it calls.
Imports System.Drawing
Imports System.Windows.Forms
Imports LMHypKernelWrp10

Namespace KernelManageObject

  Public Class CLMManageObject
    Public m_Privateobjectwrp As Object
    Public SupportsApparition As Boolean

    ' One settings tab per plug-in, shared by all of its objects.
    Public Shared m_tabelems As New Dictionary(Of String, Control)

    Private ReadOnly Property Wrapper() As CLMObject
      Get
        Return CType(m_Privateobjectwrp, CLMObject)
      End Get
    End Property

    Public Overridable Sub Init(ByVal objet As Object)
      m_Privateobjectwrp = objet
    End Sub

    Public Overridable ReadOnly Property ObjectName() As String
      Get
        Return If(Wrapper Is Nothing, "", Wrapper.objectname)
      End Get
    End Property

    Public Overridable Function OnActivated() As Boolean
      Return False
    End Function

    Public Overridable Function Load(ByVal fio As KernFileIO.KernFileIO) As Boolean
      Return True
    End Function

    Public Overridable Function Save(ByVal fio As KernFileIO.KernFileIO) As Boolean
      Return True
    End Function

    Public Overridable Function SetPageMarkerTag() As String
      Return ObjectName & " {"
    End Function

    Public Overridable Sub Draw(ByVal graf As Graphics, ByVal xi As Integer, ByVal yi As Integer, ByVal wi As Integer, ByVal hi As Integer)
    End Sub

    Public Overridable Sub DrawThumbnail(ByVal graf As Graphics, ByVal wi As Integer, ByVal hi As Integer)
    End Sub

    ' Writes the object's CSS rule as it is given.
    Public Overridable Function ExportCSSObject(ByVal fio As KernFileIO.KernFileIO, ByVal strCSSObj As String, ByVal strCSSFrame As String, ByVal userid As String, ByVal zindex As Integer, ByVal visible As Boolean, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As Boolean
      fio.WriteString(strCSSObj)
      Return True
    End Function

    Public Overridable Function ExportHTMLLayoutObjectPre(ByVal fio As KernFileIO.KernFileIO, ByVal strFrameStart As String, ByVal strFrameEnd As String, ByVal alt As String, ByVal userid As String, ByRef tab As Integer) As Boolean
      Return True
    End Function

    Public Overridable Function ExportHTMLLayoutObjectNext(ByVal fio As KernFileIO.KernFileIO, ByVal strFrameEnd As String, ByRef tab As Integer) As Boolean
      Return True
    End Function

    Public Overridable Function ExportDHTMLOtherScriptNext(ByVal fio As KernFileIO.KernFileIO, ByVal zindex As Integer, ByVal fiojs As KernFileIO.KernFileIO) As Boolean
      Return True
    End Function

    Public Overridable Function ExportToDHTML(ByVal fio As KernFileIO.KernFileIO, ByVal userid As String, ByVal strBaseParam As String) As Boolean
      Return True
    End Function

    Public Overridable Function GetPresetName() As String
      Return ""
    End Function

    Public Overridable Function GetPropertyClass() As Object
      Return Nothing
    End Function

    Public Overridable Sub CopyFrom(ByVal obj As CLMManageObject)
    End Sub

    Public Overridable Sub GetDefaultWH(ByRef w As Integer, ByRef h As Integer)
    End Sub

    Public Overridable Sub ShowTabElement(ByVal tab As TabPage)
    End Sub

    Public Overridable Sub SetTabOptions(ByVal tab As Object)
    End Sub

    Public Overridable Sub SetTabActions(ByVal tab As Object)
    End Sub

    Public Overridable Sub SetTabRollOver(ByVal tab As Object)
    End Sub

    Public Overridable Function GetTabLink(ByVal tab As Object) As Object
      Return Nothing
    End Function

    Public Overridable Sub SetTabPosition(ByVal tab As Object)
    End Sub

    Public Sub GetPadding(ByRef left As Integer, ByRef top As Integer, ByRef right As Integer, ByRef bottom As Integer)
      left = Wrapper.padding_left
      top = Wrapper.padding_top
      right = Wrapper.padding_right
      bottom = Wrapper.padding_bottom
    End Sub

    Public Sub GetMargin(ByRef left As Integer, ByRef top As Integer, ByRef right As Integer, ByRef bottom As Integer)
      left = Wrapper.margin_left
      top = Wrapper.margin_top
      right = Wrapper.margin_right
      bottom = Wrapper.margin_bottom
    End Sub

    Public Function GetPaddingCSSString() As String
      Return "padding-left:" & Wrapper.padding_left & "px;padding-top:" & Wrapper.padding_top & "px;padding-right:" & Wrapper.padding_right & "px;padding-bottom:" & Wrapper.padding_bottom & "px;"
    End Function

    ' The value of exactly that property in a rule such as "#id{a:b;c:d;}", Nothing when absent.
    Public Function getCSSValFromStrCSSObj(ByVal strCSSObj As String, ByVal name As String) As String
      For Each declaration As String In RuleBody(strCSSObj).Split(";"c)
        Dim colon As Integer = declaration.IndexOf(":"c)
        If colon > 0 AndAlso declaration.Substring(0, colon).Trim() = name Then Return declaration.Substring(colon + 1).Trim()
      Next
      Return Nothing
    End Function

    ' Sets each given property of the rule, in place where it stands, and removes each one given
    ' Nothing. The plug-in always passes Nothing as the third argument.
    Public Function updateStrCSSObj(ByVal strCSSObj As String, ByVal values As Dictionary(Of String, String), ByVal other As Object) As String
      Dim body As New List(Of String)
      Dim done As New List(Of String)
      For Each declaration As String In RuleBody(strCSSObj).Split(";"c)
        Dim colon As Integer = declaration.IndexOf(":"c)
        If declaration.Trim() = "" Then Continue For
        Dim name As String = If(colon > 0, declaration.Substring(0, colon).Trim(), declaration.Trim())
        If Not values.ContainsKey(name) Then
          body.Add(declaration)
        ElseIf values(name) IsNot Nothing And Not done.Contains(name) Then
          body.Add(name & ":" & values(name))
          done.Add(name)
        End If
      Next
      For Each pair As KeyValuePair(Of String, String) In values
        If pair.Value IsNot Nothing And Not done.Contains(pair.Key) Then body.Add(pair.Key & ":" & pair.Value)
      Next
      Dim open As Integer = strCSSObj.IndexOf("{"c)
      Dim close As Integer = strCSSObj.IndexOf("}"c, open + 1)
      Return strCSSObj.Substring(0, open + 1) & String.Concat(body.Select(Function(d) d & ";")) & strCSSObj.Substring(close)
    End Function

    Private Shared Function RuleBody(ByVal strCSSObj As String) As String
      Dim open As Integer = strCSSObj.IndexOf("{"c)
      Dim close As Integer = strCSSObj.IndexOf("}"c, open + 1)
      Return strCSSObj.Substring(open + 1, close - open - 1)
    End Function
  End Class

End Namespace
