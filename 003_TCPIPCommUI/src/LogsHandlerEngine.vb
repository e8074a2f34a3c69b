' Buffers log messages from any thread and writes them out in batches on a timer thread, through
' one shared instance from GetInstance. AddLogMessage appends under a lock and starts a 150 ms
' timer. When the timer fires, it stops, the buffer is moved into a local list and cleared, and
' each entry is written to Trace. Each entry is also raised as LogMessageArrived unless its
' application id is LOCALENGINE.
Option Strict On
Option Explicit On

Imports TcpIpComLogic
Imports System.Timers

Public Class LogsHandlerEngine

    Public Delegate Sub LogMessageArrivedEventHandler(whatMsg As ClientLogMessageInfo)

    Private Shared prvInstance As LogsHandlerEngine

    Private prvLogs As New List(Of ClientLogMessageInfo)

    Private WithEvents prvTimer As Timers.Timer
    Private prvListener As System.Diagnostics.TextWriterTraceListener

    Private Sub New()
        prvTimer = New Timers.Timer
        prvTimer.Interval = 150
        prvTimer.Stop()

        If ConfigFactory.GetInstance.SaveLogsToFile = True Then
            prvListener = New System.Diagnostics.TextWriterTraceListener(ConfigFactory.GetInstance.GetLogsFileFullPath)

            Trace.Listeners.Add(prvListener)
        End If
    End Sub

    Public Shared Function GetInstance() As LogsHandlerEngine
        If prvInstance Is Nothing Then
            prvInstance = New LogsHandlerEngine
        End If

        Return prvInstance
    End Function

    Public Event LogMessageArrived As LogMessageArrivedEventHandler

    Public Sub AddLogMessage(whatLog As ClientLogMessageInfo)
        SyncLock prvLogs
            prvLogs.Add(whatLog)
        End SyncLock

        If prvTimer.Enabled = False Then
            prvTimer.Start()
        End If
    End Sub

    Private Sub LogMessage(whatLog As ClientLogMessageInfo)
        Trace.WriteLine(whatLog.GetOutputForTrace)
        Trace.Flush()
        ' Case and surrounding spaces are ignored, so an id of " localEngine " is traced but not
        ' raised.
        If whatLog.GetApplicationId.Trim.ToUpper.CompareTo("LOCALENGINE") <> 0 Then
            RaiseEvent LogMessageArrived(whatLog)
        End If
    End Sub

    Private Sub prvTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles prvTimer.Elapsed
        Dim lclLogsToProcess As New List(Of ClientLogMessageInfo)

        SyncLock prvTimer
            prvTimer.Stop()
        End SyncLock

        ' Copying and clearing under the lock keeps producers blocked only briefly; anything added
        ' after the clear waits for the next tick.
        SyncLock prvLogs
            lclLogsToProcess.AddRange(prvLogs)
            prvLogs.Clear()
        End SyncLock

        For Each lclLog As ClientLogMessageInfo In lclLogsToProcess
            LogMessage(lclLog)
        Next
    End Sub

End Class
