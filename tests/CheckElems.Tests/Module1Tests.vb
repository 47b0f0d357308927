' Runs Module1 on the FEMAP stand-in: a model of elements 101, 102, 103 and 1003, with the
' console as its dialogs and view.
Public Class Module1Tests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own random temporary folder
    ''' for its model file and .f06.
    ''' </summary>
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Private ReadOnly output As New IO.StringWriter()
    ''' <summary>
    ''' Captured before the constructor redirects the console, so that Dispose can put the real
    ''' writer back.
    ''' </summary>
    Private ReadOnly standardOut As IO.TextWriter = Console.Out

    Public Sub New()
        IO.Directory.CreateDirectory(folder)
        IO.File.WriteAllLines(IO.Path.Combine(folder, "model.txt"), {"101", "102", "103", "1003"})
        ' The variable is process-wide, and the stub GetObject reads it on each call, so every
        ' model built during a test comes from this four-element file.
        Environment.SetEnvironmentVariable("FEMAP_MODEL", IO.Path.Combine(folder, "model.txt"))
        ' Redirected so the assertions can read what the dialogs, message boxes and view write.
        Console.SetOut(output)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Console.SetOut(standardOut)
        ' Recursive, so it also removes any run.f06 that the test wrote.
        IO.Directory.Delete(folder, True)
    End Sub

    ''' <summary>Writes an .f06 of the solver's banner, then the lines.</summary>
    Private Function F06(solver As String, ParamArray lines As String()) As String
        Dim path As String = IO.Path.Combine(folder, "run.f06")
        ' The third banner line holds the spaced solver name, so "N X" gives "   * * N X  N a s t
        ' r a n * *". Every call overwrites the same run.f06.
        IO.File.WriteAllLines(path, {"   * * * * * * *", "   * * * * * * *", "   * * " & solver & "  N a s t r a n * *"}.Concat(lines))
        Return path
    End Function

    Private Function Parse(path As String) As Integer
        ' Calls parse directly with a freshly read model, which skips the file dialog. Each model
        ' starts with no groups, so a new group gets ID 1.
        Return Module1.parse(path, CType(femap.GetObject(, "femap.model"), femap.model))
    End Function

    <Fact>
    Public Sub NxListingGoesIntoNewGroup()
        ' The path becomes the console's input, which the stub's feFileGetName reads as the
        ' dialog's answer. Rows 101, 102 and 1003 are flagged, and the page break ends the
        ' listing.
        Console.SetIn(New IO.StringReader(F06("N X", "TOLERANCE LIMITS  MIN  MAX", "ELEMENT TYPE ID",
                                                    "CQUAD4 101 0.2", "CQUAD4 102 0.2", "CBAR 1003 -0.17", "1  PAGE 3")))
        Module1.Main()
        ' The stub view writes elements from a SortedSet, so they appear in ascending order.
        Assert.Contains("Group 1 ""Bad Elements from .F06"": 101, 102, 1003", output.ToString())
        Assert.Contains("There were 3 elements added to a new group", output.ToString())
    End Sub

    <Fact>
    Public Sub MscListingGoesIntoNewGroup()
        ' The MSC rows carry the element ID after the type, here 101 and 103. There is no page
        ' break, so the listing runs to the end of the file.
        Assert.Equal(1, Parse(F06("M S C", "TEST THRESHOLD", "ELEMENT ELEMENT", "TYPE ID", "*  934  QUAD4  101  CTRIA3  ABNORMAL", "*  937  HEX8  103  SOLID-FAILURE")))
        Assert.Contains("Group 1 ""Bad Elements from .F06"": 101, 103", output.ToString())
        Assert.Contains("There were 2 elements added to a new group", output.ToString())
    End Sub

    <Fact>
    Public Sub EmptyAnswerDoesNothing()
        ' ReadLine on an empty reader returns Nothing, which the stub turns into an empty name,
        ' the cancel case.
        Console.SetIn(New IO.StringReader(""))
        Module1.Main()
        ' Only the prompt, which ends no line, is written.
        Assert.DoesNotContain(vbLf, output.ToString())
    End Sub

    <Fact>
    Public Sub MissingFileIsReported()
        Assert.Equal(-1, Parse(IO.Path.Combine(folder, "none.f06")))
        Assert.Contains("That .f06 file does not exist", output.ToString())
    End Sub

    <Fact>
    Public Sub ElementNotInModelIsReported()
        ' Element 999 is not among 101, 102, 103 and 1003. The test expects -1 and no stored group
        ' for the view to write.
        Assert.Equal(-1, Parse(F06("N X", "TOLERANCE LIMITS", "ELEMENT TYPE ID", "CQUAD4 101", "CQUAD4 999")))
        Assert.Contains("An element from the .f06 wasn't in the FEM", output.ToString())
        Assert.DoesNotContain("Group", output.ToString())
    End Sub

    <Fact>
    Public Sub FileWithNothingFlaggedIsReported()
        ' The file has no listing header at all, yet the test still expects 1.
        Assert.Equal(1, Parse(F06("N X", "NO ELEMENTS EXCEED THE TOLERANCES")))
        Assert.Contains("There were no elements found in that .f06", output.ToString())
    End Sub

    ' The solver's banner picks the layout; its header may have one extra line, not two.
    <Theory>
    <InlineData("N X", "TOLERANCE LIMITS|MIN MAX|ELEMENT TYPE ID|CQUAD4 102", True)>
    <InlineData("N X", "TOLERANCE LIMITS|MIN MAX|MIN MAX|ELEMENT TYPE ID|CQUAD4 102", False)>
    <InlineData("N X", "TEST THRESHOLD|ELEMENT ELEMENT|TYPE ID|CQUAD4 102", False)>
    <InlineData("M S C", "TEST THRESHOLD|RATIO|ELEMENT ELEMENT|TYPE ID|* 934 QUAD4 102", True)>
    <InlineData("M S C", "TEST THRESHOLD|RATIO|RATIO|ELEMENT ELEMENT|TYPE ID|* 934 QUAD4 102", False)>
    <InlineData("M S C", "TOLERANCE LIMITS|ELEMENT TYPE ID|* 934 QUAD4 102", False)>
    Public Sub HeaderStartsListing(solver As String, header As String, listed As Boolean)
        ' Each "|" becomes a line break, and a page break is appended after the last row.
        Parse(F06(solver, header.Split("|"c).Concat({"1  PAGE 3"}).ToArray()))
        ' When listed is False, the success message must be absent.
        Assert.Equal(listed, output.ToString().Contains("There were 1 elements added to a new group"))
    End Sub

    ' A row with no element ID, blank or not a number, is no element and is skipped.
    <Theory>
    <InlineData("")>
    <InlineData("CQUAD4 ABNORMAL")>
    Public Sub RowWithoutElementIdIsSkipped(row As String)
        ' The bad row sits between the header and element 101. Only 101 is expected to count.
        Assert.Equal(1, Parse(F06("N X", "TOLERANCE LIMITS", "ELEMENT TYPE ID", row, "CQUAD4 101", "1  PAGE 3")))
        Assert.Contains("There were 1 elements added to a new group", output.ToString())
    End Sub

    ' Element 999 is not in the model, so reading it would fail the run.
    <Theory>
    <InlineData("1  PAGE 3")>
    <InlineData("*** USER INFORMATION MESSAGE|END OF MESSAGES")>
    <InlineData("1  PAGE 3|E L E M E N T   G E O M E T R Y   T E S T   R E S U L T S   S U M M A R Y|TOLERANCE LIMITS|ELEMENT TYPE ID")>
    Public Sub ListingEndsAtPageBreakMessageOrSummary(ending As String)
        ' In the third case, the summary title is followed by a fresh header, yet 999 must still
        ' not be read.
        Dim lines = {"TOLERANCE LIMITS", "ELEMENT TYPE ID", "CQUAD4 101"}.Concat(ending.Split("|"c)).Concat({"CQUAD4 999"})
        Assert.Equal(1, Parse(F06("N X", lines.ToArray())))
        Assert.Contains("There were 1 elements added to a new group", output.ToString())
    End Sub

End Class
