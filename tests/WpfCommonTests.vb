Imports Prinovan.WpfCommon
Imports Xunit

Public Class WpfCommonTests

    <Fact>
    Public Sub GetSafeFileNameReplacesEachInvalidCharacter()
        ' The slash and the NUL each become an underscore, and whitespace-only input gives an
        ' empty string.
        Assert.Equal("a_b_c", UiHelpers.GetSafeFileName("a/b" & ChrW(0) & "c"))
        Assert.Equal(String.Empty, UiHelpers.GetSafeFileName("  "))
    End Sub

End Class
