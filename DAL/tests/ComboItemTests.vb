Imports DAL
Imports Xunit

''' <summary>
''' Each instance logs under a fresh name, so LogOf reads only the lines these tests wrote.
''' </summary>
Public Class ComboItemTests
    Private ReadOnly name As String = LoggerTests.NewName()
    Private ReadOnly logger As New AdvancedLogger(name)

    <Fact>
    Public Sub ExtractObjectGivesTheBoundValue()
        Dim item As New ComboItem(Of Integer)(5, "five")
        Assert.Equal("five", item.ToString)
        Assert.Equal(5, ComboItem.ExtractObject(Of Integer)(item, logger))
    End Sub

    <Fact>
    Public Sub NothingTagGivesTheDefault()
        ' A Nothing tag yields the type's default, 0 for Integer and Nothing for String, and logs
        ' a warning.
        Assert.Equal(0, ComboItem.ExtractObject(Of Integer)(Nothing, logger))
        Assert.Null(ComboItem.ExtractObject(Of String)(Nothing, logger))
        Assert.Contains("Warning" & vbTab & "Main" & vbTab & "Attempting to extract combo item object from a tag refereces Nothing.", LoggerTests.LogOf(name))
    End Sub

    <Fact>
    Public Sub ComboItemOfAnotherTypeConvertsLateBound()
        ' A ComboItem holding the Long 7 still yields the Integer 7, and a mismatch line is
        ' logged.
        Assert.Equal(7, ComboItem.ExtractObject(Of Integer)(New ComboItem(Of Long)(7L), logger))
        Assert.Contains("Mismatching combo item definition", LoggerTests.LogOf(name))
    End Sub

    <Fact>
    Public Sub PlainValueOfTheRightTypeIsCast()
        Assert.Equal(9, ComboItem.ExtractObject(Of Integer)(9, logger))
    End Sub

    <Fact>
    Public Sub UnconvertibleTagsThrow()
        ' A string that can't convert to Integer, or a tag that is neither a ComboItem nor an
        ' Integer, makes the call throw.
        Assert.ThrowsAny(Of Exception)(Function() ComboItem.ExtractObject(Of Integer)(New ComboItem(Of String)("abc"), logger))
        Assert.ThrowsAny(Of Exception)(Function() ComboItem.ExtractObject(Of Integer)(New Object(), logger))
    End Sub
End Class
