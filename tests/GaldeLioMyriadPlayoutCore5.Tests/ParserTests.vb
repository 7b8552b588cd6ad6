''' <summary>
''' The script parser's #IF/#ELSE/#END and its comparisons.
''' </summary>
Public Class ParserTests

    ''' <summary>
    ''' The callback answers 4 for Players.GetCount(0) and returns any other item unchanged. A
    ''' failed parse reports LastError, and Result holds the lines that were kept.
    ''' </summary>
    Private Shared Function Run(ParamArray lines As String()) As List(Of String)
        Dim p As New Parser With {.GetValueCallback = Function(item, e) If(item = "Players.GetCount(0)", "4", item)}
        Assert.True(p.Parse(lines.ToList()), p.LastError)
        Return p.Result
    End Function

    <Fact>
    Public Sub BranchesFollowTheirComparisons()
        ' 4 >= 4 takes the #IF branch and 4 > 4 takes the #ELSE branch, and the directives also
        ' work in lower case.
        Assert.Equal({"a", "big", "z"}, Run("a", "#IF {Players.GetCount(0)>=4}", "big", "#ELSE", "small", "#END", "z"))
        Assert.Equal({"small"}, Run("#if {Players.GetCount(0) > 4}", "big", "#else", "small", "#end"))
        ' The help's own example, with != for not equal.
        Assert.Equal({"Commands.Return"}, Run("#IF {System.GetComputerName()!=""STUDIO1-PC""}", "Commands.Return", "#END"))
        ' 10 = 10.0 holds as numbers, abc != abc is false so "same" is dropped, and the quoted
        ' name equals the bare lower-case one; the nested #IF takes its #ELSE branch.
        Assert.Equal({"eq", "ne", "lt", "le", "gt"}, Run("#IF {10=10.0}", "eq", "#END", "#IF {abc<>abd}", "ne", "#END", "#IF {abc!=abc}", "same", "#END",
                                                        "#IF {9<10}", "lt", "#END", "#IF {b<=b}", "le", "#END",
                                                        "#IF {""STUDIO1-PC""=studio1-pc}", "#IF {2>10}", "no", "#ELSE", "gt", "#END", "#END"))

        Dim wrong As New Parser
        ' A condition with no comparison operator fails to parse, and an #IF without #END fails
        ' with a message naming #END.
        Assert.False(wrong.Parse(New List(Of String) From {"#IF {nothing to compare}", "x", "#END"}))
        Assert.False(wrong.Parse(New List(Of String) From {"#IF {1=1}", "x"}))
        Assert.Contains("#END", wrong.LastError)
    End Sub

End Class
