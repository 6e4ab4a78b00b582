''' <summary>
''' Runs the built EXE under its own file name against the stand-in database (ODBCINI) and
''' presses OK on each dialog it shows on DISPLAY.
''' </summary>
Public Class HolidayTests
    ''' <summary>
    ''' Uses the same data source name as clsDB, so these helpers read and write the same tables the
    ''' program under test works on.
    ''' </summary>
    Private Const Login As String = "DSN=ReUpdateHoliday;UID=APP_DB;PWD=YOUR_DB_PASSWORD"

    ''' <summary>
    ''' Opens a separate connection for each call and binds values by position to the ? markers;
    ''' Nothing becomes DBNull, so that column gets NULL.
    ''' </summary>
    Private Shared Sub Exec(strSQL As String, ParamArray values() As Object)
        Using con As New OdbcConnection(Login), cmd As New OdbcCommand(strSQL, con)
            For Each v In values
                cmd.Parameters.AddWithValue("", If(v, DBNull.Value))
            Next
            con.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Flattens MstHoliday into one string, with columns joined by commas and rows by " | ", so a
    ''' test can compare the whole table with one Assert.Equal.
    ''' </summary>
    Private Shared Function Holidays() As String
        Dim rows As New List(Of String)
        ' The ORDER BY keeps the row order fixed. The last column shows only whether ModDate is
        ' set, not its value. NULL cells turn into empty text, so a row with no Day reads
        ' "7,,3,...".
        Using con As New OdbcConnection(Login), cmd As New OdbcCommand(
            "SELECT Month, Day, Week, DayOfTheWeek, HolidayName, PCNAME, DEL_FLG, ModDate IS NOT NULL FROM MstHoliday ORDER BY Month, Day, Week, DEL_FLG", con)
            con.Open()
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    Dim cells(dr.FieldCount - 1) As Object
                    dr.GetValues(cells)
                    rows.Add(String.Join(",", cells))
                End While
            End Using
        End Using
        Return String.Join(" | ", rows)
    End Function

    ''' <summary>
    ''' Empties both tables and then inserts each row. Each row array must hold six values in the
    ''' column order of the INSERT. Called with no rows, it leaves both tables empty.
    ''' </summary>
    Private Shared Sub Reset(ParamArray rows()() As Object)
        Exec("DELETE FROM MstHoliday")
        Exec("DELETE FROM MstCollectKind")
        For Each r In rows
            Exec("INSERT INTO MstHoliday (Month, Day, Week, DayOfTheWeek, HolidayName, DEL_FLG) VALUES (?, ?, ?, ?, ?, ?)", r)
        Next
    End Sub

    Private Shared Function Xdotool(args As String) As String
        ' Standard output is read to the end before WaitForExit, so a full pipe cannot stall the
        ' child. A search that finds no window returns "".
        Using p = Process.Start(New ProcessStartInfo("xdotool", args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim output = p.StandardOutput.ReadToEnd().Trim()
            p.WaitForExit()
            Return output
        End Using
    End Function

    ''' <summary>Runs the EXE as exeName; returns the dialogs it showed. It must end with 0.</summary>
    Private Shared Function RunAs(exeName As String, Optional odbcIni As String = Nothing) As Integer
        Dim dir = IO.Path.Combine(IO.Path.GetTempPath(), "holiday-run")
        IO.Directory.CreateDirectory(dir)
        Dim exe = IO.Path.Combine(dir, exeName)
        ' Copies the built assembly under exeName, because the program is run under that file
        ' name. Overwriting lets repeated runs reuse the same folder.
        IO.File.Copy(GetType(clsDB).Assembly.Location, exe, True)
        Dim info As New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False}
        ' Without odbcIni, the child inherits the test's own ODBCINI.
        If odbcIni IsNot Nothing Then info.EnvironmentVariables("ODBCINI") = odbcIni
        Dim dialogs = 0
        Dim deadline = Now.AddSeconds(60)
        Using p = Process.Start(info)
            ' Polls every 200 ms. Each window titled exactly OK is counted once, then clicked
            ' until it closes or the process ends. If a different OK window replaces it, the inner
            ' loop exits and the next outer pass counts that one.
            While Not p.WaitForExit(200)
                Assert.True(Now < deadline, "the program did not end")
                Dim id = Xdotool("search --name ^OK$")
                If id = "" Then Continue While
                dialogs += 1
                Do
                    Xdotool("mousemove --window " & id & " 5 5 click 1")
                    Assert.True(Now < deadline, "the dialog did not close")
                Loop Until p.WaitForExit(200) OrElse Xdotool("search --name ^OK$") <> id
            End While
            Assert.Equal(0, p.ExitCode)
        End Using
        Return dialogs
    End Function

    <Fact>
    Public Sub ForwardMovesThe2019DaysTo2020()
        Reset({7, Nothing, 3, 2, "海の日", 0}, {10, Nothing, 2, 2, "体育の日", 0}, {8, 11, Nothing, Nothing, "山の日", 0},
              {10, 22, Nothing, Nothing, "即位礼正殿の儀", 0}, {7, Nothing, 3, 2, "海の日", 1})
        Assert.Equal(1, RunAs("UpdateHoliday2020.exe"))
        Assert.Equal("7,,3,2,海の日,,1,0 | 7,23,,,海の日,UpdateHoliday2020_Tool,0,1 | 7,24,,,スポーツの日,UpdateHoliday2020_Tool,0,1 | " &
                     "8,10,,,山の日,UpdateHoliday2020_Tool,0,1 | 10,22,,,即位礼正殿の儀,UpdateHoliday2020_Tool,1,1", Holidays())
    End Sub

    <Fact>
    Public Sub ReversePutsThe2021DaysBack()
        Reset({7, 22, Nothing, Nothing, "海の日", 0}, {7, 23, Nothing, Nothing, "スポーツの日", 0}, {8, 8, Nothing, Nothing, "山の日", 0},
              {10, 22, Nothing, Nothing, "即位礼正殿の儀", 0})
        Assert.Equal(1, RunAs("ReUpdateHoliday.exe"))
        Assert.Equal("7,,3,2,海の日,ReUpdateHoliday_Tool,0,1 | 8,11,,,山の日,ReUpdateHoliday_Tool,0,1 | " &
                     "10,,2,2,スポーツの日,ReUpdateHoliday_Tool,0,1 | 10,22,,,即位礼正殿の儀,UpdateHoliday2020_Tool,1,1", Holidays())
    End Sub

    <Fact>
    Public Sub CollectKindFrom20220520OnBringsTheWarning()
        ' Each case holds ManegementYM, SeikyuSime, DEL_FLG and the expected number of dialogs.
        ' Cases expecting 2 show the warning as well as the usual single dialog.
        For Each c In {({202205, 20, 0, 2}), ({202205, 19, 0, 1}), ({202204, 31, 0, 1}), ({202206, 1, 0, 2}), ({202206, 1, 1, 1})}
            Reset()
            Exec("INSERT INTO MstCollectKind (ManegementYM, SeikyuSime, DEL_FLG) VALUES (?, ?, ?)", c(0), c(1), c(2))
            Assert.True(c(3) = RunAs("ReUpdateHoliday.exe"), String.Join(",", c))
        Next
    End Sub

    <Fact>
    Public Sub FailureShowsTheErrorAndEndsNormally()
        Reset({7, Nothing, 3, 2, "海の日", 0})
        Dim before = Holidays()
        Dim ini = IO.Path.Combine(IO.Path.GetTempPath(), "holiday-missing.ini")
        ' Points a copy of the ODBC settings at a database that does not exist, so the program's
        ' connection fails. The test expects just the error dialog and an unchanged table.
        IO.File.WriteAllText(ini, IO.File.ReadAllText(Environment.GetEnvironmentVariable("ODBCINI")).Replace("Database=HOLIDAY", "Database=NO_SUCH_DB"))
        Assert.Equal(1, RunAs("UpdateHoliday2020.exe", ini))
        Assert.Equal(before, Holidays())
    End Sub
End Class
