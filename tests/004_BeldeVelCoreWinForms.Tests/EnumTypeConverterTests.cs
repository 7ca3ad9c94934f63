/*
 * Checks that EnumTypeConverter shows a member's Description attribute in place of its name and
 * maps that text back. It falls back to the member name when there is no Description, and it
 * throws for text that matches neither.
 */
using System.ComponentModel;
using BeldeVel.Core.WinForms.Helpers;
using Xunit;

namespace BeldeVel.Core.WinForms.Tests;

public class EnumTypeConverterTests
{
    private enum eTyre
    {
        [Description("Slick tyre")]
        Slick,
        Wet
    }

    [Fact]
    public void PropertyGridShowsAndReadsBackTheDescription()
    {
        var converter = new EnumTypeConverter(typeof(eTyre));

        Assert.Equal("Slick tyre", converter.ConvertTo(null, null, eTyre.Slick, typeof(string)));
        Assert.Equal(eTyre.Slick, converter.ConvertFrom(null, null, "Slick tyre"));
    }

    [Fact]
    public void MemberWithoutDescriptionGoesByItsName()
    {
        var converter = new EnumTypeConverter(typeof(eTyre));

        Assert.Equal("Wet", converter.ConvertTo(null, null, eTyre.Wet, typeof(string)));
        Assert.Equal(eTyre.Wet, converter.ConvertFrom(null, null, "Wet"));
        // The plain member name still converts back even when the member has a Description.
        Assert.Equal(eTyre.Slick, converter.ConvertFrom(null, null, "Slick"));
    }

    [Fact]
    public void TextMatchingNeitherDescriptionNorNameThrows()
    {
        var converter = new EnumTypeConverter(typeof(eTyre));

        // Matching is case-sensitive: this text differs from the description only in case and is
        // rejected.
        Assert.Throws<ArgumentException>(() => converter.ConvertFrom(null, null, "slick tyre"));
    }
}
