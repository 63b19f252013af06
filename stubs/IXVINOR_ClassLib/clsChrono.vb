' Stand-in for the maker's helper library IXVINOR_ClassLib (also named MG2S_ClassLib), class clsChrono: a
' stopwatch the code uses to time the stages of a load or an import (its ValueSeconds go into the logs).
' ValueSeconds is the time since the start, not since the last reading. With fDisplayMessageBox the elapsed
' time is also shown when the chrono stops: written to the trace output (Debug / Trace listeners), not in a
' modal box, so that an unattended job is never held by it.

Public Class clsChrono
    Private ReadOnly _watch As New Stopwatch()
    Private ReadOnly _active As Boolean
    Private ReadOnly _display As Boolean

    ''' <summary>fActivate (default True): the chrono runs (from now); when False it measures nothing and reads 0.</summary>
    Public Sub New(Optional ByVal fActivate As Boolean = True, Optional ByVal fDisplayMessageBox As Boolean = False)
        _active = fActivate
        _display = fDisplayMessageBox
        If _active Then _watch.Start()
    End Sub

    ''' <summary>Starts again from zero.</summary>
    Public Sub Start()
        If _active Then _watch.Restart()
    End Sub

    ''' <summary>Holds the time; Start begins again from zero.</summary>
    Public Sub Pause()
        _watch.Stop()
    End Sub

    ''' <summary>Stops the chrono (and shows the elapsed time when asked, see the file header).</summary>
    Public Sub [Stop]()
        _watch.Stop()
        If _active AndAlso _display Then Trace.WriteLine("clsChrono : " & ValueSeconds().ToString("0.000") & " s")
    End Sub

    ''' <summary>Seconds since the start.</summary>
    Public Function ValueSeconds() As Double
        If Not _active Then Return 0
        Return _watch.Elapsed.TotalSeconds
    End Function
End Class
