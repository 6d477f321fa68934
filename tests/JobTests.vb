Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports KernTabs
Imports LMHypKernelWrp10
Imports Xunit

' One test for each job of the host's (shared/JOBS.md), through OBJPopup as the host joins it.
Public Class JobTests

  ''' <summary>
  ''' The desktop placement starts at 480 by 480 with a minimum height of 480, hidden and able to
  ''' hold children, and its action names come back as exactly Show, Hide and ToggleVisibleState in
  ''' that order.
  ''' </summary>
  <Fact>
  Public Sub Job1_PlacesAPopupWithItsDefaultsAndOnlyItsThreeActions()
    Dim popup As OBJPopup = PlacePopup()
    Dim wrp As CLMObject = popup.m_objectwrp
    Assert.Equal({480, 480, 480}, {wrp.w, wrp.h, wrp.min_height})
    Assert.False(wrp.IsInitialyVisible)
    Assert.True(wrp.IsCanBeParent)
    Assert.True(popup.SupportsApparition)
    Dim names As String() = Nothing
    wrp.GetActionsName(names)
    Assert.Equal({"Show();", "Hide();", "ToggleVisibleState();"}, names)
    Assert.Equal("Popup", popup.GetPresetName())

    ' The mobile placement differs: 320 wide, 100 high with a matching minimum, floating 1, child
    ' alignment 2, auto height and full width.
    Dim mobile As CLMObject = PlacePopup(True).m_objectwrp
    Assert.Equal({320, 100, 100, 1, 2}, {mobile.w, mobile.h, mobile.min_height, mobile.floating, mobile.IsChildsAlign})
    Assert.True(mobile.autoheight)
    Assert.Equal(LMBoolValue.LMBV_TRUE, mobile.IsFullWidth)
  End Sub

  <Fact>
  Public Sub Job2_FillsThePopupOnceWithAnIFrameOrAnAdoptedObject()
    Dim popup As OBJPopup = PlacePopup()
    Dim kernel As CLMKernel = KernelOf(popup)
    ' With no source set, activation returns False and adds no child, so this first call is a
    ' no-op.
    Assert.False(popup.OnActivated())
    Assert.Equal(0, popup.m_objectwrp.ChildCount)

    ' The caption moves the frame down. The frame sits 2 px inside the 480 by 480 popup: x 2 and y
    ' 42, width 480-2-2=476, height 480-42-2=436.
    popup.m_caption = True
    popup.m_src = "http://localhost/page.html"
    Assert.True(popup.OnActivated())
    Dim frame As CLMObject = Nothing
    ' The iframe is looked up by the name the kernel gave it, which the frame assertions below
    ' depend on.
    kernel.GetObjectFromName("LMIFRAME1", frame)
    Assert.Equal("http://localhost/page.html", CType(frame.manageobject, LMIFrame.OBJIFrame).m_src)
    Assert.Equal({2, 42, 476, 436}, {frame.x, frame.y, frame.w, frame.h})
    ' Filling resets the source to NULL, which is why the next activation returns False and the
    ' child count stays at 1.
    Assert.Equal("NULL", popup.m_src)
    Assert.False(popup.OnActivated())
    Assert.Equal(1, popup.m_objectwrp.ChildCount)

    kernel.AddObjectNoDlgDim0("LMTEXT", "Text1")
    popup.m_caption = False
    ' The "OBJ:" prefix makes activation adopt the existing object named Text1 instead of creating
    ' an iframe. Without a caption it lands at 2,2.
    popup.m_src = "OBJ:Text1"
    Assert.True(popup.OnActivated())
    Dim text As CLMObject = Nothing
    kernel.GetObjectFromName("Text1", text)
    Assert.Equal({2, 2}, {text.x, text.y})
    Assert.Equal(2, popup.m_objectwrp.ChildCount)
  End Sub

  <Fact>
  Public Sub Job3_SavesAndLoadsEverySetting()
    Dim popup As OBJPopup = PlacePopup()
    popup.m_modal = True
    popup.m_moveable = True
    popup.m_sizeable = True
    popup.m_modalopacity = 40
    popup.m_center = True
    popup.m_popopMinSize = New Size(100, 80)
    popup.m_popopMaxSize = New Size(900, 700)
    popup.m_EffectOpen = "fade"
    popup.m_EffectOpenDuration = 400
    popup.m_EffectClose = "explode"
    popup.m_EffectCloseDuration = 300
    popup.m_closeclickoutside = True
    popup.m_BackgroundColor1 = "#FF3366CC"
    popup.m_BackgroundColor2 = "#FFFFFFFF"
    popup.m_popuptitle = "Title"
    popup.m_GradientStyle = 3
    ' The block opens with the line NULL, then four 0/1 flags on one line, then the modal opacity
    ' 40.
    Dim text As String = Saved(popup)
    Assert.StartsWith("NULL" & vbCrLf & "1 0 1 1" & vbCrLf & "40" & vbCrLf, text)

    Dim loaded As OBJPopup = PlacePopup()
    ' A fresh popup's page marker is "Popup {", the opening of the block the host brackets around
    ' Save and Load.
    Assert.Equal("Popup {", loaded.SetPageMarkerTag())
    Assert.True(Load(loaded, "10.0.0.0", text))
    ' Saving what was loaded gives back the same text, so no setting is lost or reordered on a
    ' round trip.
    Assert.Equal(text, Saved(loaded))
    Assert.Equal("Title", loaded.m_popuptitle)
    Assert.Equal(3, loaded.m_GradientStyle)
  End Sub

  <Fact>
  Public Sub Job4_CopiesTheUsersSettingsFromAnotherPopup()
    Dim source As OBJPopup = PlacePopup()
    source.m_caption = True
    source.m_popuptitle = "Source"
    source.m_popopMaxSize = New Size(640, 480)
    source.m_EffectClose = "puff"
    source.m_BackgroundColor2 = "#FF000000"
    source.m_GradientStyle = 5
    source.m_closeonescape = True
    ' The source is set on the original but the copy's source stays NULL, so CopyFrom leaves the
    ' source out while the saved settings still match.
    source.m_src = "http://localhost/"
    Dim copy As OBJPopup = PlacePopup()
    copy.CopyFrom(source)
    Assert.Equal(Saved(source), Saved(copy))
    Assert.Equal("NULL", copy.m_src)
  End Sub

  <Fact>
  Public Sub Job5_DrawsTheBackgroundCaptionAndThumbnail()
    Dim popup As OBJPopup = PlacePopup()
    popup.m_BackgroundColor1 = "#FF3366CC"
    popup.m_caption = True
    popup.m_sizeable = True
    popup.m_popuptitle = "Title"
    Using bmp As New Bitmap(480, 480), graf As Graphics = Graphics.FromImage(bmp)
      popup.Draw(graf, 0, 0, 480, 480)
      ' The pixel at 240,300 is below the caption band, so it shows the plain first background
      ' colour.
      Assert.Equal(Color.FromArgb(255, &H33, &H66, &HCC), bmp.GetPixel(240, 300))
      Dim band As Color = bmp.GetPixel(240, 20)
      ' Near the top, the caption band is light and not strongly blue, which tells it apart from
      ' the 3366CC background.
      Assert.True(band.R > 180 And band.B - band.R < 30, band.ToString)
    End Using
    Using bmp As New Bitmap(48, 48), graf As Graphics = Graphics.FromImage(bmp)
      popup.DrawThumbnail(graf, 48, 48)
      Assert.Equal(Color.FromArgb(255, &H33, &H66, &HCC), bmp.GetPixel(24, 30))
    End Using
  End Sub

  <Fact>
  Public Sub Job6_ExportsTheDivCssAndDialogScript()
    Dim popup As OBJPopup = PlacePopup()
    Dim wrp As CLMObject = popup.m_objectwrp
    wrp.padding_left = 10
    wrp.padding_right = 10
    wrp.padding_top = 5
    wrp.padding_bottom = 5
    wrp.IsInitialyVisible = True
    popup.m_BackgroundColor1 = "#80FF0000"
    popup.m_popuptitle = "It's \ here"
    popup.m_modal = True
    popup.m_modalopacity = 50

    Dim rule As String = Css(popup)
    ' The CSS size is the box less its padding: 480-10-10=460 wide and 480-5-5=470 high.
    Assert.Contains("{position:absolute;width:460px;height:470px;", rule)
    Assert.Contains("padding-left:10px;", rule)
    ' Alpha 0x80 is 128, and 128/255 gives 0.502 in the rgba value. The filter line keeps the raw
    ' #AARRGGBB for both ends.
    Assert.Contains("background-color: rgba(255, 0, 0, 0.502);", rule)
    Assert.Contains("startColorstr=#80FF0000,endColorstr=#80FF0000, gradientType=1", rule)

    Dim html As New KernFileIO.KernFileIO()
    popup.ExportHTMLLayoutObjectPre(html, "", "", "", "LMPopup1", 0)
    popup.ExportHTMLLayoutObjectNext(html, "", 0)
    ' Pre and Next together wrap the popup as a bare container div. Nothing else goes into the
    ' layout HTML.
    Assert.Equal("<div class='object-is-container' id='LMPopup1'>" & vbCrLf & "</div>" & vbCrLf, html.Text)

    Dim dhtml As New KernFileIO.KernFileIO()
    popup.ExportToDHTML(dhtml, "LMPopup1", """LMPopup1""")
    Assert.Equal("LMObjects[objindex++] = LMDiv(""LMPopup1"");" & vbCrLf, dhtml.Text)

    Dim js As String = Script(popup)
    Assert.Contains("LMPopup1.ToggleVisibleState=ToggleOpenLMPopup1;", js)
    ' The title is escaped for a single-quoted JavaScript string: the quote becomes \' and the
    ' backslash becomes \\. Modal is on, but draggable and resizable stay false because moveable
    ' and sizeable were never set.
    Assert.Contains("$(""#LMPopup1"").dialog({width:'auto', height:'auto', modal:true, draggable:false, resizable:false, position:[0,0], closeOnEscape:false, closeText:'', title:'It\'s \\ here'});", js)
    ' A modal opacity of 50 is written as the fraction 0.5.
    Assert.Contains("'opacity':'0.5'", js)
    ' The close-click-outside option is off, so no click handler is bound.
    Assert.DoesNotContain("click(", js)
    ' Because the popup is initially visible, the script ends by opening it.
    Assert.EndsWith("OpenLMPopup1();" & vbCrLf & vbCrLf, js)
  End Sub

  <Fact>
  Public Sub Job7_OneCachedTabShowsEachPopupAndWritesChangesBack()
    ' m_tabelems is a shared cache across all popups, so clearing it makes this test start without
    ' a cached tab.
    KernelManageObject.CLMManageObject.m_tabelems.Clear()
    Dim first As OBJPopup = PlacePopup()
    first.m_popuptitle = "First"
    Dim second As OBJPopup = PlacePopup(KernelOf(first))
    second.m_popuptitle = "Second"
    second.m_EffectOpen = "fade"

    Dim page1 As New TabPage(), page2 As New TabPage()
    first.ShowTabElement(page1)
    Dim tab As TabPopup = page1.Controls(0)
    Assert.Equal("First", Field(tab, "Title").Text)
    second.ShowTabElement(page2)
    ' Showing the second popup reuses the same TabPopup instance and refills it with the second
    ' popup's values.
    Assert.Same(tab, page2.Controls(0))
    Assert.Equal("Second", Field(tab, "Title").Text)
    ' The combo lists localised effect names, so the stored "fade" appears as "Fade".
    Assert.Equal("Fade", CType(Field(tab, "Open effect"), ComboBox).SelectedItem.ToString)

    Field(tab, "Title").Text = "Changed"
    CType(Field(tab, "Modal"), CheckBox).Checked = True
    CType(Field(tab, "Close effect duration (ms)"), NumericUpDown).Value = 250
    Dim effects As ComboBox = Field(tab, "Close effect")
    effects.SelectedIndex = effects.FindStringExact("Explode")
    ' Edits go only to the popup currently shown in the tab. The first popup keeps its title.
    Assert.Equal("First", first.m_popuptitle)
    Dim js As String = Script(second)
    Assert.Contains("modal:true", js)
    ' Picking the label "Explode" stores the effect code "explode", and the duration field
    ' supplies 250.
    Assert.Contains("hide: {effect: ""explode"", duration: 250}", js)
    Assert.Contains("title:'Changed'", js)
  End Sub

  <Fact>
  Public Sub Job8_PropertyGridSetsThePopupAndNamesEffectsInTheUsersLanguage()
    Dim popup As OBJPopup = PlacePopup()
    Dim props As PopupPropertyClass = popup.GetPropertyClass()
    props.Title = "Grid"
    props.Sizeable = True
    props.MaxSize = New Size(800, 600)
    props.EffectOpen = "Fade"
    ' "Unknown" is not in the effect list. The script below has no hide option between show and
    ' closeText, so the unknown name sets no close effect.
    props.EffectClose = "Unknown"
    Assert.Equal("Fade", props.EffectOpen)
    Dim js As String = Script(popup)
    Assert.Contains("resizable:true, ", js)
    ' The max size becomes maxWidth and maxHeight only because the popup is sizeable. The open
    ' effect uses its stored duration, still 0 here.
    Assert.Contains("maxWidth:800, maxHeight:600, show: {effect: ""fade"", duration: 0}, closeText:'', title:'Grid'", js)
    Dim values As ICollection = TypeDescriptor.GetProperties(props)("EffectClose").Converter.GetStandardValues()
    ' The grid's dropdown values are exactly the localised effect names, in the same order.
    Assert.Equal(popup.m_ListjQueryEffects.GetLocalisedStrings(), values.Cast(Of String)())
  End Sub

  <Fact>
  Public Sub Job9_SetsUpTheHostsStandardTabs()
    Dim popup As OBJPopup = PlacePopup()
    Dim options As New CLMHostTab(), actions As New CLMHostTab(), rollover As New CLMHostTab(), position As New CLMHostTab()
    popup.SetTabOptions(options)
    Assert.Equal("Popup", options.Text)
    popup.SetTabActions(actions)
    ' The actions tab's first event entry is OnClick, labelled Clicked.
    Assert.Equal("OnClick: Clicked", actions.EventList.Items(0))
    popup.SetTabRollOver(rollover)
    popup.SetTabPosition(position)
    For Each tab As CLMHostTab In {options, actions, rollover, position}
      ' Each of the four tabs ends up visible with its grid pointing at the popup's wrapper
      ' object.
      Assert.Same(popup.m_objectwrp, tab.Grid.SelectedObject)
      Assert.True(tab.Visible)
    Next
    Assert.Same(options, popup.GetTabLink(options))
  End Sub

  ' The control beside that label in the popup's tab.
  Private Function Field(ByVal tab As TabPopup, ByVal label As String) As Control
    Dim layout As Control = tab.Controls(0)
    ' The layout holds label and control pairs in sequence, so the loop stops one short to keep i
    ' + 1 in range.
    For i As Integer = 0 To layout.Controls.Count - 2
      If layout.Controls(i).Text = label Then Return layout.Controls(i + 1)
    Next
    Throw New ArgumentException(label)
  End Function

End Class
