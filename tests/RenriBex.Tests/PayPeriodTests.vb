Public Class PayPeriodTests

    ' Pay periods run from the 1st to the 15th and from the 16th to the month's end; the functions
    ' give the bounds of the last period completed before the date.
    <Theory>
    <InlineData("2024-03-20", "2024-03-01", "2024-03-15")>
    <InlineData("2024-03-10", "2024-02-16", "2024-02-29")>
    <InlineData("2023-03-10", "2023-02-16", "2023-02-28")>
    <InlineData("2023-01-05", "2022-12-16", "2022-12-31")>
    <InlineData("2024-05-15", "2024-04-16", "2024-04-30")>
    <InlineData("2024-07-16", "2024-07-01", "2024-07-15")>
    Public Sub PayPeriodBoundsOfTheLastCompletedPeriod(subject As String, first As String, last As String)
        Dim pf As New PFDataSystem
        Dim subjectDate = Date.Parse(subject, Globalization.CultureInfo.InvariantCulture)

        Assert.Equal(Date.Parse(first, Globalization.CultureInfo.InvariantCulture), pf.GetFirstDateOfPayPeriod(subjectDate))
        Assert.Equal(Date.Parse(last, Globalization.CultureInfo.InvariantCulture), pf.GetLastDateOfPayPeriod(subjectDate))
    End Sub

    <Fact>
    Public Sub LeapYearsFollowTheGregorianRule()
        Dim pf As New PFDataSystem

        Assert.True(pf.IsLeapYear(2024))
        Assert.True(pf.IsLeapYear(2000))
        Assert.False(pf.IsLeapYear(1900))
        Assert.False(pf.IsLeapYear(2023))
    End Sub

End Class
