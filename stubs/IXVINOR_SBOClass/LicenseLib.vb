' Stand-in for the maker's licence check and its licence server (IXVINOR_SBOClass.LicenseLib).
' The licence check stays in force: this stand-in ALWAYS refuses. CheckLicense never answers enOK, no option is
' ever granted, and the licence window takes a key and refuses it. No key, setting, date or option makes it pass,
' and nothing is read from or written to the settings.
Imports System.Drawing
Imports System.Windows.Forms

Public NotInheritable Class LicenseLib

    Private Sub New()
    End Sub

    ''' <summary>Where a licence would be kept.</summary>
    Public Enum en_StorageType
        enRegistry = 0
    End Enum

    ''' <summary>Outcome of a licence check.</summary>
    Public Enum enLicenseStatut
        enOK = 0
        enAbsent = 1
        enRefused = 2
    End Enum

    ''' <summary>Text of the refusal, as the licence window shows it.</summary>
    Friend Const RefusalText As String = "Licence absente ou refusée : aucune licence n'est accordée (vérification de licence non disponible)."

    ''' <summary>Options that grant nothing: no licence is loaded, so the list of licensed options is empty. No
    ''' module is granted (the callers look for IMPORTBASEREF, FILESTRANSFERTS); clsFormatTypeDefinition reads an
    ''' empty list as "no restriction by format", which is the program's own rule, not a grant.</summary>
    Private Const NoOption As String = ""

    ''' <summary>Name of the program the licence is asked for.</summary>
    Public Shared Property AppName As String = ""

    ''' <summary>Licensed options: none is ever granted.</summary>
    Public Shared ReadOnly Property Options As String
        Get
            Return NoOption
        End Get
    End Property

    ''' <summary>Checks the licence: always refused (never enOK), whatever the storage.</summary>
    Public Shared Function CheckLicense(Optional ByVal pStorage As en_StorageType = en_StorageType.enRegistry) As enLicenseStatut
        Trace.WriteLine(If(AppName, "") & " : " & RefusalText)
        Return enLicenseStatut.enRefused
    End Function

    ''' <summary>Shows the licence window: it takes a key and refuses it.</summary>
    Public Shared Sub ShowWindowsFrmLicense()
        Using f As New frmLicense()
            f.ShowDialog()
        End Using
    End Sub

    Private Class frmLicense
        Inherits Form
        Private ReadOnly lStatus As New Label
        Private ReadOnly tKey As New TextBox
        Private ReadOnly bCheck As New Button
        Private ReadOnly bClose As New Button

        Public Sub New()
            Text = "Licence " & If(String.IsNullOrEmpty(AppName), "", AppName)
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            StartPosition = FormStartPosition.CenterScreen
            ClientSize = New Size(420, 150)
            lStatus.SetBounds(12, 12, 396, 48)
            lStatus.Text = RefusalText
            Dim lKey As New Label With {.Text = "Clé de licence :", .AutoSize = True}
            lKey.SetBounds(12, 70, 100, 20)
            tKey.SetBounds(115, 67, 293, 22)
            bCheck.Text = "Valider"
            bCheck.SetBounds(226, 110, 88, 28)
            bClose.Text = "Fermer"
            bClose.SetBounds(320, 110, 88, 28)
            bClose.DialogResult = DialogResult.Cancel
            CancelButton = bClose
            AcceptButton = bCheck
            Controls.AddRange(New Control() {lStatus, lKey, tKey, bCheck, bClose})
            AddHandler bCheck.Click, AddressOf bCheck_Click
        End Sub

        Private Sub bCheck_Click(sender As Object, e As EventArgs)
            ' Every key is refused: there is no licence server to accept one.
            lStatus.Text = If(tKey.Text.Trim() = "", "Aucune clé saisie. ", "Clé refusée. ") & RefusalText
            lStatus.ForeColor = Color.DarkRed
        End Sub
    End Class

End Class
