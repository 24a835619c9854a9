Imports Xunit

''' <summary>pdmOldDataCleanUp: the timed deletion of old AccessInfo rows.</summary>
<Collection("programs")>
Public Class CleanUpTests
    Implements IDisposable

    Public Sub New()
        ResetRegistry()
        ResetDatabase()
        ' A row on each side of the 12 months kept.
        Sql("INSERT INTO AccessInfo (dbDateTime, DocumentName, UU) VALUES ('" & Now.AddMonths(-12).AddDays(-1).ToString("yyyy-MM-dd HH:mm:ss") & "', 'old', 'u1');" &
            "INSERT INTO AccessInfo (dbDateTime, DocumentName, UU) VALUES ('" & Now.AddMonths(-12).AddDays(1).ToString("yyyy-MM-dd HH:mm:ss") & "', 'kept', 'u1');")
        SetReg(ServerKey, "RegTimerMonth", "12")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopAll()
    End Sub

    <Fact>
    Public Sub At_the_set_hour_it_deletes_the_rows_older_than_the_months_kept_and_compacts()
        SetReg(ServerKey, "RegTimerDay", "0")
        SetReg(ServerKey, "RegTimerTime", CStr(Now.Hour))
        Dim p = Start("pdmOldDataCleanUp", DayFirst)
        Assert.True(WaitFor(Function() Sql("SELECT DocumentName FROM AccessInfo") = "kept" AndAlso GetReg(ServerKey, "CleanUpworking") = "0", 30))
        Assert.False(IO.File.Exists(DBFile.Replace("pdmDatabase", "Compact_pdmDatabase")))
        Assert.False(p.HasExited)
    End Sub

    <Theory>
    <InlineData(False, True)>
    <InlineData(True, False)>
    Public Sub On_another_day_or_hour_it_deletes_nothing(otherDay As Boolean, otherHour As Boolean)
        SetReg(ServerKey, "RegTimerDay", CStr(If(otherDay, (Now.DayOfWeek + 1) Mod 7 + 1, Now.DayOfWeek + 1)))
        SetReg(ServerKey, "RegTimerTime", CStr(If(otherHour, (Now.Hour + 1) Mod 24, Now.Hour)))
        Start("pdmOldDataCleanUp")
        Threading.Thread.Sleep(6000)
        Assert.Equal("2", Sql("SELECT COUNT(*) FROM AccessInfo"))
        Assert.Equal("", GetReg(ServerKey, "CleanUpworking"))
    End Sub

    <Fact>
    Public Sub It_ends_on_its_request_leaving_it_0()
        SetReg(ServerKey, "CleanUpEndRequerst", "1")
        Assert.True(Start("pdmOldDataCleanUp").WaitForExit(20000))
        Assert.Equal("0", GetReg(ServerKey, "CleanUpEndRequerst"))
        Assert.Equal("2", Sql("SELECT COUNT(*) FROM AccessInfo"))
    End Sub
End Class
