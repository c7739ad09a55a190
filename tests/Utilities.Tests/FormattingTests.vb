Imports System.Globalization
Imports System.Threading
Imports Utilities.Extensions
Imports Xunit

Public Class FormattingTests

    ''' <summary>
    ''' xUnit creates a new instance for each test, so en-US is set on the running thread before
    ''' every test. The month/day order and the "/" separator expected below depend on it.
    ''' </summary>
    Public Sub New()
        Thread.CurrentThread.CurrentCulture = CultureInfo.GetCultureInfo("en-US")
    End Sub

    <Fact>
    Public Sub AutoFormatDateReadsMacrosAndShortForms()
        Dim year = Date.Today.Year
        Assert.Equal(Date.Today.ToString("MM/dd/yyyy"), "t".AutoFormatDate())
        Assert.Equal(Date.Today.AddDays(-1).ToString("MM/dd/yyyy"), "Yesterday".AutoFormatDate())
        ' DayOfWeek counts Sunday as 0, so 1 - DayOfWeek moves to this week's Monday. On a
        ' Wednesday (3) that is AddDays(-2); on a Sunday it moves forward one day.
        Assert.Equal(Date.Today.AddDays(1 - Date.Today.DayOfWeek).ToString("MM/dd/yyyy"), "MON".AutoFormatDate())
        ' Four digits read as month and day in the current year. Six or eight digits add a two- or
        ' four-digit year, so 031626 gives 03/16/2026.
        Assert.Equal("03/16/" & year, "0316".AutoFormatDate())
        Assert.Equal("03/16/2026", "031626".AutoFormatDate())
        Assert.Equal("03/16/2026", "03162026".AutoFormatDate())
        Assert.Equal("03/16/2026", "3/16/2026".AutoFormatDate())
        Assert.Equal("03/16/2026", "03.16.26".AutoFormatDate())
        Assert.Equal("", "".AutoFormatDate())
        ' 1399 would be month 13, day 99, which is no date, so the result is empty just as for
        ' text.
        Assert.Equal("", "1399".AutoFormatDate())
        Assert.Equal("", "not a date".AutoFormatDate())
    End Sub

    <Fact>
    Public Sub SuffixedTakesTheTeensBeforeTheLastDigit()
        ' 11, 12, 13, 111 and 112 take "th" whatever their last digit. 0 and negative numbers come
        ' back with no suffix.
        Dim values = {1, 2, 3, 4, 11, 12, 13, 21, 22, 23, 111, 112, 0, -1}
        Assert.Equal({"1st", "2nd", "3rd", "4th", "11th", "12th", "13th", "21st", "22nd", "23rd", "111th", "112th", "0", "-1"},
                     values.Select(Function(value) value.Suffixed()))
    End Sub

    <Fact>
    Public Sub FullWordSuffixCoversOneToTwenty()
        Assert.Equal("First", 1.FullWordSuffix())
        Assert.Equal("Twelfth", 12.FullWordSuffix())
        Assert.Equal("Twentieth", 20.FullWordSuffix())
        ' Only 1 to 20 have a word form; 0 and 21 give an empty string.
        Assert.Equal("", 21.FullWordSuffix())
        Assert.Equal("", 0.FullWordSuffix())
    End Sub

    <Fact>
    Public Sub ReplaceTagsPadsToTheTagsWidth()
        Dim text = "Book [B:4], page [P], again [B:4], wide [P:2]"
        ' The result is not assigned, so ReplaceTags must change text through its first parameter.
        ' Both "B" and "[P]" match their bracketed tags, and every occurrence is replaced. A width
        ' after the colon pads with zeros, so "12" in [B:4] becomes 0012, while 12345 is longer
        ' than width 2 and stays whole.
        text.ReplaceTags("B", "12")
        text.ReplaceTags("[P]", "12345")
        Assert.Equal("Book 0012, page 12345, again 0012, wide 12345", text)
    End Sub

End Class
