Imports Xunit

Public Class NameAndCrewTests

    <Fact>
    Public Sub CrewAndCastNamesSplitBackIntoTheXmlNameParts()
        ' With four words, the first and last are kept and both inner words go together into
        ' MiddleName.
        Dim three As New clsParsedName(New clsCrew("Anne Marie Louise Smith", "Music", "Composer").ParsedName)
        Assert.Equal({"Anne", "Marie Louise", "Smith"}, {three.FirstName, three.MiddleName, three.LastName})
        ' Two words leave MiddleName empty, and one word fills only FirstName.
        Dim two As New clsParsedName(New clsCast("John Smith", "Hero").ParsedName)
        Assert.Equal({"John", "", "Smith"}, {two.FirstName, two.MiddleName, two.LastName})
        Dim one As New clsParsedName(New clsCast("Cher", "").ParsedName)
        Assert.Equal({"Cher", "", ""}, {one.FirstName, one.MiddleName, one.LastName})
    End Sub

    <Fact>
    Public Sub EscapeReplacesAmpersandFirstAndNothingGivesEmpty()
        ' The characters are replaced ampersand first: a<b becomes a&lt;b, not the double-escaped
        ' a&amp;lt;b.
        Assert.Equal("a&lt;b &amp; &apos;c&apos; &quot;d&quot;&gt;", clsCommon.Escape("a<b & 'c' ""d"">"))
        ' Text that already holds an entity is escaped again rather than left as is.
        Assert.Equal("&amp;lt;", clsCommon.Escape("&lt;"))
        Assert.Equal("", clsCommon.Escape(Nothing))
    End Sub

    <Fact>
    Public Sub CrewIsOrderedBySectionAndUnknownSectionsComeLast()
        ' Music gets 5 and Lighting gets 9, so a department without a known section sorts after
        ' the known ones.
        Assert.Equal(5, New clsCrew("A", "Music", "Composer").DepartmentNumber)
        Assert.Equal(9, New clsCrew("A", "Lighting", "Gaffer").DepartmentNumber)
        For Each section As String In clsCommon.CrewSectionList
            Assert.NotEmpty(clsCommon.CrewRoleList(section))
        Next
    End Sub

End Class
