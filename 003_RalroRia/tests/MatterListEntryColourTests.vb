Imports System.Drawing

Public Class MatterListEntryColourTests

    <Fact>
    Public Sub GetColour_TakesNamesForNegativeValuesAndOpaqueRgbOtherwise()
        ' Compared by ToArgb because a known colour such as Color.Red is not Equal to an unnamed
        ' colour with the same channels.
        Assert.Equal(Color.Red.ToArgb, MatterListEntry.GetColour("Red", -1).ToArgb)
        Assert.Equal(Color.Transparent, MatterListEntry.GetColour("NoSuchColour", -1))
        ' 255 is read as 0x0000FF, blue in the low byte, and made opaque: alpha FF gives
        ' &HFF0000FF.
        Assert.Equal(&HFF0000FF, MatterListEntry.GetColour("", 255).ToArgb)
        ' Zero means no colour: black can only be chosen by name.
        Assert.Equal(Color.Transparent, MatterListEntry.GetColour("", 0))
    End Sub

    <Fact>
    Public Sub GetColourForBlackTextBackground_LightensUntilBlackTextIsReadable()
        ' &H800000 is dark red (R 128, G 0, B 0); the result must reach a brightness of 0.8 and
        ' still have more red than green.
        Dim oColour As Color = MatterListEntry.GetColourForBlackTextBackground("", &H800000)
        Assert.True(oColour.GetBrightness >= 0.8)
        Assert.True(oColour.R > oColour.G)
        Assert.Equal(Color.Transparent, MatterListEntry.GetColourForBlackTextBackground("NoSuchColour", -1))
    End Sub

    <Fact>
    Public Sub GetColourCode_WritesOpaqueHexOrTransparent()
        Assert.Equal("#FFFF8000", MatterListEntry.GetColourCode(Color.FromArgb(255, 128, 0)))
        Assert.Equal("Transparent", MatterListEntry.GetColourCode(Color.Transparent))
    End Sub

End Class
