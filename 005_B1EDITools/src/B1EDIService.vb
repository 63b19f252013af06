Imports System.ServiceProcess

''' <summary>
''' The "B1-EDI" service that frmMaster starts, stops and watches. Its timer runs the scheduled
''' cycle: DoEDIJob, then the base-reference imports and the file transfers, in service mode
''' (each definition decides through its ExecutionProperties whether it is due).
''' Windows runs it as a service; Mono runs it with mono-service.
''' </summary>
Public Class B1EDIService
    Inherits ServiceBase

    ' A scheduled time is given to the minute, so a cycle starts every minute. After a failed
    ' cycle the next one waits 2 minutes, as the error mail announces.
    Private Const CyclePause As Integer = 60000
    Private Const RestartPause As Integer = 120000

    Private WithEvents tCycle As New System.Timers.Timer(1000) With {.AutoReset = False}
    Private ReadOnly CycleLock As New Object
    Private Stopping As Boolean

    Public Sub New()
        ServiceName = AppName
    End Sub

    Public Shared Sub Main()
        ServiceBase.Run(New B1EDIService)
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        Stopping = False
        ServiceLog("Le service " & AppName & " a démarré.")
        tCycle.Start()
    End Sub

    Protected Overrides Sub OnStop()
        Stopping = True
        tCycle.Stop()
        ' A running cycle is let to end, so no definition is left half done.
        SyncLock CycleLock
        End SyncLock
        ServiceLog("Le service " & AppName & " s'est arrêté.")
    End Sub

    Private Sub tCycle_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tCycle.Elapsed
        Dim lOK As Boolean = True
        SyncLock CycleLock
            If Stopping Then Exit Sub
            Try
                ' The controller holds the lock while it runs a job by hand: this cycle is skipped.
                If IsInExecutionConcurrent() Then
                    Add_ServiceLogs("Cycle ignoré : une exécution est en cours dans le contrôleur.", False)
                Else
                    SetActionStatus(True)
                    Try
                        Add_ServiceLogs("Début du cycle", False)
                        lOK = DoEDIJob(False)
                        DoImportsBaseRef(False)
                        DoFilesTransferts(False)
                        Add_ServiceLogs("Fin du cycle", False)
                    Finally
                        SetActionStatus(False)
                    End Try
                End If
            Catch ex As Exception
                lOK = False
                ServiceLog("Le cycle du service a généré une exception : " & ex.Message & ex.StackTrace, EventLogEntryType.Error)
            End Try
            If Not Stopping Then
                tCycle.Interval = If(lOK, CyclePause, RestartPause)
                tCycle.Start()
            End If
        End SyncLock
    End Sub

    ' AddLog, and the daily file of Add_ServiceLogs; a log that can't be written never stops the service.
    Private Sub ServiceLog(ByVal pStr As String, Optional ByVal TypeLog As EventLogEntryType = EventLogEntryType.Information)
        Add_ServiceLogs(pStr, False)
        Try
            AddLog(pStr, TypeLog)
        Catch ex As Exception
        End Try
    End Sub
End Class
