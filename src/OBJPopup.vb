' Implements a popup container object for a page-design kernel: it holds the dialog's settings,
' draws a design-time preview, reads and writes those settings in the page file, and exports HTML,
' CSS and a jQuery UI dialog script for it. Init stores the wrapper and the kernel that the other
' members read through m_objectwrp and m_kernel, so it has to run first; GetDefaultWH fetches the
' kernel on its own. Save and Load handle the same fields in the same order, and Load reads the
' title, second colour and gradient only for newer page versions. On export,
' ExportHTMLLayoutObjectPre and ExportHTMLLayoutObjectNext open and close the element's div, and
' ExportCSSObject styles it. ExportDHTMLOtherScriptNext generates the Open, Close and ToggleOpen
' functions that the Show, Hide and ToggleVisibleState actions kept by AddActions are bound to.
' Two nested classes list the selectable jQuery effects with their localised names.
Imports System.Collections.Generic
Imports System.ComponentModel

Imports System.Resources.ResourceManager
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Windows.Forms


Imports LMHypKernelWrp10
Imports LMWebCreatorKernelRes10

Imports KernFileIO
Imports KernelManageObject
Imports KernManage

''' <summary>
''' The popup settings live in public fields so the property class and the options tab can read and
''' write them directly. CopyFrom, Save and Load must be kept in step with them.
''' </summary>
Public Class OBJPopup
  Inherits CLMManageObject


  ''' <summary>
  ''' Taken from the wrapper in Init and in GetDefaultWH, and used for palette lookups, page-version
  ''' checks, object creation and the mobile-mode flag.
  ''' </summary>
  Private m_kernel As CLMKernel

  ''' <summary>
  ''' Created in Init with both the wrapper and this object, and returned by GetPropertyClass.
  ''' </summary>
  Public m_netcomclass As PopupPropertyClass

  ''' <summary>
  ''' Palette colour names, resolved to alpha and RGB by FindColorInPalette in Draw and
  ''' GetBackgroundColor. The second colour is only used when the gradient style is not 0.
  ''' </summary>
  Public m_BackgroundColor1, m_BackgroundColor2 As String
  ''' <summary>
  ''' 0 is a solid fill. 1 to 4 are linear gradients (left to right, top to bottom, top-left to
  ''' bottom-right, bottom-left to top-right), and 5 is radial in GetBrush only.
  ''' </summary>
  Public m_GradientStyle As Integer
  ''' <summary>
  ''' Height in pixels of the title band. Draw uses it for the caption fill, and OnActivated uses it
  ''' to push child content below the band.
  ''' </summary>
  Public m_CaptionHeight As Integer

  ''' <summary>
  ''' Sprite sheet loaded in Init. Draw cuts 16x16 icons out of it by source rectangle.
  ''' </summary>
  Public m_jqueryImg As Bitmap

  ''' <summary>
  ''' Content waiting to be added on the next OnActivated call, or "NULL" when there is none. A
  ''' value starting with "OBJ:" names an existing object; anything else becomes an iframe source.
  ''' </summary>
  Public m_src As String

  Public m_popuptitle As String

  Public m_modal As Boolean
  Public m_caption As Boolean
  Public m_moveable As Boolean
  Public m_sizeable As Boolean
  ''' <summary>
  ''' Percentage from 0 to 100. The export divides it by 100 to get the overlay's CSS opacity.
  ''' </summary>
  Public m_modalopacity As Integer

  Public m_center As Boolean

  ''' <summary>
  ''' A zero width or height means "not set": the export writes min/max sizes only when both
  ''' dimensions are positive and the popup is sizeable.
  ''' </summary>
  Public m_popopMaxSize As Size
  Public m_popopMinSize As Size

  ''' <summary>
  ''' An empty effect name means no animation. In the file it is stored as "NULL", and it is mapped
  ''' back to "" on load.
  ''' </summary>
  Public m_EffectOpen As String
  Public m_EffectOpenDuration As Integer
  Public m_EffectClose As String
  Public m_EffectCloseDuration As Integer

  Public m_closeonescape As Boolean
  Public m_closeclickoutside As Boolean

  ''' <summary>
  ''' The fixed list of jQuery effects, used to translate between stored effect names and localised
  ''' names shown in the UI.
  ''' </summary>
  Public m_ListjQueryEffects As jQueryEffectList

  ''' <summary>
  ''' Reads the "LMPopup.strings" resources embedded in this assembly. They supply the sprite image,
  ''' the short name and the effect labels.
  ''' </summary>
  Private m_ResMan As Resources.ResourceManager

  ''' <summary>
  ''' Only prepares resources and defaults here. The wrapper and kernel are not available until
  ''' Init.
  ''' </summary>
  Public Sub New()
    m_ResMan = New Resources.ResourceManager("LMPopup.strings", Me.GetType.Assembly)
    m_ListjQueryEffects = New jQueryEffectList
    ' No content to create until the host asks for it.
    m_src = "NULL"
    ' The caption band holds the 16px close icon at 13 and the 14-point title from 14 down.
    m_CaptionHeight = 40
  End Sub

  ''' <summary>
  ''' Cuts the wrapper's action list down to three entries in a fixed order. Show goes in slot 0,
  ''' Hide in slot 1 and ToggleVisibleState in slot 2, whatever order the wrapper returns them in.
  ''' </summary>
  Private Sub AddActions()
    Dim strTabAct(), strTabDesc() As String
    Dim strActions, strDescriptions As String()
    ' Names and descriptions are matched by index, so both lists must come back in the same order.
    m_objectwrp.GetActionsName(strActions)
    m_objectwrp.GetActionsDescription(strDescriptions)
    'on garde trois actions :
    ReDim strTabAct(2)
    ' If the wrapper has no entry for one of the three names, that slot stays Nothing.
    ReDim strTabDesc(2)
    Dim i As Integer
    For i = 0 To strActions.Count - 1

      If (strActions(i) = "Show();") Then
        strTabAct(0) = strActions(i)
        strTabDesc(0) = strDescriptions(i)
      End If

      If (strActions(i) = "Hide();") Then
        strTabAct(1) = strActions(i)
        strTabDesc(1) = strDescriptions(i)
      End If

      If (strActions(i) = "ToggleVisibleState();") Then
        strTabAct(2) = strActions(i)
        strTabDesc(2) = strDescriptions(i)
      End If

    Next

    ' Replaces the wrapper's actions with the three kept ones. Their names match the JavaScript
    ' methods bound in ExportDHTMLOtherScriptNext.
    m_objectwrp.SetActionsNameDescription(strTabAct, strTabDesc)
  End Sub

  ''' <summary>
  ''' Attaches this manager to its kernel-side wrapper and sets the container's layout defaults. The
  ''' mobile block overrides the desktop ones.
  ''' </summary>
  Public Overrides Sub Init(ByVal objet As Object)

    ' m_objectwrp casts this stored object on every read, so this assignment must come before any
    ' wrapper access below.
    m_Privateobjectwrp = objet
    m_objectwrp.GetKernel(m_kernel)


    m_netcomclass = New PopupPropertyClass(m_objectwrp, Me)
    ' GetObject returns Object, and the cast to Bitmap happens implicitly on assignment.
    m_jqueryImg = m_ResMan.GetObject("jqueryImg")

    ' A popup starts hidden. Only when the wrapper is later marked initially visible does the
    ' export emit an immediate Open call.
    m_objectwrp.IsInitialyVisible = False
    m_objectwrp.floating = 0
    m_objectwrp.display = 1
    m_objectwrp.autoheight = False
    ' Matches the 480px default height returned by GetDefaultWH in desktop mode. The mobile block
    ' lowers it to 100, which is again the mobile default height.
    m_objectwrp.min_height = 480
    m_objectwrp.IsCanBeParent = True
    m_objectwrp.IsDockInParentAllowed = LMHypKernelWrp10.LMBoolValue.LMBV_TRUE
    m_objectwrp.HasAutoHeight = LMHypKernelWrp10.LMBoolValue.LMBV_TRUE

    SupportsApparition = True

    ' In jQuery Mobile mode the popup flows in the page with auto height and centred children,
    ' instead of sitting at a fixed position.
    If m_kernel.isjQueryMobileVersion = True Then
      m_objectwrp.floating = 1
      m_objectwrp.min_height = 100
      m_objectwrp.autoheight = True
      m_objectwrp.IsChildsAlign = 2

      m_objectwrp.margin_top = 3
      m_objectwrp.margin_bottom = 3

      'Centered in the parent
      m_objectwrp.margin_left = 0
      m_objectwrp.margin_right = 0

      m_objectwrp.IsFullWidth = LMHypKernelWrp10.LMBoolValue.LMBV_TRUE
      m_objectwrp.NeedContentAlignmentToolbar = LMHypKernelWrp10.LMBoolValue.LMBV_TRUE
      m_objectwrp.NeedPaddingToolbar = LMHypKernelWrp10.LMBoolValue.LMBV_TRUE
    End If

    ' Called last, once the wrapper is set, because it reads and rewrites the wrapper's action
    ' list.
    AddActions()
  End Sub

  ''' <summary>
  ''' Typed view of the stored wrapper. It returns Nothing until Init or the host has supplied one.
  ''' </summary>
  Public ReadOnly Property m_objectwrp() As LMHypKernelWrp10.CLMObject
    Get
      m_objectwrp = CType(m_Privateobjectwrp, LMHypKernelWrp10.CLMObject)
    End Get
  End Property

  Public Overrides ReadOnly Property ObjectName() As String
    Get
      If m_objectwrp Is Nothing Then
        ObjectName = ""
      Else
        ObjectName = m_objectwrp.objectname
      End If
    End Get
  End Property

  ''' <summary>
  ''' Adds any pending content as a child and returns True. It returns False when nothing is
  ''' pending, or when the created iframe's manager cannot be found.
  ''' </summary>
  Public Overrides Function OnActivated() As Boolean


    ' m_src is reset to "NULL" in both branches before the child is added, so each pending source
    ' is consumed by exactly one activation.
    If Not m_src = "NULL" Then

      Dim strLMObj As String
      Dim objObj As LMHypKernelWrp10.CLMObject

      If m_src.IndexOf("OBJ:") >= 0 Then
        ' Drops the first four characters. For example, "OBJ:Text1" yields "Text1". The IndexOf
        ' test accepts the prefix anywhere, but the cut assumes it is at the start.
        strLMObj = m_src.Substring(4)
        m_src = "NULL"

        m_kernel.GetObjectFromName(strLMObj, objObj)

        ' Only the position of an adopted object is set. Its own width and height are kept.
        m_objectwrp.AddChild(strLMObj)
        objObj.x = 2
        If m_caption Then
          objObj.y = m_CaptionHeight + 2
        Else
          objObj.y = 2
        End If
        ' Tells the kernel the child's geometry changed after x and y (and w and h for the iframe)
        ' were written directly.
        m_kernel.ReflectSizeChange(strLMObj)


      Else
        Dim strSRC As String
        strSRC = m_src
        m_src = "NULL"

        ' Creates a new iframe object through the kernel and gets back its name, which is then
        ' used to reach both its manager and its wrapper.
        strLMObj = m_kernel.AddObjectNoDlgDim0("LMIFRAME")


        Dim objframemanage As New KernManage.CKernelManage
        Dim objframe As LMIFrame.OBJIFrame
        ' The returned manager is cast to OBJIFrame implicitly, so a manager of another type would
        ' throw here rather than return Nothing.
        objframe = objframemanage.GetManageObjectFromName(m_kernel, strLMObj)
        If objframe Is Nothing Then Return False

        ' The iframe's source is set on its manager object, not on the wrapper.
        objframe.m_src = strSRC

        m_kernel.GetObjectFromName(strLMObj, objObj)

        m_objectwrp.AddChild(strLMObj)
        objObj.x = 2
        ' The child is inset 2px on each side and placed below the caption when one is shown. For
        ' example, h=480 with a caption height of 30 gives y=32 and h=446; without a caption it
        ' gives y=2 and h=476.
        objObj.w = m_objectwrp.w - 4
        If m_caption Then
          objObj.y = m_CaptionHeight + 2
          objObj.h = m_objectwrp.h - m_CaptionHeight - 4
        Else
          objObj.y = 2
          objObj.h = m_objectwrp.h - 4
        End If

        m_kernel.ReflectSizeChange(strLMObj)
      End If


      Return True

    Else
      Return False
    End If

  End Function

  ''' <summary>
  ''' Reads the fields in the exact order Save writes them. Any parse or conversion failure drops
  ''' into the outer Catch and makes Load return False, leaving the fields read so far already
  ''' changed.
  ''' </summary>
  Public Overrides Function Load(ByVal fio As KernFileIO.KernFileIO) As Boolean
    Dim strTmp As String = ""

    Dim strtab As String()

    Try

      ' Save always writes "NULL" in this slot, so a reloaded popup has no pending content.
      fio.LoadStringW(m_src)

      fio.LoadStringW(strTmp)
      ' Split with no delimiter splits on spaces. Save writes the four flags as "1" or "0", for
      ' example "1 0 1 0", and the implicit String-to-Boolean conversion turns nonzero numbers
      ' into True.
      strtab = Split(strTmp)
      m_modal = strtab(0)
      m_caption = strtab(1)
      m_moveable = strtab(2)
      m_sizeable = strtab(3)

      fio.LoadStringW(strTmp)
      ' Implicit String-to-Integer conversion. Non-numeric text throws and fails the whole load.
      m_modalopacity = strTmp

      fio.LoadStringW(strTmp)
      m_center = strTmp

      fio.LoadStringW(strTmp)
      strtab = Split(strTmp)
      ' Four space-separated numbers: minimum width and height, then maximum width and height, as
      ' Save writes them.
      m_popopMinSize.Width = strtab(0)
      m_popopMinSize.Height = strtab(1)
      m_popopMaxSize.Width = strtab(2)
      m_popopMaxSize.Height = strtab(3)

      fio.LoadStringW(m_EffectOpen)
      If m_EffectOpen = "NULL" Then m_EffectOpen = ""

      fio.LoadStringW(strTmp)
      m_EffectOpenDuration = strTmp

      fio.LoadStringW(m_EffectClose)
      If m_EffectClose = "NULL" Then m_EffectClose = ""

      fio.LoadStringW(strTmp)
      m_EffectCloseDuration = strTmp

      fio.LoadStringW(strTmp)
      strtab = Split(strTmp)

      m_closeonescape = strtab(0)
      ' Files with only one value here keep the current click-outside setting.
      If strtab.Length > 1 Then
        m_closeclickoutside = strtab(1)
      End If

      fio.LoadStringW(m_BackgroundColor1)

      If m_kernel.GetCurPageVersion() >= m_kernel.VersionStringToDouble("9.0.0.6") Then
        Dim strTmpc As String
        fio.LoadStringW(strTmpc)
        If strTmpc = "NULL" Then
          m_popuptitle = ""
        Else
          ' A closing brace here means the record ended before a title. The read position is
          ' stepped back by 3 and the title keeps its current value.
          If strTmpc = "}" Then
            fio.Seek(-3)
          Else
            m_popuptitle = strTmpc
          End If
        End If
      End If
      If m_kernel.GetCurPageVersion() >= m_kernel.VersionStringToDouble("10.0.0.0") Then
        fio.LoadStringW(m_BackgroundColor2)
        fio.LoadStringW(strTmp)
        If strTmp <> "NULL" Then
          Try
            ' A value that is not an integer is ignored here, so it cannot fail the whole load.
            m_GradientStyle = CType(strTmp, Integer)
          Catch ex As Exception
          End Try
        End If
      End If

    Catch
      Return False
    End Try

    Return True
  End Function

  ''' <summary>
  ''' The marker for this object type in the page file. Load treats a lone "}" as the end of the
  ''' record.
  ''' </summary>
  Public Overrides Function SetPageMarkerTag() As String
    Return "Popup {"
  End Function

  ''' <summary>
  ''' Writes every field in the order Load reads them. It always writes the title, the second colour
  ''' and the gradient style, the three fields that Load only reads for newer page versions.
  ''' </summary>
  Public Overrides Function Save(ByVal fio As KernFileIO.KernFileIO) As Boolean
    Dim strAlias As String

    ' The pending source is never persisted. This slot is always "NULL".
    strAlias = "NULL"

    fio.WriteString(strAlias)

    ' CType(True, Integer) is -1 in VB, so negating it writes 1 for True and 0 for False. Load
    ' then reads these back as Booleans.
    fio.WriteString(-CType(m_modal, Integer) & " " & -CType(m_caption, Integer) & " " & -CType(m_moveable, Integer) & " " & -CType(m_sizeable, Integer))
    fio.WriteString(m_modalopacity)
    fio.WriteString(-CType(m_center, Integer))

    fio.WriteString(m_popopMinSize.Width & " " & m_popopMinSize.Height & " " & m_popopMaxSize.Width & " " & m_popopMaxSize.Height)

    ' Empty strings are saved as "NULL", and Load turns "NULL" back into "" for both effects and
    ' for the title.
    If m_EffectOpen = "" Then
      fio.WriteString("NULL")
    Else
      fio.WriteString(m_EffectOpen)
    End If
    fio.WriteString(m_EffectOpenDuration)
    If m_EffectClose = "" Then
      fio.WriteString("NULL")
    Else
      fio.WriteString(m_EffectClose)
    End If
    fio.WriteString(m_EffectCloseDuration)

    fio.WriteString(-CType(m_closeonescape, Integer) & " " & -CType(m_closeclickoutside, Integer))

    fio.WriteString(m_BackgroundColor1)
    If m_popuptitle = "" Then
      fio.WriteString("NULL")
    Else
      fio.WriteString(m_popuptitle)
    End If

    fio.WriteString(m_BackgroundColor2)
    fio.WriteString(m_GradientStyle)

    Return True
  End Function


  ''' <summary>
  ''' Fills and strokes a rounded rectangle. CornerRadius is used as the arc's bounding-box size, so
  ''' the visible corner radius is half of it. The caller's pen gets round caps as a side effect.
  ''' </summary>
  Public Sub DrawRoundedRectangle(ByVal gfx As Graphics, ByVal Bounds As Rectangle, ByVal CornerRadius As Integer, ByVal DrawPen As Pen, ByVal FillColor As Color)
    'ici mettre a jour les x,y,w,h 

    Dim strokeOffset As Integer = Convert.ToInt32(Math.Ceiling(DrawPen.Width))
    ' Pulls each edge in by the pen width rounded up, so the stroke stays inside Bounds. For
    ' example, a 1.5px pen shrinks a 100x50 rectangle at 0,0 to 96x46 at 2,2.
    Bounds = Rectangle.Inflate(Bounds, -strokeOffset, -strokeOffset)

    DrawPen.StartCap = LineCap.Round
    DrawPen.EndCap = LineCap.Round

    Dim gfxPath As New GraphicsPath()
    ' The four arcs go clockwise from the top-left corner at 180 degrees. CloseAllFigures then
    ' joins them with the straight edges.
    gfxPath.AddArc(Bounds.X, Bounds.Y, CornerRadius, CornerRadius, 180, 90)
    gfxPath.AddArc(Bounds.X + Bounds.Width - CornerRadius, Bounds.Y, CornerRadius, CornerRadius, 270, 90)
    gfxPath.AddArc(Bounds.X + Bounds.Width - CornerRadius, Bounds.Y + Bounds.Height - CornerRadius, CornerRadius, CornerRadius, 0, 90)
    gfxPath.AddArc(Bounds.X, Bounds.Y + Bounds.Height - CornerRadius, CornerRadius, CornerRadius, 90, 90)
    gfxPath.CloseAllFigures()

    Dim fillBrush As New SolidBrush(FillColor)
    gfx.FillPath(fillBrush, gfxPath)
    gfx.DrawPath(DrawPen, gfxPath)
    fillBrush.Dispose()
    gfxPath.Dispose()

  End Sub

  ''' <summary>
  ''' Paints the design-time preview in order: the background, the grey border, the optional caption
  ''' band with its close icon and title, and the optional resize grip.
  ''' </summary>
  Public Overrides Sub Draw(ByVal graf As System.Drawing.Graphics, ByVal xi As Integer, ByVal yi As Integer, ByVal wi As Integer, ByVal hi As Integer)
    'update pos x,y ,w,h

    Dim alpha As Double
    Dim red, green, blue, brgba, alpha1, alpha2 As Integer
    Dim col1, col2 As Color

    ' The palette gives alpha as a fraction. Assigning alpha * 255 to an Integer rounds it; for
    ' example, 0.5 gives 128.
    m_kernel.FindColorInPalette(m_BackgroundColor1, alpha, red, green, blue, brgba)
    alpha1 = alpha * 255

    ' The palette gives alpha as a fraction; Color.FromArgb takes it scaled to 0-255.
    col1 = Color.FromArgb(alpha1, red, green, blue)


    m_kernel.FindColorInPalette(m_BackgroundColor2, alpha, red, green, blue, brgba)
    alpha2 = alpha * 255
    col2 = Color.FromArgb(alpha2, red, green, blue)

    Dim backPen As Pen
    Dim backBrush As Brush

    ' When the colours that would be painted are fully transparent, four nested dashed outlines
    ' (two black, then two white) are drawn instead. This keeps the empty popup visible on any
    ' background.
    If (m_GradientStyle = 0 And alpha1 = 0) Or (Not m_GradientStyle = 0 And alpha1 = 0 And alpha2 = 0) Then
      backPen = New Pen(color.Black, 1)
      backPen.DashStyle = Drawing2D.DashStyle.Dash
      graf.DrawRectangle(backPen, xi, yi, wi - 1, hi - 1)

      backPen = New Pen(color.Black, 1)
      backPen.DashStyle = Drawing2D.DashStyle.Dash
      graf.DrawRectangle(backPen, xi + 1, yi + 1, wi - 3, hi - 3)

      backPen = New Pen(color.White, 1)
      backPen.DashStyle = Drawing2D.DashStyle.Dash
      graf.DrawRectangle(backPen, xi + 2, yi + 2, wi - 5, hi - 5)

      backPen = New Pen(color.White, 1)
      backPen.DashStyle = Drawing2D.DashStyle.Dash
      graf.DrawRectangle(backPen, xi + 3, yi + 3, wi - 7, hi - 7)
    Else
      ' The brush area is one pixel larger than the object, so the gradient end colour reaches the
      ' last row and column.
      backBrush = GetBrush(m_GradientStyle, col1, col2, xi, yi, wi + 1, hi + 1)
      graf.FillRectangle(backBrush, xi, yi, wi + 1, hi + 1)
    End If

    ' The border is drawn after the fill so that it stays on top of any gradient.
    graf.DrawRectangle(New Pen(System.Drawing.Color.FromArgb(255, 160, 160, 160)), xi, yi, wi - 1, hi - 1)


    If m_caption = True Then
      Dim p1 As New Point(xi, yi)
      ' The caption gradient runs 10px beyond the band's height, so the band shows only part of
      ' the change from light to darker grey.
      Dim p2 As New Point(xi, yi + m_CaptionHeight + 10)
      Dim br2 As New LinearGradientBrush(p1, p2, Color.FromArgb(255, 225, 225, 225), Color.FromArgb(205, 205, 205, 205))
      br2.GammaCorrection = True


      graf.FillRectangle(br2, xi + 1, yi + 1, wi - 2, m_CaptionHeight)

      graf.DrawRectangle(New Pen(System.Drawing.Color.FromArgb(255, 160, 160, 160)), xi, yi, wi - 1, m_CaptionHeight)

      ' Places the close icon 31px (5 + 10 + 16) in from the right edge. For example, with wi =
      ' 480 the icon is drawn at xi + 449.
      graf.DrawImage(m_jqueryImg, xi + wi - 5 - 10 - 16, yi + 13, New Rectangle(96, 128, 16, 16), GraphicsUnit.Pixel)

      Dim fnt As New Font("Arial", 14, FontStyle.Bold)

      Dim dx, dy As Integer

      dx = 20
      dy = 14

      TextRenderer.DrawText(graf, m_popuptitle, fnt, New Point(xi + dx, yi + dy), Color.Black)
    End If

    ' The resize grip is cut from another sprite cell and inset 2px from the bottom-right corner.
    If m_sizeable = True Then graf.DrawImage(m_jqueryImg, xi + wi - 2 - 16, yi + hi - 2 - 16, New Rectangle(80, 224, 16, 16), GraphicsUnit.Pixel)

  End Sub

  ''' <summary>
  ''' Renders the popup at its full wrapper size into a temporary bitmap, then scales that image
  ''' into the wi by hi thumbnail area.
  ''' </summary>
  Public Overrides Sub DrawThumbnail(ByVal graf As System.Drawing.Graphics, ByVal wi As Integer, ByVal hi As Integer)
    Dim bmp As Bitmap

    bmp = New Bitmap(m_objectwrp.w, m_objectwrp.h)
    Dim grafbmp As Graphics = Graphics.FromImage(bmp)
    Me.Draw(grafbmp, 0, 0, m_objectwrp.w, m_objectwrp.h)
    graf.DrawImage(bmp, 0, 0, wi, hi)
    grafbmp.Dispose()
    bmp.Dispose()
  End Sub

  ''' <summary>
  ''' Builds the CSS background declarations for export. It returns a solid background-color for
  ''' style 0, or prefixed linear gradients for styles 1 to 4, followed by an IE filter gradient in
  ''' every case.
  ''' </summary>
  Public Function GetBackgroundColor() As String
    Dim red1, green1, blue1, red2, green2, blue2, brgba1, brgba2 As Integer
    Dim gradientStyleBackground, BackgroundColorDiv1, BackgroundColorDiv2 As String
    Dim color1, color2 As Color
    Dim htmlColor1, htmlColor2 As String
    Dim ie9GradientStyle As String

    Dim alpha1, alpha2 As Double

    Dim filterGradientType As Integer

    m_kernel.FindColorInPalette(m_BackgroundColor1, alpha1, red1, green1, blue1, brgba1)

    m_kernel.FindColorInPalette(m_BackgroundColor2, alpha2, red2, green2, blue2, brgba2)

    ' The invariant culture and the N3 format give a dot decimal with three places. For example,
    ' red at full alpha becomes "rgba(255, 0, 0, 1.000)".
    BackgroundColorDiv1 = "rgba(" & red1 & ", " & green1 & ", " & blue1 & ", " & alpha1.ToString("N3", CultureInfo.InvariantCulture) & ")"
    BackgroundColorDiv2 = "rgba(" & red2 & ", " & green2 & ", " & blue2 & ", " & alpha2.ToString("N3", CultureInfo.InvariantCulture) & ")"

    ' An alpha of 0.5 gives Convert.ToInt32(127.5) = 128, because ties round to even.
    color1 = Color.FromArgb(System.Convert.ToInt32(alpha1 * 255), red1, green1, blue1)
    color2 = Color.FromArgb(System.Convert.ToInt32(alpha2 * 255), red2, green2, blue2)

    ' The IE filter takes colours as #AARRGGBB, alpha first. For example, opaque red is
    ' "#FFFF0000".
    htmlColor1 = String.Format("#{0:X2}{1:X2}{2:X2}{3:X2}", color1.A, color1.R, color1.G, color1.B)
    htmlColor2 = String.Format("#{0:X2}{1:X2}{2:X2}{3:X2}", color2.A, color2.R, color2.G, color2.B)

    filterGradientType = 1
    gradientStyleBackground = ""
    ' Style 5, which GetBrush draws as radial, matches no case here. It produces no gradient
    ' declarations, only the filter.
    Select Case m_GradientStyle

      ' Making both filter colours equal turns the filter into a flat fill for the solid style.
      Case 0
        gradientStyleBackground = ""
        BackgroundColorDiv2 = BackgroundColorDiv1
        htmlColor2 = htmlColor1


      Case 1
        gradientStyleBackground = "background-image: -ms-linear-gradient(left, " & BackgroundColorDiv1 & " 0%, " & BackgroundColorDiv2 & " 100%);" & _
                                  "background-image: -moz-linear-gradient(left, " & BackgroundColorDiv1 & " 0%, " & BackgroundColorDiv2 & " 100%);" & _
                                  "background-image: -o-linear-gradient(left, " & BackgroundColorDiv1 & " 0%, " & BackgroundColorDiv2 & " 100%);" & _
                                  "background-image: -webkit-gradient(linear, left top, right top, color-stop(0, " & BackgroundColorDiv1 & "), color-stop(1, " & BackgroundColorDiv2 & "));" & _
                                  "background-image: -webkit-linear-gradient(left, " & BackgroundColorDiv1 & " 0%, " & BackgroundColorDiv2 & " 100%);" & _
                                  "background-image: linear-gradient(to right, " & BackgroundColorDiv1 & " 0%, " & BackgroundColorDiv2 & " 100%);"

      Case 2
        ' In the filter, gradientType 0 is vertical. Every other style keeps 1, which is
        ' horizontal.
        filterGradientType = 0
        gradientStyleBackground = "background-image: -ms-linear-gradient(top, " & BackgroundColorDiv1 & " 0%, " & BackgroundColorDiv2 & " 100%);" & _
                                "background-image: -moz-linear-gradient(top, " & BackgroundColorDiv1 & " 0%, " & BackgroundColorDiv2 & " 100%);" & _
                                "background-image: -o-linear-gradient(top, " & BackgroundColorDiv1 & " 0%, " & BackgroundColorDiv2 & " 100%);" & _
                                "background-image: -webkit-gradient(linear, left top, left bottom, color-stop(0, " & BackgroundColorDiv1 & "), color-stop(1, " & BackgroundColorDiv2 & "));" & _
                                "background-image: -webkit-linear-gradient(top, " & BackgroundColorDiv1 & " 0%, " & BackgroundColorDiv2 & " 100%);" & _
                                "background-image: linear-gradient(to bottom, " & BackgroundColorDiv1 & " 0%, " & BackgroundColorDiv2 & " 100%);"

      Case 3
        gradientStyleBackground = "background-image: -ms-linear-gradient(top left, " & BackgroundColorDiv1 & " 0%, " & BackgroundColorDiv2 & " 100%);" & _
                                  "background-image: -moz-linear-gradient(top left, " & BackgroundColorDiv1 & " 0%, " & BackgroundColorDiv2 & " 100%);" & _
                                  "background-image: -o-linear-gradient(top left, " & BackgroundColorDiv1 & " 0%, " & BackgroundColorDiv2 & " 100%);" & _
                                  "background-image: -webkit-gradient(linear, left top, right bottom, color-stop(0, " & BackgroundColorDiv1 & "), color-stop(1, " & BackgroundColorDiv2 & "));" & _
                                  "background-image: -webkit-linear-gradient(top left, " & BackgroundColorDiv1 & " 0%, " & BackgroundColorDiv2 & " 100%);" & _
                                  "background-image: linear-gradient(to bottom right, " & BackgroundColorDiv1 & " 0%, " & BackgroundColorDiv2 & " 100%);"


      Case 4
        gradientStyleBackground = "background-image: -ms-linear-gradient(bottom left, " & BackgroundColorDiv1 & " 0%, " & BackgroundColorDiv2 & " 100%);" & _
                                  "background-image: -moz-linear-gradient(bottom left, " & BackgroundColorDiv1 & " 0%, " & BackgroundColorDiv2 & " 100%);" & _
                                  "background-image: -o-linear-gradient(bottom left, " & BackgroundColorDiv1 & " 0%, " & BackgroundColorDiv2 & " 100%);" & _
                                  "background-image: -webkit-gradient(linear, left bottom, right top, color-stop(0, " & BackgroundColorDiv1 & "), color-stop(1, " & BackgroundColorDiv2 & "));" & _
                                  "background-image: -webkit-linear-gradient(bottom left, " & BackgroundColorDiv1 & " 0%, " & BackgroundColorDiv2 & " 100%);" & _
                                  "background-image: linear-gradient(to top right, " & BackgroundColorDiv1 & " 0%, " & BackgroundColorDiv2 & " 100%);"

    End Select

    ie9GradientStyle = gradientStyleBackground & _
                              "filter:progid:DXImageTransform.Microsoft.gradient(startColorstr=" & htmlColor1 & ",endColorstr=" & htmlColor2 & ", gradientType=" & filterGradientType & ");"

    Dim unicolor As String
    unicolor = ""
    If m_GradientStyle = 0 Then
      unicolor = "background-color: " & BackgroundColorDiv1 & "; "
    End If

    ' The solid colour, if any, comes first, followed by a space and then the gradient and filter
    ' declarations.
    GetBackgroundColor = unicolor & " " & ie9GradientStyle

  End Function

  ''' <summary>
  ''' Adjusts the object's CSS rule for padding, background and mobile layout, and writes it through
  ''' the base class. When a non-empty frame CSS string is supplied, nothing is written and the
  ''' method still returns True.
  ''' </summary>
  Public Overrides Function ExportCSSObject(ByVal fio As KernFileIO.KernFileIO, ByVal strCSSObj As String, ByVal strCSSFrame As String, ByVal userid As String, ByVal zindex As Integer, ByVal visible As Boolean, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer) As Boolean
    Dim buffer, BackgroundColor As String
    Dim newH, newW, pdtop, pdbottom, pdleft, pdright, padding, paddingheight As Integer

    ' The wrapper size is what the incoming rule contains, which lets the text replacements below
    ' find "width:" and "height:" followed by those exact numbers.
    newW = m_objectwrp.w : newH = m_objectwrp.h
    pdleft = 0 : pdtop = 0 : pdright = 0 : pdbottom = 0
    GetPadding(pdleft, pdtop, pdright, pdbottom)

    padding = pdleft + pdright
    paddingheight = pdtop + pdbottom

    ' Subtracts horizontal padding from the declared width. For example, w = 480 with 10px left
    ' and right padding turns "width:480" into "width:460". Height is only adjusted when it is
    ' fixed.
    If padding > 0 Then
      strCSSObj = strCSSObj.Replace("width:" & newW, "width:" & (newW - padding))
    End If
    If paddingheight > 0 And Not m_objectwrp.autoheight Then
      strCSSObj = strCSSObj.Replace("height:" & newH, "height:" & (newH - paddingheight))
    End If

    BackgroundColor = Me.GetBackgroundColor

    ' Mobile pages with centred children also centre inline content inside the popup.
    If (m_kernel.isjQueryMobileVersion = True) And (m_objectwrp.IsChildsAlign = 2) Then
      strCSSObj = strCSSObj.Replace("}", "text-align: center;}")
    End If
    If strCSSFrame.Count <= 0 Then
      strCSSObj = strCSSObj.Replace("}", GetPaddingCSSString() & "}")

      Dim strCSSDiv As String = ""

      ' In mobile mode, a "#<userid>_container" rule is built for the anchor that ExportToDHTML
      ' wraps around the object. Float, size, minimum sizes and margins move onto that container.
      If m_kernel.isjQueryMobileVersion = True Then
        Dim valFloat As String = getCSSValFromStrCSSObj(strCSSObj, "float")
        Dim paddingTop, paddingBottom, paddingLeft, paddingRight As String
        Dim valMarginLeft, valMarginRight, valMarginTop, valMarginBottom As String
        Dim borderHeight As Double
        Dim minheightBordertotal As Double
        Dim valMinHeight, valMinWidth, valMargin, valPadding As String
        Dim valHeight, valWidth, valCSSWidth As String
        Dim newStrCSSDiv As Dictionary(Of String, String)

        valMinHeight = getCSSValFromStrCSSObj(strCSSObj, "min-height")
        valMinWidth = getCSSValFromStrCSSObj(strCSSObj, "min-width")

        valHeight = newH & "px"
        valWidth = newW & "px"

        valCSSWidth = getCSSValFromStrCSSObj(strCSSObj, "width")
        ' Full-width popups get percentage widths based on the width plus the margins. For
        ' example, w = 300 with 10px margins gives a total of 320 and 10*100/320 = 3.125, which
        ' rounds to 3. The container width is 94%, and with 5px padding on each side the inner
        ' width is 96%.
        If m_objectwrp.IsFullWidth Then
          Dim mleft, mright, mtop, mbottom As Integer
          mleft = 0 : mtop = 0 : mright = 0 : mbottom = 0
          GetMargin(mleft, mtop, mright, mbottom)

          Dim perWidthBType As Integer
          perWidthBType = newW + mleft + mright
          Dim perMLeft, perMRight As Integer
          perMLeft = mleft * 100 / perWidthBType
          perMRight = mright * 100 / perWidthBType

          Dim perPLeft, perPRight As Integer
          perPLeft = pdleft * 100 / perWidthBType
          perPRight = pdright * 100 / perWidthBType

          Dim percent_w As Integer
          percent_w = 100 - perMLeft - perMRight
          valWidth = percent_w & "%"
          valCSSWidth = (100 - perPLeft - perPRight) & "%"
        End If

        valMargin = getCSSValFromStrCSSObj(strCSSObj, "margin")
        valMarginLeft = getCSSValFromStrCSSObj(strCSSObj, "margin-left")
        valMarginRight = getCSSValFromStrCSSObj(strCSSObj, "margin-right")
        valMarginTop = getCSSValFromStrCSSObj(strCSSObj, "margin-top")
        valMarginBottom = getCSSValFromStrCSSObj(strCSSObj, "margin-bottom")

        valPadding = getCSSValFromStrCSSObj(strCSSObj, "padding")
        paddingLeft = getCSSValFromStrCSSObj(strCSSObj, "padding-left")
        paddingRight = getCSSValFromStrCSSObj(strCSSObj, "padding-right")
        paddingTop = getCSSValFromStrCSSObj(strCSSObj, "padding-top")
        paddingBottom = getCSSValFromStrCSSObj(strCSSObj, "padding-bottom")

        strCSSDiv = "#" & userid & "_container{" & "display: inline-block;"

        If valFloat <> Nothing Then strCSSDiv = strCSSDiv & " float: " & valFloat & ";"
        If m_objectwrp.autoheight Then
          strCSSDiv = strCSSDiv & " height: auto;"
        Else
          ' Fixed-height containers take the height minus vertical padding, clamped at 0. For
          ' example, 100px with 3px top and bottom padding gives 94px.
          borderHeight = Double.Parse(valHeight.Replace("px", "")) - Double.Parse(paddingTop.Replace("px", "")) - Double.Parse(paddingBottom.Replace("px", ""))
          If borderHeight < 0 Then borderHeight = 0
          If valHeight <> Nothing Then strCSSDiv = strCSSDiv & " height: " & borderHeight.ToString & "px;"
        End If
        If valWidth <> Nothing Then strCSSDiv = strCSSDiv & " width: " & valWidth & ";"

        If valMinHeight <> Nothing Then
          minheightBordertotal = Double.Parse(valMinHeight.Replace("px", "")) - Double.Parse(paddingTop.Replace("px", "")) - Double.Parse(paddingBottom.Replace("px", ""))
        Else
          minheightBordertotal = 0
        End If
        If minheightBordertotal < 0 Then minheightBordertotal = 0
        If valMinHeight <> Nothing Then strCSSDiv = strCSSDiv & " min-height: " & minheightBordertotal.ToString & "px;"
        ' The min-height written back into the object rule is reduced by the padding, and is "0px"
        ' when the rule had none.
        newStrCSSDiv = New Dictionary(Of String, String)
        newStrCSSDiv.Add("min-height", minheightBordertotal.ToString & "px")
        strCSSObj = updateStrCSSObj(strCSSObj, newStrCSSDiv, Nothing)

        If valMinWidth <> Nothing Then strCSSDiv = strCSSDiv & " min-width: " & valMinWidth & ";"
        If valMargin <> Nothing Then strCSSDiv = strCSSDiv & " margin: " & valMargin & ";"
        If valMarginLeft <> Nothing Then strCSSDiv = strCSSDiv & " margin-left: " & valMarginLeft & ";"
        If valMarginRight <> Nothing Then strCSSDiv = strCSSDiv & " margin-right: " & valMarginRight & ";"
        If valMarginTop <> Nothing Then strCSSDiv = strCSSDiv & " margin-top: " & valMarginTop & ";"
        If valMarginBottom <> Nothing Then strCSSDiv = strCSSDiv & " margin-bottom: " & valMarginBottom & ";"


        strCSSDiv = strCSSDiv & "overflow: hidden;"
        ' Float and margins are handed over with no value, because they now live on the container.
        ' The object keeps only its inner width.
        newStrCSSDiv = New Dictionary(Of String, String)
        newStrCSSDiv.Add("float", Nothing)
        newStrCSSDiv.Add("margin", Nothing)
        newStrCSSDiv.Add("margin-left", Nothing)
        newStrCSSDiv.Add("margin-right", Nothing)
        newStrCSSDiv.Add("margin-top", Nothing)
        newStrCSSDiv.Add("margin-bottom", Nothing)
        If valCSSWidth <> Nothing Then newStrCSSDiv.Add("width", valCSSWidth)
        strCSSObj = updateStrCSSObj(strCSSObj, newStrCSSDiv, Nothing)


        ' A docked popup gives its padding to the container, which then fills the parent's width.
        ' The container's height is fixed unless auto height is on.
        If m_objectwrp.DockInParent Then

          If valPadding <> Nothing Then strCSSDiv = strCSSDiv & " padding: " & valPadding & ";"
          If paddingLeft <> Nothing Then strCSSDiv = strCSSDiv & " padding-left: " & paddingLeft & ";"
          If paddingRight <> Nothing Then strCSSDiv = strCSSDiv & " padding-right: " & paddingRight & ";"
          If paddingTop <> Nothing Then strCSSDiv = strCSSDiv & " padding-top: " & paddingTop & ";"
          If paddingBottom <> Nothing Then strCSSDiv = strCSSDiv & " padding-bottom: " & paddingBottom & ";"

          strCSSDiv = strCSSDiv & " position: static; width: 100%;"
          If Not m_objectwrp.autoheight Then
            strCSSDiv = strCSSDiv & " height: " & newH & "px;"
          End If
        End If
        strCSSDiv = strCSSDiv & "}"

      End If

      ' Without children, the background goes straight into the object's rule. With children, it
      ' goes into the injected "Alpha" layer written by ExportHTMLLayoutObjectPre.
      If m_objectwrp.ChildCount = 0 Then
        strCSSObj = strCSSObj.Replace("}", BackgroundColor & "}")
        strCSSObj = strCSSObj & strCSSDiv
        MyBase.ExportCSSObject(fio, strCSSObj, strCSSFrame, userid, zindex, visible, x, y, w, h)
      Else
        ' call frame class to write css
        strCSSObj = strCSSObj & strCSSDiv

        MyBase.ExportCSSObject(fio, strCSSObj, strCSSFrame, userid, zindex, visible, x, y, w, h)

        ' The Alpha div is stretched over the whole popup to carry the background. The NoAlpha div
        ' stays in normal flow.
        fio.WriteString("#" & userid & "Alpha {position:absolute;left:0px;top:0px;width:100%;height:100%;" & BackgroundColor & "}")

        fio.WriteString("#" & userid & "NoAlpha {position:relative;}")

      End If

    End If
    Return True
  End Function

  ''' <summary>
  ''' Opens the popup's div. ExportHTMLLayoutObjectNext writes the matching closing tag, so the two
  ''' calls must stay paired.
  ''' </summary>
  Public Overrides Function ExportHTMLLayoutObjectPre(ByVal fio As KernFileIO.KernFileIO, ByVal strFrameStart As String, ByVal strFrameEnd As String _
                                                              , ByVal alt As String, ByVal userid As String, ByRef tab As Integer) As Boolean
    Dim classtype As String = "object-is-container"

    If m_kernel.isjQueryMobileVersion() = True Then
      classtype = classtype & " action-on-element-container"
    End If

    fio.WriteString("<div class='" & classtype & "' id='" & userid & "'>")

    ' The two empty layer divs are written only when there are children, matching the CSS that
    ' ExportCSSObject writes for the same case.
    If m_objectwrp.ChildCount = 0 Then
      'nothin
    Else
      'inject two div
      fio.WriteString("   <div id='" & userid & "Alpha'></div>")
      fio.WriteString("   <div id='" & userid & "NoAlpha'></div>")

    End If

    Return True
  End Function

  ''' <summary>
  ''' Closes the div opened by ExportHTMLLayoutObjectPre. The mobile branch adds nothing.
  ''' </summary>
  Public Overrides Function ExportHTMLLayoutObjectNext(ByVal fio As KernFileIO.KernFileIO, ByVal strFrameEnd As String, ByRef tab As Integer) As Boolean
    If m_kernel.isjQueryMobileVersion() = True Then
    End If

    fio.WriteString("</div>")

    Return True
  End Function

  ''' <summary>
  ''' Writes the script that binds the object's methods to generated Open, Close and ToggleOpen
  ''' functions. Open builds a jQuery UI dialog from the current settings each time it is called.
  ''' </summary>
  Public Overrides Function ExportDHTMLOtherScriptNext(ByVal fio As KernFileIO.KernFileIO, ByVal zindex As Integer, ByVal fiojs As KernFileIO.KernFileIO) As Boolean
    Dim strDialogCall As String
    ' The object's name is used both as a script variable and as the element id, so it has to be
    ' usable as both.
    fiojs.WriteString("var " & ObjectName & "=FindTagFromId(""" & ObjectName & """);")

    fiojs.WriteString(ObjectName & ".Show=Open" & ObjectName & ";")
    fiojs.WriteString(ObjectName & ".Hide=Close" & ObjectName & ";")
    fiojs.WriteString(ObjectName & ".ToggleVisibleState=ToggleOpen" & ObjectName & ";")

    ' RollIn and RollOut reuse the Open and Close functions.
    fiojs.WriteString(ObjectName & ".RollIn=Open" & ObjectName & ";")
    fiojs.WriteString(ObjectName & ".RollOut=Close" & ObjectName & ";")


    fiojs.WriteString("function Open" & ObjectName & "() {")
    fiojs.WriteString("   var obj=document.getElementById('" & ObjectName & "');")

    ' Booleans become "true" or "false" through ToString.ToLower. A typical start is:
    ' dialog({width:'auto', height:'auto', modal:true, draggable:false, resizable:true, ...
    strDialogCall = "   $(""#" & ObjectName & """).dialog({"
    strDialogCall = strDialogCall & "width:'auto', height:'auto', "


    strDialogCall = strDialogCall & "modal:" & m_modal.ToString.ToLower & ", "
    strDialogCall = strDialogCall & "draggable:" & m_moveable.ToString.ToLower & ", "
    strDialogCall = strDialogCall & "resizable:" & m_sizeable.ToString.ToLower & ", "

    ' Either lets the dialog centre itself or places it at the wrapper's design coordinates.
    If m_center Then
      strDialogCall = strDialogCall & "position:'center', "
    Else
      strDialogCall = strDialogCall & "position:[" & m_objectwrp.x & "," & m_objectwrp.y & "], "
    End If

    strDialogCall = strDialogCall & "closeOnEscape:" & m_closeonescape.ToString.ToLower & ", "

    ' Size limits are only emitted for a resizable popup, and only when both dimensions are
    ' positive. A 0 in either one means "no limit".
    If m_sizeable And m_popopMinSize.Width > 0 And m_popopMinSize.Height > 0 Then
      strDialogCall = strDialogCall & "minWidth:" & m_popopMinSize.Width & ", "
      strDialogCall = strDialogCall & "minHeight:" & m_popopMinSize.Height & ", "
    End If

    If m_sizeable And m_popopMaxSize.Width > 0 And m_popopMaxSize.Height > 0 Then
      strDialogCall = strDialogCall & "maxWidth:" & m_popopMaxSize.Width & ", "
      strDialogCall = strDialogCall & "maxHeight:" & m_popopMaxSize.Height & ", "
    End If

    If m_EffectOpen <> "" Then
      strDialogCall = strDialogCall & "show: {effect: """ & m_EffectOpen & """, duration: " & m_EffectOpenDuration & "}, "
    End If

    If m_EffectClose <> "" Then
      strDialogCall = strDialogCall & "hide: {effect: """ & m_EffectClose & """, duration: " & m_EffectCloseDuration & "}, "
    End If

    strDialogCall = strDialogCall & "closeText:'', "
    strDialogCall = strDialogCall & "title:'" & VBHelpers.Quotify(m_popuptitle) & "'"

    ' When clicking outside closes the popup, the overlay click is bound in the dialog's open
    ' callback. After the overlay styling below, it is also rebound with unbind first, so only one
    ' handler stays.
    If m_closeclickoutside Then
      strDialogCall = strDialogCall & ", open: function() { " & _
                                "$("".ui-widget-overlay"").bind('click',function(){ " & _
                                "Close" & ObjectName & "(); }); }"
    End If

    strDialogCall = strDialogCall & "});"
    fiojs.WriteString(strDialogCall)

    ' Without a caption, the dialog's title bar, which is the parent of the title element, is
    ' hidden.
    If m_caption = False Then
      fiojs.WriteString("$(""#ui-dialog-title-" & ObjectName & """).parent().hide();")
    End If

    ' Forces the content element and its dialog wrapper to the design size with no padding. The
    ' wrapper's background is cleared so the popup's own CSS background shows.
    fiojs.WriteString("   $(""#" & ObjectName & """).css({'position':'relative','left':'0px','top':'0px','width':'" & m_objectwrp.w & "px','height':'" & m_objectwrp.h & "px'" & ",'padding-left':'0px','padding-top':'0px','padding-right':'0px','padding-bottom':'0px'});")
    fiojs.WriteString("   $(""#" & ObjectName & """).parent().css({'width':'" & m_objectwrp.w & "px','height':'" & m_objectwrp.h & "px','left':'0px','top':'0px','padding-left':'0px','padding-top':'0px','padding-right':'0px','padding-bottom':'0px', 'background':'none'});")

    fiojs.WriteString("   $(""#" & ObjectName & """).parent().children().eq(0).css({'z-index':'100'});")

    ' Centres the dialog wrapper in the window after it is sized.
    fiojs.WriteString("   $(""#" & ObjectName & """).parent().LMCentreInWindow();")
    ' Converts the opacity percentage to a fraction. For example, 60 becomes 0.6; if CStr produced
    ' a comma decimal, it is replaced with a dot. The overlay is then painted black at that
    ' opacity.
    fiojs.WriteString("   $("".ui-widget-overlay"").css({'opacity':'" & CStr(m_modalopacity / 100).Replace(",", ".") & "','background':'none','background-Color':'#000000'})")
    If m_closeclickoutside Then
      fiojs.WriteString("   $('.ui-widget-overlay').unbind('click').click(function() { $(""#" & ObjectName & """).dialog('close'); });")
    End If

    fiojs.WriteString("}")

    ' The "isOpen" dialog method decides whether ToggleOpen calls Close or Open.
    fiojs.WriteString("function Close" & ObjectName & "() {$(""#" & ObjectName & """).dialog(""close"");}")

    fiojs.WriteString("function ToggleOpen" & ObjectName & "() { var isOpen = $(""#" & ObjectName & """).dialog(""isOpen""); if(isOpen == true) Close" & ObjectName & "(); else Open" & ObjectName & "(); }")
    ' A popup marked initially visible is opened as soon as this script runs.
    If m_objectwrp.IsInitialyVisible Then
      fiojs.WriteString("Open" & ObjectName & "();")
    End If
    fiojs.WriteString("")

    Return True
  End Function

  ''' <summary>
  ''' In mobile mode, writes the base parameters and a script that wraps the element in an anchor
  ''' container, linked to branch 0 when that branch points somewhere. Otherwise it registers the
  ''' element through LMDiv.
  ''' </summary>
  Public Overrides Function ExportToDHTML(ByVal fio As KernFileIO.KernFileIO, ByVal userid As String, ByVal strBaseParam As String) As Boolean
    Dim strTmp As String = ""

    If m_kernel.isjQueryMobileVersion() = True Then
      strTmp = strTmp & "<a id=""" & userid & "_container"" class=""element-container"""

      Dim branch As CLMBranch = Nothing
      m_objectwrp.GetBranch(0, branch)
      ' The anchor's href and transition come from the first branch. Without one, the anchor has
      ' no link.
      If (branch.IsBranchingSomewhere = True) Then
        Dim hrefLink As String
        hrefLink = branch.GetLinkToForjQuery
        strTmp = strTmp & " href=""" & hrefLink & """ data-transition=""" & branch.jQEffect & """"
      End If
      strTmp = strTmp & "></a>"
    End If

    Dim strWrapObject As String = ""
    strWrapObject = "$(""#" & userid & """).wrap($('" & strTmp & "'));"

    ' A docked, auto-height popup copies its height onto the container at run time, because the
    ' container cannot size itself from the CSS alone.
    If m_objectwrp.DockInParent AndAlso m_objectwrp.autoheight Then
      strWrapObject = strWrapObject & " $(""#" & userid & "_container"").height($(""#" & userid & """).height());"
    End If

    If m_kernel.isjQueryMobileVersion() = True Then
      fio.WriteString(strBaseParam)
      fio.WriteString(strWrapObject)
    Else
      ' The wrap script is only written in the mobile branch. Desktop pages push the object into
      ' the LMObjects list instead.
      fio.WriteString("LMObjects[objindex++] = LMDiv(" & strBaseParam & ");")
    End If

    Return True
  End Function

  Public Overrides Function GetPresetName() As String
    Return m_ResMan.GetString("RES_ABRVNAME")
  End Function

  Public Overrides Function GetPropertyClass() As Object
    Return m_netcomclass
  End Function

  ''' <summary>
  ''' Copies the popup settings from another popup. The pending source, caption height, image and
  ''' wrapper are not copied. The implicit cast below throws if obj is not an OBJPopup.
  ''' </summary>
  Public Overrides Sub CopyFrom(ByVal obj As KernelManageObject.CLMManageObject)
    Dim objsrc As OBJPopup

    objsrc = obj

    m_modal = objsrc.m_modal
    m_caption = objsrc.m_caption
    m_moveable = objsrc.m_moveable
    m_sizeable = objsrc.m_sizeable
    m_modalopacity = objsrc.m_modalopacity
    m_center = objsrc.m_center
    m_popopMaxSize = objsrc.m_popopMaxSize
    m_popopMinSize = objsrc.m_popopMinSize
    m_EffectOpen = objsrc.m_EffectOpen
    m_EffectOpenDuration = objsrc.m_EffectOpenDuration
    m_EffectClose = objsrc.m_EffectClose
    m_EffectCloseDuration = objsrc.m_EffectCloseDuration
    m_BackgroundColor1 = objsrc.m_BackgroundColor1
    m_BackgroundColor2 = objsrc.m_BackgroundColor2
    m_GradientStyle = objsrc.m_GradientStyle

    m_closeonescape = objsrc.m_closeonescape
    m_closeclickoutside = objsrc.m_closeclickoutside

    m_popuptitle = objsrc.m_popuptitle
  End Sub

  ''' <summary>
  ''' 480x480 on desktop and 320x100 in mobile mode. These match the min_height values that Init
  ''' sets for each mode.
  ''' </summary>
  Public Overrides Sub GetDefaultWH(ByRef w As Integer, ByRef h As Integer)
    ' The host asks for the size before Init, with the wrapper already handed over.
    m_objectwrp.GetKernel(m_kernel)
    If m_kernel.isjQueryMobileVersion = False Then
      w = 480
      h = 480
    Else
      w = 320
      h = 100
    End If
  End Sub

  ''' <summary>
  ''' Keeps one TabPopup per wrapper dll name in m_tabelems. The first request creates and
  ''' initialises it; later requests reset the cached tab for this object before it is shown.
  ''' </summary>
  Public Overrides Sub ShowTabElement(ByVal tab As System.Windows.Forms.TabPage)
    Dim tabel As TabPopup

    If m_tabelems.ContainsKey(m_objectwrp.dllname) = False Then

      tabel = New TabPopup(Me, m_objectwrp)

      tabel.BackColor = Color.FromKnownColor(KnownColor.Control)
      tabel.ForeColor = Color.FromKnownColor(KnownColor.WindowText)
      tabel.Init()
      m_tabelems.Add(m_objectwrp.dllname, tabel)
    Else
      tabel = m_tabelems.Item(m_objectwrp.dllname)
      tabel.Reset(Me, m_objectwrp)
    End If

    tab.Controls.Add(tabel)


  End Sub

  ''' <summary>
  ''' The tab arguments are Object, so these Init and Visible calls are resolved late, at run time.
  ''' </summary>
  Public Overrides Sub SetTabOptions(ByVal tab As Object)
    tab.Init(m_objectwrp, m_ResMan.GetString("RES_ABRVNAME"))
    tab.Visible = True
  End Sub

  ''' <summary>
  ''' Passes the wrapper's events list, not the three actions kept by AddActions.
  ''' </summary>
  Public Overrides Sub SetTabActions(ByVal tab As Object)
    Dim actions, descriptions As String()


    'get all actions
    m_objectwrp.GetEventsName(actions)
    m_objectwrp.GetEventsDescription(descriptions)

    tab.Init(m_objectwrp, "", True, True, actions, descriptions)
    tab.Visible = True
  End Sub


  Public Overrides Sub SetTabRollOver(ByVal tab As Object)
    tab.Init(m_objectwrp, "")
    tab.Visible = True
  End Sub

  Public Overrides Function GetTabLink(ByVal tab As Object) As Object
    GetTabLink = tab
  End Function

  Public Overrides Sub SetTabPosition(ByVal tab As Object)
    tab.InitTP(m_objectwrp, True, True, True, True, True, True, True, True, True)
    tab.Visible = True
  End Sub

  ''' <summary>
  ''' Returns a brush for the given style over the frame rectangle. Styles 1 to 4 are
  ''' gamma-corrected linear gradients from col1 to col2. Any style other than 0 to 5 leaves the
  ''' result Nothing.
  ''' </summary>
  Private Function GetBrush(ByVal GradientStyle As Integer, ByVal col1 As Color, ByVal col2 As Color, ByVal frx As Integer, ByVal fry As Integer, ByVal frw As Integer, ByVal frh As Integer) As Brush
    Dim bb As Brush = Nothing
    Dim pgBrush As Drawing2D.PathGradientBrush
    Dim gBrush As Drawing2D.LinearGradientBrush
    Dim gPath As Drawing2D.GraphicsPath

    Select Case GradientStyle
      Case 0
        bb = New SolidBrush(col1)
      Case 1
        gBrush = New Drawing2D.LinearGradientBrush(New Point(frx, fry), New Point(frx + frw, fry), col1, col2)
        gBrush.GammaCorrection = True
        bb = gBrush
      Case 2
        gBrush = New Drawing2D.LinearGradientBrush(New Point(frx, fry), New Point(frx, fry + frh), col1, col2)
        gBrush.GammaCorrection = True
        bb = gBrush
      Case 3
        gBrush = New Drawing2D.LinearGradientBrush(New Point(frx, fry), New Point(frx + frw, fry + frh), col1, col2)
        gBrush.GammaCorrection = True
        bb = gBrush
      Case 4
        ' Style 4 starts at the bottom-left corner and ends at the top-right corner.
        gBrush = New Drawing2D.LinearGradientBrush(New Point(frx, fry + frh), New Point(frx + frw, fry), col1, col2)
        gBrush.GammaCorrection = True
        bb = gBrush
      Case 5
        gPath = New Drawing2D.GraphicsPath
        Dim fri As Double
        ' The radius is half the rectangle's diagonal, so the circle covers the rectangle's
        ' corners once it is centred.
        fri = Math.Sqrt(frw * frw / 4 + frh * frh / 4)
        gPath.AddEllipse(New Rectangle(frx, fry, Int(2 * fri), Int(2 * fri)))
        pgBrush = New Drawing2D.PathGradientBrush(gPath)
        pgBrush.CenterColor = col1
        pgBrush.SurroundColors = New Color() {col2}
        Dim cp As PointF = pgBrush.CenterPoint
        cp.X = frx + fri
        cp.Y = fry + fri
        pgBrush.CenterPoint = cp
        ' The offset (w/2 - r, h/2 - r) moves the circle's centre onto the rectangle's centre. For
        ' example, 300x400 gives r = 250, a 500x500 circle and a shift of (-100, -50), which puts
        ' the centre at (150, 200).
        cp.X = Int(frw / 2 - fri)
        cp.Y = Int(frh / 2 - fri)
        pgBrush.TranslateTransform(cp.X, cp.Y)
        bb = pgBrush
    End Select

    GetBrush = bb
  End Function

  ''' <summary>
  ''' The fixed set of jQuery effects, mapped to resource-localised names in both directions.
  ''' </summary>
  Public Class jQueryEffectList

    Public m_ListEffects As jQueryEffect() = Nothing

    Private m_ResMan As Resources.ResourceManager

    Public Sub New()
      m_ResMan = New Resources.ResourceManager("LMPopup.strings", Me.GetType.Assembly)

      ReDim m_ListEffects(11)

      ' Entry 0 with an empty name means "no effect". It matches the empty m_EffectOpen and
      ' m_EffectClose values used by the export.
      m_ListEffects(0) = New jQueryEffect(m_ResMan, "")
      m_ListEffects(1) = New jQueryEffect(m_ResMan, "fade")
      m_ListEffects(2) = New jQueryEffect(m_ResMan, "blind")
      m_ListEffects(3) = New jQueryEffect(m_ResMan, "clip")
      m_ListEffects(4) = New jQueryEffect(m_ResMan, "drop")
      m_ListEffects(5) = New jQueryEffect(m_ResMan, "explode")
      m_ListEffects(6) = New jQueryEffect(m_ResMan, "fold")
      m_ListEffects(7) = New jQueryEffect(m_ResMan, "puff")
      m_ListEffects(8) = New jQueryEffect(m_ResMan, "slide")
      m_ListEffects(9) = New jQueryEffect(m_ResMan, "scale")
      m_ListEffects(10) = New jQueryEffect(m_ResMan, "size")
      m_ListEffects(11) = New jQueryEffect(m_ResMan, "pulsate")
    End Sub

    ''' <summary>
    ''' Adds the effect objects themselves. The combo box displays each one through ToString, which
    ''' gives the localised name.
    ''' </summary>
    Public Sub FillCombo(ByVal cbo As ComboBox)
      For i As Integer = 0 To m_ListEffects.Count - 1
        cbo.Items.Add(m_ListEffects(i))
      Next
    End Sub

    Public Function GetLocalisedStrings() As String()
      Dim tmp(m_ListEffects.Count - 1) As String

      For i As Integer = 0 To m_ListEffects.Count - 1
        tmp(i) = m_ListEffects(i).m_effectlocalised
      Next

      Return tmp
    End Function

    ''' <summary>
    ''' Returns the first entry's localised name for a stored effect name, or "" when no entry
    ''' matches.
    ''' </summary>
    Public Function GetLocalisedName(ByVal effect As String) As String

      For i As Integer = 0 To m_ListEffects.Count - 1
        If m_ListEffects(i).m_effect = effect Then
          Return m_ListEffects(i).m_effectlocalised
        End If
      Next
      Return ""
    End Function

    ''' <summary>
    ''' The reverse of GetLocalisedName. It returns "" for an unknown label, and also for the "no
    ''' effect" entry.
    ''' </summary>
    Public Function GetPhysicalName(ByVal effectlocalised As String) As String

      For i As Integer = 0 To m_ListEffects.Count - 1
        If m_ListEffects(i).m_effectlocalised = effectlocalised Then
          Return m_ListEffects(i).m_effect
        End If
      Next
      Return ""
    End Function

  End Class

  ''' <summary>
  ''' One effect: the name written into the dialog script, and the label shown in the UI.
  ''' </summary>
  Public Class jQueryEffect

    Public m_effect As String
    Public m_effectlocalised As String

    Public Sub New(ByVal ResMan As Resources.ResourceManager, ByVal effect As String)
      m_effect = effect
      m_effectlocalised = ResMan.GetString("RES_" & effect)

      ' In VB, comparing a String to Nothing with = is also true for an empty string. A missing or
      ' empty resource therefore falls back to a label such as "fade:Loc", or ":Loc" for the empty
      ' effect.
      If m_effectlocalised = Nothing Then
        m_effectlocalised = m_effect & ":Loc"
      End If



    End Sub


    ''' <summary>
    ''' Lets list controls show the localised label directly.
    ''' </summary>
    Public Overrides Function ToString() As String
      Return m_effectlocalised
    End Function

  End Class

End Class
