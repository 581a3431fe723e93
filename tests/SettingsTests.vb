''' <summary>
''' Settings and definitions read through z0property, and the debug log.
''' </summary>
Public Class SettingsTests
    <Fact> Sub GetStringReadsTheSettingsFileNamedByAppIni()
        Dim prop As New z0property
        Dim value As String = Nothing
        NewReport(extra:="; rptsize=commented" & vbLf & "  RptSize =  max  ")

        ' CONFIG finds [config]; the ";" line is skipped, and RptSize matches rptsize, its value
        ' trimmed of blanks.
        Assert.True(prop.getString("CONFIG", "rptfileext", value))
        Assert.Equal("xlsx", value)
        Assert.True(prop.getString("config", "rptsize", value))
        Assert.Equal("max", value)
    End Sub

    <Fact> Sub MissingKeyFailsOnlyWhenAskedTo()
        Dim prop As New z0property
        Dim value As String = "old"
        NewReport()

        ' By default a missing key fails and names itself in the error; with the default "" and
        ' False, the call succeeds and sets value to "", replacing old.
        Assert.False(prop.getString("config", "nosuchkey", value))
        Assert.Contains("nosuchkey", prop.GetLastError())
        Assert.True(prop.getString("config", "nosuchkey", value, "", False))
        Assert.Equal("", value)
    End Sub

    <Fact> Sub GetDefRangeSplitsTheRange()
        Dim rep As New z0report
        Dim inf As New z0repInfo
        Dim r1, c1, r2, c2 As Integer
        NewReport()
        File.WriteAllText("T01.def", "[name]" & vbLf & "area=3,1,10,8" & vbLf)

        Assert.True(rep.initReport(inf, "T01"))
        ' The value 3,1,10,8 splits in order into r1, c1, r2 and c2.
        Assert.True(rep.getDefRange(inf, "name", "area", r1, c1, r2, c2))
        Assert.Equal({3, 1, 10, 8}, {r1, c1, r2, c2})
    End Sub

    <Theory>
    <InlineData("1", XLReferenceStyle.R1C1)>
    <InlineData("0", XLReferenceStyle.A1)>
    Sub RptRefModeSetsTheReferenceStyle(ByVal mode As String, ByVal style As XLReferenceStyle)
        NewReport(extra:="rptrefmode=" & mode)

        ' rptrefmode 1 saves the workbook in R1C1 style, and 0 saves it in A1 style.
        Assert.Null(Run(Page("putcell(1,1,x)")))
        Assert.Equal(style, Sheet().Workbook.ReferenceStyle)
    End Sub

    <Fact> Sub MissingTemplateIsLogged()
        NewReport(extra:="debuglogfile=debug.log")
        ' With the template gone, opening it fails, so Run returns an error.
        File.Delete("T01.xlsx")

        Assert.NotNull(Run(Page("putcell(1,1,x)")))
        ' z0xls.sOpenFile records the failure and returns False; z0report adds no line of its own.
        Assert.Matches("(?m)^\d{4}/\d\d/\d\d \d\d:\d\d:\d\d ERROR,sOpenFile,.*T01\.xlsx", File.ReadAllText("debug.log"))
    End Sub
End Class
