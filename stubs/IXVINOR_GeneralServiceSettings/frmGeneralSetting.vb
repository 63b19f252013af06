' Part of the stand-in for IXVINOR_GeneralServiceSettings: the window of clsGeneralSetting.ShowParamsWindows.
' It works on a copy of the settings: a list of the named connections (Nouvelle / Supprimer), the fields of the
' selected one (written back when another is selected, on Tester and on OK), and the log folder and level.
Imports System.Drawing
Imports System.Windows.Forms

Friend Class frmGeneralSetting
    Inherits Form

    Private ReadOnly mGS As clsGeneralSetting
    Private ReadOnly mReadOnly As Boolean
    Private mCurrent As clsGeneralSetting.DataBaseSettings
    Private mLoading As Boolean

    Private ReadOnly lbCnx As New ListBox With {.Location = New Point(12, 12), .Size = New Size(180, 260), .IntegralHeight = False}
    Private ReadOnly bNew As New Button With {.Text = "Nouvelle", .Location = New Point(12, 280), .Size = New Size(86, 25)}
    Private ReadOnly bDelete As New Button With {.Text = "Supprimer", .Location = New Point(106, 280), .Size = New Size(86, 25)}
    Private ReadOnly pFields As New Panel With {.Location = New Point(204, 12), .Size = New Size(360, 293)}
    Private ReadOnly tName As New TextBox
    Private ReadOnly tServer As New TextBox
    Private ReadOnly cServerType As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Private ReadOnly tDataBase As New TextBox
    Private ReadOnly tDbUser As New TextBox
    Private ReadOnly tDbPassword As New TextBox With {.UseSystemPasswordChar = True}
    Private ReadOnly cWinAuth As New CheckBox With {.Text = "Authentification Windows"}
    Private ReadOnly tSapUser As New TextBox
    Private ReadOnly tSapPassword As New TextBox With {.UseSystemPasswordChar = True}
    Private ReadOnly bTest As New Button With {.Text = "Tester", .Size = New Size(86, 25)}
    Private ReadOnly gLog As New GroupBox With {.Text = "Journal", .Location = New Point(12, 314), .Size = New Size(552, 80)}
    Private ReadOnly tLogDir As New TextBox With {.Location = New Point(130, 20), .Size = New Size(410, 20)}
    Private ReadOnly cLogDetail As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Location = New Point(130, 48), .Size = New Size(160, 21)}
    Private ReadOnly bOK As New Button With {.Text = "OK", .Size = New Size(86, 25)}
    Private ReadOnly bCancel As New Button With {.Text = "Annuler", .Size = New Size(86, 25), .DialogResult = DialogResult.Cancel}

    Public Sub New(ByVal pGS As clsGeneralSetting, ByVal pShowLog As Boolean, ByVal pReadOnly As Boolean, ByVal pShowDataBases As Boolean)
        mGS = pGS
        mReadOnly = pReadOnly
        Text = "Paramètres généraux - connexions"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ShowInTaskbar = False

        Dim y As Integer = 0
        For Each lField In New List(Of Tuple(Of String, Control)) From {
                Tuple.Create("Nom", CType(tName, Control)), Tuple.Create("Serveur", CType(tServer, Control)),
                Tuple.Create("Type de serveur", CType(cServerType, Control)), Tuple.Create("Base de données", CType(tDataBase, Control)),
                Tuple.Create("Utilisateur base", CType(tDbUser, Control)), Tuple.Create("Mot de passe base", CType(tDbPassword, Control)),
                Tuple.Create("", CType(cWinAuth, Control)), Tuple.Create("Utilisateur SAP", CType(tSapUser, Control)),
                Tuple.Create("Mot de passe SAP", CType(tSapPassword, Control))}
            If lField.Item1 <> "" Then pFields.Controls.Add(New Label With {.Text = lField.Item1, .Location = New Point(0, y + 3), .AutoSize = True})
            lField.Item2.Location = New Point(120, y)
            lField.Item2.Size = New Size(235, 21)
            pFields.Controls.Add(lField.Item2)
            y += 28
        Next
        bTest.Location = New Point(269, y + 4)
        pFields.Controls.Add(bTest)
        cServerType.Items.AddRange([Enum].GetNames(GetType(SAPbobsCOM.BoDataServerTypes)))

        gLog.Controls.Add(New Label With {.Text = "Dossier", .Location = New Point(10, 23), .AutoSize = True})
        gLog.Controls.Add(tLogDir)
        gLog.Controls.Add(New Label With {.Text = "Niveau de détail", .Location = New Point(10, 51), .AutoSize = True})
        gLog.Controls.Add(cLogDetail)
        cLogDetail.Items.AddRange(New Object() {"Error", "Info", "EDIDebug"})
        tLogDir.Text = mGS.LogDirectory
        cLogDetail.SelectedItem = If(mGS.LogDetail = clsGeneralSetting.Logger.En_LogDetail.Error, "Error", mGS.LogDetail.ToString())

        Controls.AddRange(New Control() {lbCnx, bNew, bDelete, pFields, gLog, bOK, bCancel})
        lbCnx.Visible = pShowDataBases : bNew.Visible = pShowDataBases : bDelete.Visible = pShowDataBases : pFields.Visible = pShowDataBases
        gLog.Visible = pShowLog
        Dim lBottom As Integer = If(pShowLog, gLog.Bottom, If(pShowDataBases, pFields.Bottom, 12))
        If pShowLog AndAlso Not pShowDataBases Then gLog.Top = 12 : lBottom = gLog.Bottom
        bOK.Location = New Point(386, lBottom + 10)
        bCancel.Location = New Point(478, lBottom + 10)
        ClientSize = New Size(576, bOK.Bottom + 12)
        AcceptButton = bOK
        CancelButton = bCancel

        If mReadOnly Then
            For Each c As Control In New Control() {bNew, bDelete, tName, tServer, cServerType, tDataBase, tDbUser, tDbPassword, cWinAuth, tSapUser, tSapPassword, tLogDir, cLogDetail}
                c.Enabled = False
            Next
        End If

        AddHandler lbCnx.SelectedIndexChanged, AddressOf lbCnx_SelectedIndexChanged
        AddHandler bNew.Click, AddressOf bNew_Click
        AddHandler bDelete.Click, AddressOf bDelete_Click
        AddHandler bTest.Click, AddressOf bTest_Click
        AddHandler bOK.Click, AddressOf bOK_Click

        RefreshList(If(mGS.DBCount > 0, mGS.DBItem(0), Nothing))
    End Sub

    Private Sub RefreshList(ByVal pSelect As clsGeneralSetting.DataBaseSettings)
        mLoading = True
        lbCnx.Items.Clear()
        For Each lDb In mGS.DataBases
            lbCnx.Items.Add(lDb.name)
        Next
        mLoading = False
        If pSelect IsNot Nothing Then
            lbCnx.SelectedIndex = mGS.DataBases.IndexOf(pSelect)
        Else
            ShowItem(Nothing)
        End If
    End Sub

    Private Sub ShowItem(ByVal pDb As clsGeneralSetting.DataBaseSettings)
        mCurrent = pDb
        Dim lHas As Boolean = pDb IsNot Nothing
        pFields.Enabled = lHas
        bDelete.Enabled = lHas AndAlso Not mReadOnly
        tName.Text = If(lHas, pDb.name, "")
        tServer.Text = If(lHas, pDb.P_SERVEUR, "")
        cServerType.SelectedIndex = -1
        If lHas Then
            For i As Integer = 0 To cServerType.Items.Count - 1
                If String.Equals(cServerType.Items(i).ToString(), pDb.P_SERVEUR_TYPE, StringComparison.OrdinalIgnoreCase) Then cServerType.SelectedIndex = i
            Next
            ' A stored type the list doesn't name (a type number, another server) is kept as it is.
            If cServerType.SelectedIndex < 0 AndAlso pDb.P_SERVEUR_TYPE <> "" Then cServerType.SelectedIndex = cServerType.Items.Add(pDb.P_SERVEUR_TYPE)
        End If
        tDataBase.Text = If(lHas, pDb.P_SERVEUR_DB, "")
        tDbUser.Text = If(lHas, pDb.P_SERVEUR_LOGIN, "")
        tDbPassword.Text = If(lHas, pDb.P_SERVEUR_PASSWORD, "")
        cWinAuth.Checked = lHas AndAlso pDb.P_SERVEUR_WINAUTH
        tSapUser.Text = If(lHas, pDb.P_SAP_USER, "")
        tSapPassword.Text = If(lHas, pDb.P_SAP_PASSWORD, "")
    End Sub

    ''' <summary>Writes the fields into the selected connection; False (with a message) when the name is
    ''' empty or taken by another connection.</summary>
    Private Function CommitItem() As Boolean
        If mCurrent Is Nothing OrElse mReadOnly Then Return True
        Dim lName As String = tName.Text.Trim()
        If lName = "" Then
            MessageBox.Show(Me, "Le nom de la connexion doit être renseigné.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        If mGS.DataBases.Any(Function(d) d IsNot mCurrent AndAlso d.name = lName) Then
            MessageBox.Show(Me, "Une autre connexion porte déjà le nom '" & lName & "'.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        mCurrent.name = lName
        mCurrent.P_SERVEUR = tServer.Text.Trim()
        mCurrent.P_SERVEUR_TYPE = If(cServerType.SelectedItem Is Nothing, "", cServerType.SelectedItem.ToString())
        mCurrent.P_SERVEUR_DB = tDataBase.Text.Trim()
        mCurrent.P_SERVEUR_LOGIN = tDbUser.Text.Trim()
        mCurrent.P_SERVEUR_PASSWORD = tDbPassword.Text
        mCurrent.P_SERVEUR_WINAUTH = cWinAuth.Checked
        mCurrent.P_SAP_USER = tSapUser.Text.Trim()
        mCurrent.P_SAP_PASSWORD = tSapPassword.Text
        Dim lIndex As Integer = mGS.DataBases.IndexOf(mCurrent)
        If lIndex >= 0 AndAlso CStr(lbCnx.Items(lIndex)) <> lName Then
            mLoading = True
            lbCnx.Items(lIndex) = lName
            mLoading = False
        End If
        Return True
    End Function

    Private Sub lbCnx_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs)
        If mLoading Then Exit Sub
        Dim lNew As clsGeneralSetting.DataBaseSettings = If(lbCnx.SelectedIndex >= 0, mGS.DataBases(lbCnx.SelectedIndex), Nothing)
        If lNew Is mCurrent Then Exit Sub
        If Not CommitItem() Then
            mLoading = True
            lbCnx.SelectedIndex = mGS.DataBases.IndexOf(mCurrent)
            mLoading = False
            Exit Sub
        End If
        ShowItem(lNew)
    End Sub

    Private Sub bNew_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Not CommitItem() Then Exit Sub
        Dim lName As String = "Nouvelle connexion"
        Dim n As Integer = 1
        While mGS.DataBases.Any(Function(d) d.name = lName)
            n += 1
            lName = "Nouvelle connexion " & n.ToString()
        End While
        Dim lDb As New clsGeneralSetting.DataBaseSettings With {.name = lName}
        If cServerType.Items.Count > 0 Then lDb.P_SERVEUR_TYPE = cServerType.Items(0).ToString()
        mGS.DataBases.Add(lDb)
        mCurrent = Nothing
        RefreshList(lDb)
        tName.Focus()
        tName.SelectAll()
    End Sub

    Private Sub bDelete_Click(ByVal sender As Object, ByVal e As EventArgs)
        If mCurrent Is Nothing Then Exit Sub
        If MessageBox.Show(Me, "Supprimer la connexion '" & mCurrent.name & "' ?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Exit Sub
        Dim lIndex As Integer = mGS.DataBases.IndexOf(mCurrent)
        mGS.DataBases.Remove(mCurrent)
        mCurrent = Nothing
        RefreshList(If(mGS.DBCount = 0, Nothing, mGS.DataBases(Math.Min(lIndex, mGS.DBCount - 1))))
    End Sub

    Private Sub bTest_Click(ByVal sender As Object, ByVal e As EventArgs)
        If mCurrent Is Nothing OrElse Not CommitItem() Then Exit Sub
        Try
            Cursor = Cursors.WaitCursor
            Dim lCnx As ADODB.Connection = mCurrent.GetADOcnx(False)
            lCnx.Close()
            Cursor = Cursors.Default
            MessageBox.Show(Me, "La connexion à la base " & mCurrent.P_SERVEUR_DB & " fonctionne.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            Cursor = Cursors.Default
            MessageBox.Show(Me, "La connexion a échoué : " & ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub bOK_Click(ByVal sender As Object, ByVal e As EventArgs)
        If Not CommitItem() Then Exit Sub
        If Not mReadOnly Then
            mGS.LogDirectory = tLogDir.Text.Trim()
            Dim lDetail As clsGeneralSetting.Logger.En_LogDetail
            If cLogDetail.SelectedItem IsNot Nothing AndAlso [Enum].TryParse(cLogDetail.SelectedItem.ToString(), lDetail) Then mGS.LogDetail = lDetail
        End If
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
