' Polls on a BackgroundWorker thread every 500 ms whether a window of class TfrmMain or a window
' titled "SelectedInfo" is active, and raises HidingStatusChanged only when the combined answer
' differs from the last one reported. Each pass also raises ProfilerClosed if no "dvdpro" process
' exists. StopWatching only sets a flag that the loop checks at the top of each pass. Both events
' are raised on the worker thread.
Imports AutoIt
Imports System.Diagnostics
Imports System.ComponentModel

Public Class clsWindowWatcher

    Public Event HidingStatusChanged(ByVal NeedsHiding As Boolean)
    Public Event ProfilerClosed()

    Private m_Done As Boolean
    Private WithEvents m_Bgw As BackgroundWorker
    Private Const cClass As String = "[Class:TfrmMain]"
    Private Const cCover As String = "[Class:TfrmImagePreview]"
    Private IsHidden As Boolean

    Public Sub StartWatching()

        m_Done = False
        m_Bgw = New BackgroundWorker
        m_Bgw.RunWorkerAsync()
        DebugMe("Started")

    End Sub

    Public Sub StopWatching()

        m_Done = True

    End Sub

    Private Sub DebugMe(ByVal Text As String)
#If DEBUG Then
        Debug.Print(Text)
#End If
    End Sub

    Private Sub m_Bgw_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles m_Bgw.DoWork

        Dim ProfilerActive As Boolean
        Dim SelInfoWindowActive As Boolean
        Dim NeedsHiding As Boolean
        Do Until m_Done

            ProfilerActive = AutoItX.WinActive(cClass, "") <> 0
            SelInfoWindowActive = AutoItX.WinActive("SelectedInfo", "") <> 0
            NeedsHiding = Not (ProfilerActive Or SelInfoWindowActive)

            ' IsHidden starts False, so the first pass with neither window active reports True;
            ' later passes report only changes.
            If NeedsHiding <> IsHidden Then

                RaiseEvent HidingStatusChanged(NeedsHiding)
                IsHidden = NeedsHiding

            End If

            If Not ProfilerRunning() Then

                ' Nothing clears this condition, so the event repeats every pass until
                ' StopWatching is called.
                RaiseEvent ProfilerClosed()

            End If

            AutoItX.Sleep(500)

        Loop

    End Sub

    Private Function ProfilerRunning() As Boolean

        Return Process.GetProcessesByName("dvdpro").Length > 0

    End Function

    Private Sub m_Bgw_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_Bgw.RunWorkerCompleted

        ' Dropped so that the next StartWatching builds a fresh worker.
        m_Bgw = Nothing
        DebugMe("Stopped")

    End Sub

End Class
