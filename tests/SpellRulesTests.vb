Imports System.Xml.Linq
Imports OverviewCheckPlus
Imports Xunit

Public Class SpellRulesTests

    <Fact>
    Public Sub KnownWordsHoldTheProfileButNotItsOverview()
        ' The &lt; escapes put the tags into the Overview text itself. Edwin and O'Tully come from
        ' attributes and Whitby from element text, the empty MiddleName adds nothing, and Smugglrs
        ' lies inside Overview.
        Dim Profile As XDocument = XDocument.Parse(
            "<DVD><Title>Fog over Whitby</Title><Actors><Actor FirstName=""Edwin"" MiddleName="""" LastName=""O'Tully"" /></Actors>" &
            "<Overview>A &lt;b&gt;Smugglrs&lt;/b&gt; tale.</Overview></DVD>")
        Dim Known As New clsKnownWords
        Known.CollectAllWords(Profile)
        Assert.True(Known.HasWord("Whitby"))
        Assert.True(Known.HasWord("O'Tully"))
        Assert.False(Known.HasWord("Smugglrs"))
    End Sub

    <Fact>
    Public Sub CharacterSupportFollowsTheAnsiCodePage()
        ' é is in Windows-1252. Stripping the macron turns ā into a. ж has no mark to drop and
        ' comes out as "?".
        Assert.Equal(clsCharacters.CharacterSupport.Works, clsCharacters.GetCharacterSupport(" é "))
        Assert.Equal(clsCharacters.CharacterSupport.MayBeTransliterated, clsCharacters.GetCharacterSupport(" ā "))
        Assert.Equal(clsCharacters.CharacterSupport.DoesNotWork, clsCharacters.GetCharacterSupport(" ж "))
    End Sub

    <Fact>
    Public Sub SplitSeparatesTagsSpacesAndPunctuation()
        ' Each space is its own token, so the double space gives two.
        Assert.Equal({"<b>", "Hello", "</b>", " ", " ", "world", "."}, clsSpaceSplitter.Split("<b>Hello</b>  world."))
        ' Break characters stay inside a word, but stand alone at its ends and next to a tag.
        Assert.Equal({"well-known", " ", "-", "x", " ", "<i>", "y", "-", "</i>", " ", "'", "tis"}, clsSpaceSplitter.Split("well-known -x <i>y-</i> 'tis"))
        ' Punctuation stands alone; a break character kept inside a word is split off its end.
        Assert.Equal({"Stop", "?", "!", " ", "well", "-", "."}, clsSpaceSplitter.Split("Stop?! well-."))
        ' An empty text gives no tokens.
        Assert.Empty(clsSpaceSplitter.Split(""))
    End Sub

    <Fact>
    Public Sub EnglishLocalitiesMapToEnglishDictionaries()
        ' The en_ check covers every entry of g_EnglishLocalities, so a locality added there needs
        ' an en_ row to pass.
        For Each Locality As String In clsCommon.g_EnglishLocalities
            Assert.StartsWith("en_", clsLocalities.GetLang(Locality))
        Next
        Assert.Equal("de_DE", clsLocalities.GetLang("Germany"))
        Assert.Equal("United States", clsLocalities.GetLocality("en_US"))
    End Sub
End Class
