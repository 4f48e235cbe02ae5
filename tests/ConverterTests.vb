''' <summary>
''' The range rules of BarClass and the text forms of BarClass and TextClass.
''' </summary>
Public Class ConverterTests

    ''' <summary>
    ''' The later cases also show BarMax being pulled down to meet BarMin, BarMin and BarValue
    ''' following a lowered BarMax, and BarValue being capped at BarMax.
    ''' </summary>
    <Fact>
    Sub BarClassKeepsMinAtMostMaxAndCapsValue()
        Dim bar As New BarClass With {.BarMax = 5, .BarValue = 5}
        Dim changed = 0
        AddHandler bar.BarClassChanged, Sub() changed += 1
        ' BarMin 10 is above BarMax 5, so BarMax is raised to 10. BarValue stays at 5 even though
        ' that is below the new BarMin. This one assignment is expected to raise BarClassChanged
        ' twice.
        bar.BarMin = 10
        Assert.Equal({10, 10, 5}, {bar.BarMax, bar.BarMin, bar.BarValue})
        Assert.Equal(2, changed)

        bar = New BarClass With {.BarMax = 50, .BarMin = 20, .BarValue = 40}
        ' Lowering BarMax to 10, below BarMin 20 and BarValue 40, brings both of them down to 10.
        bar.BarMax = 10
        Assert.Equal({10, 10, 10}, {bar.BarMax, bar.BarMin, bar.BarValue})

        bar = New BarClass With {.BarMax = 50}
        bar.BarValue = 100
        Assert.Equal(50, bar.BarValue)
    End Sub

    <Fact>
    Sub J9_BarClassTextFormBothWays()
        Dim converter = TypeDescriptor.GetConverter(GetType(BarClass))
        ' The text form lists the fields in this order: BarMax, BarMin, BarStep, BarValue.
        Dim bar = CType(converter.ConvertFromInvariantString("100,0,10,25"), BarClass)
        Assert.Equal({100, 0, 10, 25}, {bar.BarMax, bar.BarMin, bar.BarStep, bar.BarValue})
        Assert.Equal("100,0,10,25", converter.ConvertToInvariantString(bar))
        ' A string with only two fields is rejected, and the message quotes the input.
        Dim ex = Assert.Throws(Of ArgumentException)(Function() converter.ConvertFromInvariantString("1,2"))
        Assert.Contains("'1,2'", ex.Message)
    End Sub

    <Fact>
    Sub J10_TextClassTextFormBothWays()
        Dim converter = TypeDescriptor.GetConverter(GetType(TextClass))
        ' The fields are TextLabel, TextPanelAutoSize, TextPanelWidth and the name of a
        ' HeaderAlignmentType value.
        Dim text = CType(converter.ConvertFromInvariantString("Files,False,80,Center"), TextClass)
        Assert.Equal("Files", text.TextLabel)
        Assert.False(text.TextPanelAutoSize)
        Assert.Equal(80, text.TextPanelWidth)
        Assert.Equal(TextClass.HeaderAlignmentType.Center, text.TextPanelAlignment)
        Assert.Equal("Files,False,80,Center", converter.ConvertToInvariantString(text))
        ' An alignment name that HeaderAlignmentType does not define is rejected.
        Dim ex = Assert.Throws(Of ArgumentException)(Function() converter.ConvertFromInvariantString("Files,False,80,Middle"))
        Assert.Contains("'Files,False,80,Middle'", ex.Message)

        ' The DefaultValue on PanelDetails converts to autosize on, width 100 and Left alignment.
        Dim panel = TypeDescriptor.GetProperties(GetType(SplitProgressBar))("PanelDetails")
        Dim byDefault = CType(panel.Attributes(GetType(DefaultValueAttribute)), DefaultValueAttribute).Value
        Assert.Equal(",True,100,Left", converter.ConvertToInvariantString(byDefault))
    End Sub

End Class
