Imports B1_EDI_Tools

''' <summary>
''' Dialog that edits one schedule (ExecutionProperties): either a run every N seconds, minutes or
''' hours, or a planned run at a time, once on a date, every day, every week on a weekday or every
''' month on a day. The schedule given to New is not changed: GetObjectData returns the edited copy.
''' </summary>
Public Class clsPlanifTools

    ' The schedule given to New (Nothing for a new one) and the one built when Valider is clicked.
    Private _Source As ExecutionProperties
    Private _Result As ExecutionProperties
    ' With pReadOnly True the schedule is only shown: nothing can be changed or validated.
    Private _ReadOnly As Boolean

    Public Sub New()
        Me.New(Nothing, False)
    End Sub

    Public Sub New(ByVal pExecProp As ExecutionProperties, ByVal pReadOnly As Boolean)
        InitializeComponent()
        _Source = pExecProp
        _ReadOnly = pReadOnly
    End Sub

    ''' <summary>
    ''' Shows the dialog; True when the user validated a schedule, which GetObjectData then returns.
    ''' </summary>
    Public Function ShowParamsWindows() As Boolean
        Return Me.ShowDialog() = DialogResult.OK
    End Function

    ''' <summary>
    ''' The validated schedule, or the one given to New while nothing was validated.
    ''' </summary>
    Public Function GetObjectData() As ExecutionProperties
        If _Result Is Nothing Then Return _Source
        Return _Result
    End Function

    Private Sub clsPlanifTools_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        cInterval.Text = "minutes"
        cPlanifName.Text = "chaque jour"
        tLastExec.Text = "Pas encore exécuté"

        If Not _Source Is Nothing Then
            With _Source
                If .ExecutionType = ExecutionProperties.Exec_Type.Planifié Then
                    crExecPlanif.Checked = True
                    If Not String.IsNullOrEmpty(.PlanifTime) Then tPlanifHeure.Text = .PlanifTime
                    ' The schedule name is set before the day, since choosing it refills the day list.
                    Select Case .ExecPlanifType
                        Case ExecutionProperties.Planif_Type.Une_fois
                            cPlanifName.Text = "une fois"
                            If TypeOf .ExecPlanifDay Is Date Then cPlanifUneFois_Date.Value = CDate(.ExecPlanifDay)
                        Case ExecutionProperties.Planif_Type.Chaque_semaine
                            cPlanifName.Text = "chaque semaine"
                            If Not .ExecPlanifDay Is Nothing Then cPlanifLe.Text = .ExecPlanifDay.ToString
                        Case ExecutionProperties.Planif_Type.Chaque_mois
                            cPlanifName.Text = "chaque mois"
                            If Not .ExecPlanifDay Is Nothing Then cPlanifLe.Text = .ExecPlanifDay.ToString
                        Case ExecutionProperties.Planif_Type.Chaque_jour
                            cPlanifName.Text = "chaque jour"
                    End Select
                Else
                    crExecRegul.Checked = True
                    tFreqScan.Text = .FreqScan.ToString
                    Select Case .ExecIntervalType
                        Case ExecutionProperties.Interval_Type.secondes
                            cInterval.Text = "secondes"
                        Case ExecutionProperties.Interval_Type.heures
                            cInterval.Text = "heures"
                        Case Else
                            cInterval.Text = "minutes"
                    End Select
                End If
                ' The default date means the schedule has not run yet.
                If .LastExecution <> Nothing Then tLastExec.Text = Format(.LastExecution, "Le dd/MM/yyyy à HH:mm")
            End With
        End If

        UpdateExec()
        If _ReadOnly Then
            For Each c As Control In Me.Controls
                If Not c Is bCancel AndAlso Not c Is tLastExec AndAlso Not TypeOf c Is Label Then c.Enabled = False
            Next
        End If
    End Sub

    Private Sub crExec_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles crExecRegul.CheckedChanged, crExecPlanif.CheckedChanged
        UpdateExec()
    End Sub

    ''' <summary>
    ''' Enables the fields of the chosen kind of run only.
    ''' </summary>
    Private Sub UpdateExec()
        Dim Planif As Boolean = crExecPlanif.Checked
        tPlanifHeure.Enabled = Planif
        cPlanifName.Enabled = Planif
        cPlanifLe.Enabled = Planif
        cPlanifUneFois_Date.Enabled = Planif
        tFreqScan.Enabled = Not Planif
        cInterval.Enabled = Not Planif
    End Sub

    Private Sub cPlanifName_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cPlanifName.SelectedIndexChanged
        Select Case cPlanifName.Text
            Case "une fois"
                cPlanifLe.Visible = False
                cPlanifUneFois_Date.Visible = True
                cPlanifUneFois_Date.Value = Today
                Label18.Visible = True
            Case "chaque jour"
                cPlanifLe.Visible = False
                cPlanifUneFois_Date.Visible = False
                Label18.Visible = False
            Case "chaque mois"
                cPlanifLe.Items.Clear()
                For i As Integer = 1 To 31
                    cPlanifLe.Items.Add(i.ToString)
                Next
                cPlanifLe.Text = "1"
                cPlanifLe.Visible = True
                cPlanifUneFois_Date.Visible = False
                Label18.Visible = True
            Case "chaque semaine"
                ' The weekday names are the ones ExecutionProperties.isExecutable recognises.
                cPlanifLe.Items.Clear()
                cPlanifLe.Items.AddRange(New Object() {"Lundi", "Mardi", "Mercredi", "Jeudi", "Vendredi", "Samedi", "Dimanche"})
                cPlanifLe.Text = "Lundi"
                cPlanifLe.Visible = True
                cPlanifUneFois_Date.Visible = False
                Label18.Visible = True
        End Select
    End Sub

    Private Sub bOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles bOK.Click
        Dim Exe As New ExecutionProperties
        If Not _Source Is Nothing Then Exe.LastExecution = _Source.LastExecution

        If crExecRegul.Checked Then
            Dim Freq As Integer
            If Not Integer.TryParse(tFreqScan.Text.Trim, Freq) OrElse Freq <= 0 Then
                MsgBox("La fréquence d'exécution doit être un nombre supérieur à 0", MsgBoxStyle.Exclamation, Me.Text)
                tFreqScan.Focus()
                Exit Sub
            End If
            Exe.ExecutionType = ExecutionProperties.Exec_Type.Regulier
            Exe.FreqScan = Freq
            Select Case cInterval.Text
                Case "secondes"
                    Exe.ExecIntervalType = ExecutionProperties.Interval_Type.secondes
                Case "heures"
                    Exe.ExecIntervalType = ExecutionProperties.Interval_Type.heures
                Case Else
                    Exe.ExecIntervalType = ExecutionProperties.Interval_Type.minutes
            End Select
        Else
            ' The time is read back by isExecutable as hours and minutes on each side of ':'.
            Dim Hour, Minute As Integer
            Dim Parts() As String = tPlanifHeure.Text.Split(":"c)
            If Parts.Length <> 2 OrElse Not Integer.TryParse(Parts(0).Trim, Hour) OrElse Not Integer.TryParse(Parts(1).Trim, Minute) _
               OrElse Hour < 0 OrElse Hour > 23 OrElse Minute < 0 OrElse Minute > 59 Then
                MsgBox("Le format des heures doit être HH:mm", MsgBoxStyle.Exclamation, Me.Text)
                tPlanifHeure.Focus()
                Exit Sub
            End If
            Exe.ExecutionType = ExecutionProperties.Exec_Type.Planifié
            Exe.PlanifTime = Hour.ToString("00") & ":" & Minute.ToString("00")
            ' The type is set before the day: ExecPlanifDay stores the day in the type's own form.
            Select Case cPlanifName.Text
                Case "une fois"
                    Exe.ExecPlanifType = ExecutionProperties.Planif_Type.Une_fois
                    Exe.ExecPlanifDay = cPlanifUneFois_Date.Value.Date
                Case "chaque semaine"
                    Exe.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_semaine
                    Exe.ExecPlanifDay = cPlanifLe.Text
                Case "chaque mois"
                    Exe.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_mois
                    Exe.ExecPlanifDay = CInt(cPlanifLe.Text)
                Case Else
                    Exe.ExecPlanifType = ExecutionProperties.Planif_Type.Chaque_jour
            End Select
        End If

        _Result = Exe
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

End Class
