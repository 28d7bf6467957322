' The 002 window run as the installer runs it, under Mono on the test's X display, with
' copies of /bin/sleep named winshop, fiserv and servicefp standing in for the watched programs.
Public Class KillFiServTests
    Implements IDisposable

    Private ReadOnly m_Folder As String = Path.Combine(Path.GetTempPath(), "killfiserv-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_Started As New List(Of Process)

    Private Function StartProcess(f_Program As String, f_Arguments As String) As Process
        Dim Info As New ProcessStartInfo(f_Program, f_Arguments)
        Info.UseShellExecute = False
        Dim Started As Process = Process.Start(Info)
        m_Started.Add(Started)
        Return Started
    End Function

    Private Function StartStandIn(f_Name As String) As Process
        Directory.CreateDirectory(m_Folder)
        Dim Copy As String = Path.Combine(m_Folder, f_Name)
        File.Copy("/bin/sleep", Copy)
        Return StartProcess(Copy, "60")
    End Function

    Private Function StartWindow() As Process
        Return StartProcess("mono", """" & GetType(InnoSetup_KillFiServ.frmHlavne).Assembly.Location & """")
    End Function

    <Fact>
    Public Sub WaitsForWinshopThenEndsFiServAndServiceWithCodeZero()
        Dim Winshop As Process = StartStandIn("winshop")
        Dim FiServ As Process = StartStandIn("fiserv")
        Dim Servis As Process = StartStandIn("servicefp")
        Dim Window As Process = StartWindow()

        ' While winshop runs the window waits and ends nothing.
        Assert.False(Window.WaitForExit(2000))
        Assert.False(FiServ.HasExited)
        Assert.False(Servis.HasExited)

        Winshop.Kill()
        Winshop.WaitForExit()
        Assert.True(Window.WaitForExit(15000))
        Assert.Equal(0, Window.ExitCode)
        Assert.True(FiServ.HasExited)
        Assert.True(Servis.HasExited)
    End Sub

    <Fact>
    Public Sub PrerusitClosesWithCodeMinusOne()
        StartStandIn("winshop")
        Dim Window As Process = StartWindow()

        ' Clicks the button near the lower right corner of the window.
        Dim Click As Process = StartProcess("bash", "-c 'eval $(xdotool search --sync --name ""^InnoSetup - Kill FiServ$"" getwindowgeometry --shell); " &
                                            "xdotool mousemove --window $WINDOW $((WIDTH-40)) $((HEIGHT-18)) click 1'")
        Assert.True(Click.WaitForExit(15000))
        Assert.True(Window.WaitForExit(15000))
        ' -1 is 255 as the exit status of a process here.
        Assert.Equal(255, Window.ExitCode And &HFF)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Started As Process In m_Started
            If Not Started.HasExited Then Started.Kill()
            Started.WaitForExit()
        Next
        If Directory.Exists(m_Folder) Then Directory.Delete(m_Folder, True)
    End Sub
End Class
