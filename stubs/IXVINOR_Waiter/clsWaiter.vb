' Stand-in for IXVINOR_Waiter, the maker's "please wait" window: clsWaiter shows a small borderless window with
' a message while the caller works.
' - The window runs on a thread of its own, so it stays painted while the caller's thread is busy.
' - Show(message, position): position is two letters, vertical then horizontal: T/H (top), C (centre),
'   B (bottom); L/G (left), C (centre), R/D (right). "CC" centres it on the screen. Showing again only
'   changes the message and position.
' - A waiter that can't open a window (no display) lets the caller's work go on without one.
Imports System.Drawing
Imports System.Threading
Imports System.Windows.Forms

Public Class clsWaiter

    Private mForm As WaiterForm
    Private mThread As Thread
    Private ReadOnly mLock As New Object

    ''' <summary>Opens the window with pMessage, or changes the message of the open one.</summary>
    Public Sub Show(ByVal pMessage As String, Optional ByVal pPosition As String = "CC")
        SyncLock mLock
            If mForm Is Nothing OrElse mForm.IsDisposed Then
                Dim lReady As New ManualResetEvent(False)
                mThread = New Thread(Sub()
                                         Try
                                             Dim lForm As New WaiterForm(pMessage, pPosition)
                                             AddHandler lForm.Shown, Sub() lReady.Set()
                                             mForm = lForm
                                             Application.Run(lForm)
                                         Catch ex As Exception
                                             mForm = Nothing
                                         Finally
                                             lReady.Set()
                                         End Try
                                     End Sub)
                mThread.IsBackground = True
                mThread.SetApartmentState(ApartmentState.STA)
                mThread.Start()
                lReady.WaitOne(5000)
            Else
                OnForm(Sub(f) f.SetText(pMessage, pPosition))
            End If
        End SyncLock
    End Sub

    ''' <summary>Changes the message of the open window.</summary>
    Public Sub SetMessage(ByVal pMessage As String)
        OnForm(Sub(f) f.SetText(pMessage, Nothing))
    End Sub

    ''' <summary>Closes the window.</summary>
    Public Sub Close()
        SyncLock mLock
            OnForm(Sub(f) f.Close())
            mForm = Nothing
        End SyncLock
    End Sub

    Private Sub OnForm(ByVal pAction As Action(Of WaiterForm))
        Dim lForm As WaiterForm = mForm
        If lForm Is Nothing Then Exit Sub
        Try
            If lForm.IsDisposed OrElse Not lForm.IsHandleCreated Then Exit Sub
            lForm.Invoke(pAction, lForm)
        Catch ex As ObjectDisposedException
        Catch ex As InvalidOperationException
        End Try
    End Sub

    Private Class WaiterForm
        Inherits Form

        Private ReadOnly mLabel As Label
        Private mPosition As String

        Public Sub New(ByVal pMessage As String, ByVal pPosition As String)
            FormBorderStyle = FormBorderStyle.FixedSingle
            ControlBox = False
            ShowInTaskbar = False
            TopMost = True
            StartPosition = FormStartPosition.Manual
            Text = ""
            BackColor = Color.White
            ClientSize = New Size(360, 110)
            mLabel = New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter,
                                     .Font = New Font(SystemFonts.MessageBoxFont.FontFamily, 10.0F), .Padding = New Padding(10)}
            Controls.Add(mLabel)
            SetText(pMessage, pPosition)
        End Sub

        Public Sub SetText(ByVal pMessage As String, ByVal pPosition As String)
            mLabel.Text = If(pMessage, "")
            Dim lNeeded As Size = TextRenderer.MeasureText(mLabel.Text, mLabel.Font)
            ClientSize = New Size(Math.Max(360, lNeeded.Width + 40), Math.Max(110, lNeeded.Height + 40))
            If pPosition IsNot Nothing Then mPosition = pPosition.ToUpper()
            Place()
            mLabel.Refresh()
        End Sub

        Private Sub Place()
            Dim lArea As Rectangle = Screen.PrimaryScreen.WorkingArea
            Dim lPos As String = If(mPosition, "CC").PadRight(2, "C"c)
            Dim x As Integer = lArea.Left + (lArea.Width - Width) \ 2
            Dim y As Integer = lArea.Top + (lArea.Height - Height) \ 2
            Select Case lPos(0)
                Case "T"c, "H"c : y = lArea.Top
                Case "B"c : y = lArea.Bottom - Height
            End Select
            Select Case lPos(1)
                Case "L"c, "G"c : x = lArea.Left
                Case "R"c, "D"c : x = lArea.Right - Width
            End Select
            Location = New Point(x, y)
        End Sub
    End Class

End Class
