''' <summary>
''' The control as a form uses it: properties set, steps performed, the drawing read back with
''' DrawToBitmap, repaints counted on a shown form.
''' </summary>
Public Class SplitProgressBarTests

    ' 200 x 20, no label: 196 usable pixels hold 19 blocks of 8 pixels plus a 2-pixel gap.
    Private Shared Function NewBar(Optional label As String = "") As SplitProgressBar
        ' A fixed panel width of 80 only has an effect when a label is set. In J1 the bars start
        ' at x 3 with no label, and in J3 they start at x 84 with one.
        Dim bar As New SplitProgressBar With {.Size = New Size(200, 20)}
        bar.PanelDetails.TextLabel = label
        bar.PanelDetails.TextPanelAutoSize = False
        bar.PanelDetails.TextPanelWidth = 80
        bar.BarTop.BarMax = 100
        bar.BarBottom.BarMax = 100
        Return bar
    End Function

    Private Shared Function Draw(bar As SplitProgressBar) As Bitmap
        ' The bitmap is the size of the control, so bitmap pixel coordinates are control
        ' coordinates.
        Dim bmp As New Bitmap(bar.Width, bar.Height)
        bar.DrawToBitmap(bmp, New Rectangle(Point.Empty, bar.Size))
        Return bmp
    End Function

    Private Shared Sub AssertColor(expected As Color, bmp As Bitmap, x As Integer, y As Integer)
        ' Comparing ToArgb values avoids Color equality, which also compares whether a colour is
        ' named.
        Assert.Equal(expected.ToArgb(), bmp.GetPixel(x, y).ToArgb())
    End Sub

    ' The pixels of the 80-pixel text panel's inside that are not in its back colour.
    Private Shared Function Ink(bar As SplitProgressBar, bmp As Bitmap) As List(Of Point)
        Dim found As New List(Of Point)
        ' The scan stays inside the one-pixel border. Text pixels that are blended into the back
        ' colour are still counted.
        For x = 1 To 80
            For y = 1 To bar.Height - 2
                If bmp.GetPixel(x, y).ToArgb() <> bar.TextBackColor.ToArgb() Then found.Add(New Point(x, y))
            Next
        Next
        Return found
    End Function

    Private Shared Function Shown(bar As SplitProgressBar) As Form
        Dim form As New Form With {.ClientSize = New Size(220, 60)}
        form.Controls.Add(bar)
        ' Pumping messages after Show lets the control get its handle and finish its first paint,
        ' so the Paint counts that follow come only from the changes under test.
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    <Fact>
    Sub J1_SingleBarDrawsBlocksUpToItsValue()
        Dim bar = NewBar()
        bar.BarTop.BarValue = 43    ' 84 pixels: 8 whole blocks and a 2-pixel partial one
        Dim bmp = Draw(bar)
        ' Blocks start every 10 pixels: at 3, 13 and so on up to 73. The ninth block starts at 83
        ' and is cut off after 84.
        For Each x In {3, 10, 13, 73, 80, 83, 84}
            AssertColor(bar.BarTopColor, bmp, x, 10)
        Next
        ' Columns 11, 12, 81 and 82 are gaps between blocks, 85 is just past the fill, and 197 is
        ' the far right of the inside.
        For Each x In {11, 12, 81, 82, 85, 197}
            AssertColor(bar.BarBackColor, bmp, x, 10)
        Next
        ' The fill covers rows 2 to 17. Rows 1 and 18 sit between the fill and the border rows 0
        ' and 19.
        AssertColor(bar.BarTopColor, bmp, 3, 2)
        AssertColor(bar.BarTopColor, bmp, 3, 17)
        AssertColor(bar.BarBackColor, bmp, 3, 18)
        For Each p In {New Point(0, 10), New Point(199, 10), New Point(50, 0), New Point(50, 19)}
            AssertColor(bar.BorderColor, bmp, p.X, p.Y)
        Next
        bar.BarTop.BarMin = 50
        bar.BarTop.BarValue = 75    ' half of 50 to 100: 10 blocks, up to x 100
        bmp = Draw(bar)
        ' The fill is measured from BarMin. If it were 75% of the whole 0 to 100 range, x 150
        ' would be filled as well.
        AssertColor(bar.BarTopColor, bmp, 100, 10)
        AssertColor(bar.BarBackColor, bmp, 150, 10)
    End Sub

    <Fact>
    Sub J2_SplitBarsFillToTheirOwnValues()
        Dim bar = NewBar()
        ' With sync off the bar area is split in two. By default, as J1 shows, the top bar fills
        ' the full height.
        bar.SyncTopAndBottom = False
        bar.BarTop.BarValue = 100
        bar.BarBottom.BarValue = 50
        Dim bmp = Draw(bar)
        ' The top bar takes rows 2 to 9, the bottom bar rows 11 to 17.
        AssertColor(bar.BarTopColor, bmp, 190, 2)
        AssertColor(bar.BarTopColor, bmp, 190, 9)
        ' Row 10 separates the two bars and stays in the back colour.
        AssertColor(bar.BarBackColor, bmp, 190, 10)
        AssertColor(bar.BarBottomColor, bmp, 100, 11)
        AssertColor(bar.BarBottomColor, bmp, 100, 17)
        AssertColor(bar.BarBackColor, bmp, 100, 18)
        ' The bottom bar at 50 fills only half as far as the top bar at 100.
        AssertColor(bar.BarBackColor, bmp, 150, 14)
        bar.BarBottom.BarMin = 50
        ' BarMin on the bottom bar moves that bar's zero point independently of the top bar.
        bar.BarBottom.BarValue = 75
        bmp = Draw(bar)
        AssertColor(bar.BarBottomColor, bmp, 100, 14)
        AssertColor(bar.BarBackColor, bmp, 150, 14)
    End Sub

    <Fact>
    Sub J3_TextPanelFitsItsLabelOrFixedWidth()
        Dim bar = NewBar("Files")
        bar.TextBackColor = Color.Yellow
        bar.BarTop.BarValue = 100
        Dim bmp = Draw(bar)
        AssertColor(bar.TextBackColor, bmp, 80, 2)
        ' Column 81 is a border line between the panel and the bars, so the bars start at 84
        ' instead of 3.
        AssertColor(bar.BorderColor, bmp, 81, 10)
        AssertColor(bar.BarTopColor, bmp, 84, 10)
        ' Default alignment puts the text in the left half of the 80-pixel panel.
        Assert.True(Ink(bar, bmp).Max(Function(p) p.X) < 40)
        bar.PanelDetails.TextPanelAlignment = TextClass.HeaderAlignmentType.Right
        Assert.True(Ink(bar, Draw(bar)).Min(Function(p) p.X) > 40)

        bar.PanelDetails.TextPanelAutoSize = True
        ' In autosize mode, drawing writes the fitted width back into TextPanelWidth, so the width
        ' is read after Draw.
        bmp = Draw(bar)
        Dim fitted = bar.PanelDetails.TextPanelWidth
        Assert.InRange(fitted, 10, 60)
        AssertColor(bar.TextBackColor, bmp, fitted, 2)
        AssertColor(bar.BorderColor, bmp, fitted + 1, 10)
        bar.PanelDetails.TextLabel = "Files and folders"
        Draw(bar)
        ' A longer label gives a wider panel.
        Assert.True(bar.PanelDetails.TextPanelWidth > fitted)

        bar.PanelDetails.TextLabel = ""
        ' With an empty label no panel is drawn, even with autosize on, and the layout matches J1.
        bmp = Draw(bar)
        AssertColor(bar.BarBackColor, bmp, 1, 10)
        AssertColor(bar.BarTopColor, bmp, 3, 10)
    End Sub

    <Fact>
    Sub J4_GradientShadesBarsUnlessUnderSixPixels()
        Dim bar = NewBar()
        bar.GradientBars = True
        bar.BarTop.BarValue = 100
        ' At height 30 the bar rows run from 2 to 27, which is enough rows for a gradient.
        bar.Height = 30
        Dim bmp = Draw(bar)
        ' From the bar colour (77,138,249) down to its lightened colour (177,238,255).
        Assert.InRange(bmp.GetPixel(50, 2).R, 78, 100)
        Assert.InRange(bmp.GetPixel(50, 26).R, 160, 177)
        ' At height 9 the bar rows run from 2 to 6, only 5 pixels. That is under six, so the bar
        ' is drawn in its flat colour.
        bar.Height = 9
        bmp = Draw(bar)
        AssertColor(bar.BarTopColor, bmp, 50, 2)
        AssertColor(bar.BarTopColor, bmp, 50, 6)
    End Sub

    <Fact>
    Sub J5_EachColourShowsInTheDrawing()
        Dim bar = NewBar("Files")
        bar.SyncTopAndBottom = False
        bar.BarTop.BarValue = 100
        bar.BarBottom.BarValue = 100
        ' Drawing once before changing the colours checks that the new colours take effect on a
        ' later draw, not only on the first.
        Draw(bar)
        bar.BarTopColor = Color.Red
        bar.BarBottomColor = Color.Lime
        bar.BarBackColor = Color.Yellow
        bar.BorderColor = Color.Blue
        bar.TextBackColor = Color.Cyan
        bar.TextColor = Color.Magenta
        Dim bmp = Draw(bar)
        ' Column 84 is the first bar column after the panel. Row 2 lies in the top bar and row 15
        ' in the bottom bar.
        AssertColor(Color.Red, bmp, 84, 2)
        AssertColor(Color.Lime, bmp, 84, 15)
        AssertColor(Color.Yellow, bmp, 100, 10)
        AssertColor(Color.Blue, bmp, 0, 0)
        AssertColor(Color.Cyan, bmp, 5, 2)
        ' Text edges are blended, so the test only requires one pixel close to magenta.
        Assert.Contains(Ink(bar, bmp), Function(p) bmp.GetPixel(p.X, p.Y).R > 200 AndAlso bmp.GetPixel(p.X, p.Y).G < 50)
    End Sub

    <Fact>
    Sub J6_StepsStopAtMaxAndRepaint()
        Dim bar = NewBar()
        bar.SyncTopAndBottom = False
        bar.BarTop.BarStep = 30
        bar.BarBottom.BarStep = 60
        Using form = Shown(bar)
            Dim painted = 0
            AddHandler bar.Paint, Sub() painted += 1
            ' Steps of 30 give 30, 60 and 90, then 120 is capped to 100. The last step still
            ' repaints, even though the value is already at the maximum.
            For Each expected In {30, 60, 90, 100, 100}
                painted = 0
                bar.PerformTopStep()
                Assert.Equal(expected, bar.BarTop.BarValue)
                Assert.True(painted > 0)
            Next
            bar.PerformBottomStep()
            painted = 0
            ' The bottom bar goes from 60 to 120, which is capped to 100.
            bar.PerformBottomStep()
            Assert.Equal(100, bar.BarBottom.BarValue)
            Assert.True(painted > 0)
        End Using
    End Sub

    <Fact>
    Sub J7_NewSettingsGivenToTheControlRaiseTheirEventsAndRepaint()
        Dim bar = NewBar()
        Using form = Shown(bar)
            Dim painted = 0, changed = 0
            AddHandler bar.Paint, Sub() painted += 1
            Dim top As New BarClass, bottom As New BarClass, text As New TextClass
            AddHandler top.BarClassChanged, Sub() changed += 1
            AddHandler text.TextClassChanged, Sub() changed += 1
            ' The control must subscribe to the objects it is given. Otherwise changes made
            ' through top, bottom and text would not repaint it.
            bar.BarTop = top
            bar.BarBottom = bottom
            bar.PanelDetails = text
            painted = 0
            top.BarMin = 20
            Assert.Equal(20, bar.BarTop.BarMax)
            bar.BarTop.BarValue = 80
            ' BarMin 20 has lifted BarMax to 20, so 80 is capped to 20.
            Assert.Equal(20, bar.BarTop.BarValue)
            text.TextLabel = "Files"
            ' The count is two events from the BarMin change (as in ConverterTests), one from
            ' BarValue and one from TextLabel, giving 4. Bottom has no handler.
            Assert.Equal(4, changed)
            Assert.True(painted >= 3)
            painted = 0
            bottom.BarMax = 10
            Assert.True(painted > 0)
            ' A second replacement takes over the repaints, and the ones it replaced stop.
            Dim top2 As New BarClass, bottom2 As New BarClass, text2 As New TextClass
            bar.BarTop = top2
            bar.BarBottom = bottom2
            bar.PanelDetails = text2
            For Each change As Action In {Sub() top2.BarMax = 5, Sub() bottom2.BarMax = 5, Sub() text2.TextLabel = "Done"}
                painted = 0
                change()
                Assert.True(painted > 0)
            Next
            painted = 0
            ' After a replacement, the earlier objects no longer cause repaints.
            top.BarMax = 50
            bottom.BarMax = 50
            text.TextLabel = "Old"
            Assert.Equal(0, painted)
        End Using
    End Sub

    <Fact>
    Sub J8_ChangesFromAWorkerThreadRepaintEveryTime()
        Dim bar = NewBar()
        Using form = Shown(bar)
            Dim painted = 0
            AddHandler bar.Paint, Sub() painted += 1
            For i = 1 To 3
                painted = 0
                Dim value = i * 10
                ' Each pass sets a different value (10, 20, 30), so every update is a real change.
                Dim worker As New Thread(Sub() bar.BarTop.BarValue = value)
                worker.Start()
                worker.Join()
                Dim deadline = Date.Now.AddSeconds(5)
                ' The repaint arrives through the message queue, so messages are pumped until a
                ' Paint happens or 5 seconds pass.
                While painted = 0 AndAlso Date.Now < deadline
                    Application.DoEvents()
                    Thread.Sleep(10)
                End While
                Assert.True(painted > 0, "no repaint after update " & i)
            Next
        End Using
    End Sub

    <Fact>
    Sub BarsAreSkippedUnderSevenPixelsHigh()
        Dim bar = NewBar()
        bar.BarTop.BarValue = 100
        ' At height 6 only rows 2 and 3 would hold the bar, so no bar is drawn and row 5 is the
        ' bottom border.
        bar.Height = 6
        Dim bmp = Draw(bar)
        AssertColor(bar.BarBackColor, bmp, 50, 2)
        AssertColor(bar.BorderColor, bmp, 50, 5)
        ' At height 7 the bar gets rows 2 to 4 and is drawn.
        bar.Height = 7
        AssertColor(bar.BarTopColor, Draw(bar), 50, 2)
    End Sub

End Class
