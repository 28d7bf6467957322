' Waits for winshop to close and then stops fiserv and servicefp, showing each one's state in a
' label. A timer drives the loop: each tick scans processes through ProcesyVsetky and either
' closes the form with exit code 0 or restarts the timer. The cancel button closes with exit code
' -1.
Imports System.Security.Permissions

Public Class frmHlavne
    ''' <summary>
    ''' Stops at the first process whose lowercased name equals Nazov; with Ukoncit it kills only
    ''' that match, leaving any duplicates for later calls.
    ''' </summary>
    Private Function ProcesExistuje(ByVal Nazov As String, Optional ByVal Ukoncit As Boolean = False) As Boolean
        Dim aProc As Process
        ProcesExistuje = False
        For Each aProc In Process.GetProcesses
            Try
                If aProc.ProcessName.ToLower = Nazov.ToLower Then
                    If Ukoncit Then aProc.Kill()
                    ProcesExistuje = True
                    Exit For
                End If
            Catch ex As InvalidOperationException
                ' The process ended after GetProcesses listed it: it is skipped.
            End Try
        Next
    End Function

    Private Function ProcesyVsetky() As Boolean
        ProcesyVsetky = True
        If ProcesExistuje("winshop") Then
            lblWinSHOP.Text = "spustený - čaká sa na ukončenie"
            lblWinSHOP.ForeColor = Color.Red
            ProcesyVsetky = False
        Else
            lblWinSHOP.Text = "vypnutý"
            lblWinSHOP.ForeColor = Color.Green
        End If

        If ProcesExistuje("fiserv") Then
            lblFiServ.Text = "spustený"
            lblFiServ.ForeColor = Color.Red
            ' Kills fiserv only if winshop was absent; the result still becomes False, so a later
            ' tick confirms it is gone.
            If ProcesyVsetky Then Call ProcesExistuje("fiserv", True)
            ProcesyVsetky = False
        Else
            lblFiServ.Text = "vypnutý"
            lblFiServ.ForeColor = Color.Green
        End If

        If ProcesExistuje("servicefp") Then
            lblServis.Text = "spustený"
            lblServis.ForeColor = Color.Red
            ' Example: winshop absent, fiserv found and killed, so the flag is False and servicefp
            ' waits a tick.
            If ProcesyVsetky Then Call ProcesExistuje("servicefp", True)
            ProcesyVsetky = False
        Else
            lblServis.Text = "vypnutý"
            lblServis.ForeColor = Color.Green
        End If
    End Function

    Private Sub cmdKoniec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdKoniec.Click
        System.Environment.ExitCode = -1
        Me.Close()
    End Sub

    Private Sub frmHlavne_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        timStart.Start()
    End Sub

    Private Sub timStart_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timStart.Tick
        timStart.Stop()

        If ProcesyVsetky() Then
            System.Environment.ExitCode = 0
            Me.Close()
        Else
            timStart.Start()
        End If
    End Sub
End Class
