' Rules the jobs rest on that need no host: xAP address matching, the setup page's form parsing and a script's message parsing.
Imports HSPI_DRAVINOR

Public Class AddressRules
    <Fact>
    Public Sub Wildcards_match_one_segment_or_the_rest()
        ' CompareAddress takes the pattern first. "*" stands for exactly one segment and ">" for
        ' all the rest, and letter case does not matter.
        Dim p As New ProcessMessage("")
        Assert.True(p.CompareAddress("a.*.c", "A.x.C"))
        Assert.True(p.CompareAddress("a.b.>", "a.b.c.d"))
        ' The ":sub" part of a pattern is not needed in the address.
        Assert.True(p.CompareAddress("a.b.c:sub", "a.b.c"))
        Assert.False(p.CompareAddress("a.*.c", "a.x.d"))
        ' Without a wildcard, both sides must have the same number of segments. An empty pattern
        ' matches nothing.
        Assert.False(p.CompareAddress("a.b", "a.b.c"))
        Assert.False(p.CompareAddress("a.b.c", "a.b"))
        Assert.False(p.CompareAddress("", "a.b.c"))
    End Sub
End Class

Public Class FormRules
    <Fact>
    Public Sub Posted_pairs_are_decoded_and_the_last_is_held_until_flushed()
        Dim r As New Request
        ' "+" becomes a space and "%41" becomes "A". "Save=" gives an empty value.
        r.AddPostData("Location=Front+Room&Name=Lamp%41&Save=")
        Assert.Equal("Front Room", r.Form("Location"))
        Assert.Equal("LampA", r.Form("Name"))
        Assert.Equal("", r.Form("Save"))
        ' "Changes" has no "=", so it finishes the held "Save" pair from the previous post.
        ' "Other=1" is then held until FlushRequest.
        r.AddPostData("Changes&Other=1")
        Assert.Equal("Changes", r.Form("Save"))
        r.FlushRequest()
        Assert.Equal("1", r.Form("Other"))
        ' a segment without "=" stops nothing
        r.AddPostData("&Bare&Later=2&")
        Assert.Equal("2", r.Form("Later"))
    End Sub
End Class

Public Class MessageRules
    <Fact>
    Public Sub A_parsed_message_has_the_sections_it_holds()
        Dim m As New XapMessage
        ' An empty line ends a section. MsgSection lists the section names in the order they were
        ' received.
        m.FromXap(Msg("test.script.node", "test.class", "", "first", "k=1", "", "second", "k=2"))
        Assert.Equal({"first", "second"}, m.MsgSection)
        Assert.Equal("2", m.GetItem("second", "k"))
    End Sub
End Class
