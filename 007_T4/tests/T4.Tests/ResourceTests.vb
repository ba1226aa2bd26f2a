''' <summary>
''' Switches ResourceManager's shared CurrentCulture to German or to the test culture, then checks
''' translated enum names, the affix formats, and how missing translations are recorded.
''' CurrentCulture is global state, so every test that changes it sets it back to DefaultLanguage in
''' a Finally block; an assert that fails cannot leave another culture active for later tests.
''' Nested is an empty type whose only job is to own a string that has no translation.
''' </summary>
Public Class ResourceTests

    Public Class Nested
    End Class

    <Fact>
    Public Sub TranslatesWithAffixesAndWildcards()
        ' de-DE must be listed as supported before the test switches to it.
        Assert.Contains(ResourceManager.GetSupportedCultures().Cast(Of CultureItem), Function(c) c.Name = "de-DE")
        Try
            ResourceManager.CurrentCulture = "de-DE"
            Assert.False(ResourceManager.IsDefaultLanguage)
            Assert.Equal("Kauf", ResourceManager.GetResourceEnumString(BuySell.Buy))
            Assert.Equal("(Kauf)", ResourceManager.GetResourceString(GetType(BuySell), "Buy", ResourceStringFormatType.Parentheses))
            Assert.Equal("Verkauf:", ResourceManager.GetResourceString(GetType(BuySell), "Sell", ResourceStringFormatType.Colon))
            Assert.Equal("Verkauf...", ResourceManager.GetResourceString(GetType(BuySell), "Sell", ResourceStringFormatType.Ellipsis))
            ' With the True flag, text holding a bracketed value comes back exactly as given.
            Assert.Equal("Order [123] filled", ResourceManager.GetResourceString(GetType(BuySell), "Order [123] filled", True))
        Finally
            ResourceManager.CurrentCulture = ResourceManager.DefaultLanguage
        End Try
        Assert.True(ResourceManager.IsDefaultLanguage)
        Assert.Equal("Buy", ResourceManager.GetResourceEnumString(BuySell.Buy))
        ' PreserveAmpersand doubles the ampersand: "A&B" becomes "A&&B".
        Assert.Equal("A&&B", ResourceManager.GetResourceString(GetType(BuySell), "A&B", ResourceStringFormatType.PreserveAmpersand))
    End Sub

    <Fact>
    Public Sub TestCultureIsSelectable()
        Try
            ResourceManager.CurrentCulture = "Test"
            Assert.True(ResourceManager.IsTestLanguage)
            ' In the test culture, the lookup for Buy gives "<r>" instead of the text.
            Assert.Equal("<r>", ResourceManager.GetResourceString(GetType(BuySell), "Buy"))
        Finally
            ResourceManager.CurrentCulture = ResourceManager.DefaultLanguage
        End Try
    End Sub

    <Fact>
    Public Sub MissingResourceOfNestedTypeIsReportedOnce()
        ' The key joins the culture, the full type name with the nested class joined by a dot
        ' rather than "+", and the text.
        Dim lsKey = "de-DE.T4.Tests.ResourceTests.Nested.Untranslated text"
        Dim loMissing As ResourceManager.MissingResource = Nothing
        Try
            ResourceManager.CurrentCulture = "de-DE"
            ' A missing translation falls back to the given text and is recorded in
            ' NewMissingResources under that key.
            Assert.Equal("Untranslated text", ResourceManager.GetResourceString(GetType(Nested), "Untranslated text"))
            Assert.True(ResourceManager.NewMissingResources.TryRemove(lsKey, loMissing))
            ResourceManager.GetResourceString(GetType(Nested), "Untranslated text")
            ' After the entry is removed, a second lookup of the same text must not record it
            ' again, so each missing string is reported only once.
            Assert.False(ResourceManager.NewMissingResources.ContainsKey(lsKey))
        Finally
            ResourceManager.CurrentCulture = ResourceManager.DefaultLanguage
        End Try
    End Sub

End Class
