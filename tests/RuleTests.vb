Imports System.Drawing
Imports LMHypKernelWrp10
Imports Xunit

' The rules, branches and error paths that the jobs rest on.
Public Class RuleTests

  ' The block of a page before 9.0.0.6, up to the first background colour.
  Private Const OldBlock As String = "NULL" & vbCrLf & "1 1 0 0" & vbCrLf & "30" & vbCrLf & "1" & vbCrLf & "0 0 0 0" & vbCrLf & "NULL" & vbCrLf & "0" & vbCrLf &
                                     "drop" & vbCrLf & "200" & vbCrLf & "1" & vbCrLf & "#FF0000FF" & vbCrLf

  <Fact>
  Public Sub Init_KeepsEachActionInItsSlot_AMissingOneStaysEmpty_ALaterDuplicateWins()
    Dim kernel As New CLMKernel()
    Dim wrp As CLMObject = Nothing
    kernel.GetObjectFromName(kernel.AddObjectNoDlgDim0("LMPopup"), wrp)
    ' The slots are fixed: Show is slot 0, Hide is slot 1 and Toggle is slot 2. An unknown name is
    ' dropped, and a repeated name overwrites its slot, so the later "last" description wins.
    wrp.SetActionsNameDescription({"Hide();", "ToggleVisibleState();", "Other();", "Hide();"}, {"first", "toggle", "other", "last"})
    Dim popup As New OBJPopup()
    popup.Init(wrp)
    Dim names As String() = Nothing, descriptions As String() = Nothing
    wrp.GetActionsName(names)
    wrp.GetActionsDescription(descriptions)
    ' Show never appeared, so slot 0 stays Nothing instead of being filled from the next name.
    Assert.Equal({Nothing, "Hide();", "ToggleVisibleState();"}, names)
    Assert.Equal({Nothing, "last", "toggle"}, descriptions)
  End Sub

  <Fact>
  Public Sub Load_ReadsOlderPagesAndLeavesTheClosingBraceToTheHost()
    ' Both versions read the same shorter layout, which ends at the first background colour.
    For Each version As String In {"9.0.0.5", "9.0.0.6"}
      Dim popup As OBJPopup = PlacePopup()
      popup.m_popuptitle = "kept"
      popup.m_closeclickoutside = True
      KernelOf(popup).PageVersion = version
      Dim fio As New KernFileIO.KernFileIO(OldBlock & "}" & vbCrLf)
      Assert.True(popup.Load(fio))
      Dim rest As String = ""
      fio.LoadStringW(rest)
      ' Load stops before the closing brace, so the host can read "}" itself.
      Assert.Equal("}", rest)
      Assert.Equal("kept", popup.m_popuptitle)
      ' Fields that an older block lacks keep their current values rather than being reset, as the
      ' title and close-click-outside show.
      Assert.True(popup.m_closeclickoutside)
      Assert.Equal({"drop", "#FF0000FF"}, {popup.m_EffectClose, popup.m_BackgroundColor1})
      Assert.Equal(30, popup.m_modalopacity)
    Next

    Dim titled As OBJPopup = PlacePopup()
    titled.m_GradientStyle = 4
    Assert.True(Load(titled, "9.5.0.0", OldBlock & "NULL" & vbCrLf & "}" & vbCrLf))
    Assert.Equal("", titled.m_popuptitle)
    Assert.Equal(4, titled.m_GradientStyle)
  End Sub

  <Fact>
  Public Sub Load_FailsOnALineThatDoesNotConvert_ButKeepsTheStyleForAnUnreadableGradient()
    Dim popup As OBJPopup = PlacePopup()
    ' A flags line that is not numeric makes Load return False.
    Assert.False(Load(popup, "10.0.0.0", "NULL" & vbCrLf & "yes no" & vbCrLf))
    ' A non-numeric opacity also fails.
    Assert.False(Load(popup, "10.0.0.0", OldBlock.Replace("30", "thirty")))
    Assert.False(Load(popup, "10.0.0.0", OldBlock))

    popup.m_GradientStyle = 3
    ' An unreadable gradient line still returns True and leaves the style at 3, while the title
    ' and second colour before it are read.
    Assert.True(Load(popup, "10.0.0.0", OldBlock & "Title" & vbCrLf & "#FFFFFFFF" & vbCrLf & "diagonal" & vbCrLf))
    Assert.Equal(3, popup.m_GradientStyle)
    Assert.Equal({"Title", "#FFFFFFFF"}, {popup.m_popuptitle, popup.m_BackgroundColor2})
  End Sub

  <Fact>
  Public Sub Draw_ShowsDashedFramesOnlyWhenTheFillIsFullyTransparent()
    Dim popup As OBJPopup = PlacePopup()
    popup.m_BackgroundColor2 = "#FF00FF00"
    For Each style As Integer In {0, 1}
      popup.m_GradientStyle = style
      Using bmp As New Bitmap(200, 100), graf As Graphics = Graphics.FromImage(bmp)
        popup.Draw(graf, 0, 0, 200, 100)
        ' The dashed frame alternates black and white, so the test looks for black at x=1 and
        ' white at x=3 across y=10 to 29.
        Dim frameBlack As Boolean = Enumerable.Range(10, 20).Any(Function(y) bmp.GetPixel(1, y).ToArgb = Color.Black.ToArgb)
        Dim frameWhite As Boolean = Enumerable.Range(10, 20).Any(Function(y) bmp.GetPixel(3, y).ToArgb = Color.White.ToArgb)
        Assert.Equal(style = 0, frameBlack And frameWhite)
        ' With the placed default first colour, style 0 leaves the centre at alpha 0. Style 1
        ' blends toward green, which makes the centre opaque and the frame disappear.
        Assert.Equal(style = 0, bmp.GetPixel(100, 50).A = 0)
      End Using
    Next
  End Sub

  <Fact>
  Public Sub Draw_FillsTheGradientStylesFromColour1ToColour2()
    Dim popup As OBJPopup = PlacePopup()
    popup.m_BackgroundColor1 = "#FFFF0000"
    popup.m_BackgroundColor2 = "#FF0000FF"
    popup.m_GradientStyle = 2
    Using bmp As New Bitmap(200, 100), graf As Graphics = Graphics.FromImage(bmp)
      popup.Draw(graf, 0, 0, 200, 100)
      ' Style 2 runs red at the top to blue at the bottom. Equal pixels at x=20 and x=180 on one
      ' row show it does not vary horizontally.
      Assert.True(bmp.GetPixel(100, 2).R > 200 And bmp.GetPixel(100, 97).B > 200)
      Assert.Equal(bmp.GetPixel(20, 50), bmp.GetPixel(180, 50))
    End Using
    popup.m_GradientStyle = 5
    Using bmp As New Bitmap(200, 100), graf As Graphics = Graphics.FromImage(bmp)
      popup.Draw(graf, 0, 0, 200, 100)
      ' Style 5 has the first colour, red, at the centre and shades toward the second colour,
      ' blue, at the corner.
      Assert.True(bmp.GetPixel(100, 50).R > 200 And bmp.GetPixel(100, 50).B < 50)
      Assert.True(bmp.GetPixel(2, 2).B > 150)
    End Using
  End Sub

  <Theory>
  <InlineData(1, "linear-gradient(to right, rgba(255, 0, 0, 1.000) 0%, rgba(0, 0, 255, 1.000) 100%);", "gradientType=1")>
  <InlineData(2, "linear-gradient(to bottom, ", "gradientType=0")>
  <InlineData(3, "linear-gradient(to bottom right, ", "gradientType=1")>
  <InlineData(4, "linear-gradient(to top right, ", "gradientType=1")>
  <InlineData(5, "filter:progid:DXImageTransform.Microsoft.gradient(startColorstr=#FFFF0000,endColorstr=#FF0000FF", "gradientType=1")>
  Public Sub ExportCSS_WritesEachGradientStyle(ByVal style As Integer, ByVal gradient As String, ByVal filterType As String)
    Dim popup As OBJPopup = PlacePopup()
    popup.m_BackgroundColor1 = "#FFFF0000"
    popup.m_BackgroundColor2 = "#FF0000FF"
    popup.m_GradientStyle = style
    Dim rule As String = Css(popup)
    ' Styles 1 to 4 map to the right, bottom, bottom-right and top-right directions. Only style 2
    ' uses gradientType=0 in the filter, and style 5 writes only the filter.
    Assert.Contains(gradient, rule)
    Assert.Contains(filterType, rule)
    ' No gradient style writes a background-color. Every style except 5 writes a background-image.
    Assert.DoesNotContain("background-color", rule)
    Assert.Equal(style <> 5, rule.Contains("background-image"))
  End Sub

  <Fact>
  Public Sub Export_WithChildren_PutsTheBackgroundOnTheAlphaLayer()
    Dim popup As OBJPopup = PlacePopup()
    popup.m_BackgroundColor1 = "#FF3366CC"
    popup.m_objectwrp.AddChild("Text1")
    Dim lines As String() = Css(popup).Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
    ' With a child present, the rule splits into three lines: the element with no background, the
    ' Alpha layer carrying the background, and a relative NoAlpha layer for the content.
    Assert.Equal(3, lines.Length)
    Assert.DoesNotContain("background", lines(0))
    Assert.StartsWith("#LMPopup1Alpha {position:absolute;left:0px;top:0px;width:100%;height:100%;background-color: rgba(51, 102, 204, 1.000);", lines(1))
    Assert.Equal("#LMPopup1NoAlpha {position:relative;}", lines(2))

    Dim html As New KernFileIO.KernFileIO()
    popup.ExportHTMLLayoutObjectPre(html, "", "", "", "LMPopup1", 0)
    ' The layout HTML adds the matching Alpha and NoAlpha divs inside the popup div.
    Assert.Contains("<div id='LMPopup1Alpha'></div>" & vbCrLf & "   <div id='LMPopup1NoAlpha'></div>", html.Text)
  End Sub

  <Fact>
  Public Sub Export_OnAMobilePage_WrapsThePopupInAnAnchorWithItsContainerRule()
    Dim popup As OBJPopup = PlacePopup(True)
    Dim wrp As CLMObject = popup.m_objectwrp
    wrp.padding_top = 10
    wrp.padding_bottom = 10
    wrp.margin_left = 10
    wrp.margin_right = 10
    Dim rule As String = Css(popup)
    ' The minimum height drops by the vertical padding, 100-10-10=80, and the content is centred.
    Assert.Contains("height:100px;min-height:80px;text-align: center;", rule)
    Assert.Contains("width:100%;", rule)
    Assert.Contains("#LMPopup1_container{display: inline-block; height: auto; width: 94%; min-height: 80px;overflow: hidden;}", rule)

    Dim script As New KernFileIO.KernFileIO()
    popup.ExportToDHTML(script, "LMPopup1", "base();")
    ' The base script passed in is written first, then the popup is wrapped in an anchor whose
    ' container rule was set in the CSS.
    Assert.Equal("base();" & vbCrLf & "$(""#LMPopup1"").wrap($('<a id=""LMPopup1_container"" class=""element-container""></a>'));" & vbCrLf, script.Text)
    Dim branch As CLMBranch = Nothing
    wrp.GetBranch(0, branch)
    branch.Link = "#page2"
    branch.jQEffect = "slide"
    script = New KernFileIO.KernFileIO()
    popup.ExportToDHTML(script, "LMPopup1", "base();")
    ' Branch 0's link and jQuery effect become the anchor's href and data-transition attributes.
    Assert.Contains("<a id=""LMPopup1_container"" class=""element-container"" href=""#page2"" data-transition=""slide""></a>", script.Text)
  End Sub

  <Fact>
  Public Sub Script_SetsSizeLimitsOnlyForASizeableDialogWithBothDimensions_AndItsOtherOptions()
    Dim popup As OBJPopup = PlacePopup()
    popup.m_popopMinSize = New Size(100, 0)
    popup.m_popopMaxSize = New Size(900, 700)
    ' Limits are left out while the popup is not sizeable.
    Assert.DoesNotContain("maxWidth", Script(popup))
    popup.m_sizeable = True
    popup.m_center = True
    popup.m_caption = True
    popup.m_closeclickoutside = True
    Dim js As String = Script(popup)
    ' The min size has a zero height, so no minWidth is written even when sizeable. Both
    ' dimensions are needed.
    Assert.DoesNotContain("minWidth", js)
    ' Centring gives position:'center'. Close-click-outside binds a click on the overlay that
    ' calls the close function when the dialog opens.
    Assert.Contains("position:'center', closeOnEscape:false, maxWidth:900, maxHeight:700, closeText:'', title:'', open: function() { $("".ui-widget-overlay"").bind('click',function(){ CloseLMPopup1(); }); }});", js)
    ' With a caption shown, the script does not touch the title element.
    Assert.DoesNotContain("ui-dialog-title-LMPopup1", js)
    Assert.Contains("$('.ui-widget-overlay').unbind('click').click(", js)
    Assert.EndsWith("else OpenLMPopup1(); }" & vbCrLf & vbCrLf, js)
  End Sub

End Class
