<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmImports
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

    'Form remplace la méthode Dispose pour nettoyer la liste des composants.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Requise par le Concepteur Windows Form
    Private components As System.ComponentModel.IContainer

    Friend WithEvents bImportAll As System.Windows.Forms.Button
    Friend WithEvents TabControl As System.Windows.Forms.TabControl
    Friend WithEvents cTypeDocSource As System.Windows.Forms.ComboBox
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents bNewImport As System.Windows.Forms.Button
    Friend WithEvents bExecImport As System.Windows.Forms.Button
    Friend WithEvents bDelImport As System.Windows.Forms.Button
    Friend WithEvents bSaveImport As System.Windows.Forms.Button
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents cImportList As System.Windows.Forms.ComboBox
    Friend WithEvents tImportName As System.Windows.Forms.TextBox
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents tCreateDoc As System.Windows.Forms.TabPage
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents tLastExec As System.Windows.Forms.TextBox
    Friend WithEvents cFtpSSL As System.Windows.Forms.CheckBox
    Friend WithEvents tServFtp As System.Windows.Forms.TextBox
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents tPassFtp As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents tLogFtp As System.Windows.Forms.TextBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents tRepFtp As System.Windows.Forms.TextBox
    Friend WithEvents bDirSearch As System.Windows.Forms.Button
    Friend WithEvents tRepSauvFiles As System.Windows.Forms.TextBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents tSapUser As System.Windows.Forms.TextBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label28 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cSociete As System.Windows.Forms.ComboBox
    Friend WithEvents tSapPass As System.Windows.Forms.TextBox
    Friend WithEvents cTypeFichier As System.Windows.Forms.ComboBox
    Friend WithEvents bSearchLocal As System.Windows.Forms.Button
    Friend WithEvents tRepLocal As System.Windows.Forms.TextBox
    Friend WithEvents Label18 As System.Windows.Forms.Label
    Friend WithEvents cTypeDocGen As System.Windows.Forms.ComboBox
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents dListAltDoc As System.Windows.Forms.DataGridView
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents bSearchRpt As System.Windows.Forms.Button
    Friend WithEvents tRptGenDoc As System.Windows.Forms.TextBox
    Friend WithEvents cPrintReport As System.Windows.Forms.CheckBox
    Friend WithEvents cSendReport As System.Windows.Forms.CheckBox
    Friend WithEvents cSaveReport As System.Windows.Forms.CheckBox
    Friend WithEvents cPrinter As System.Windows.Forms.ComboBox
    Friend WithEvents tAdrMailReport As System.Windows.Forms.TextBox
    Friend WithEvents bSearchRepReport As System.Windows.Forms.Button
    Friend WithEvents tRepReport As System.Windows.Forms.TextBox
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents crRepLocal As System.Windows.Forms.RadioButton
    Friend WithEvents crRepFtp As System.Windows.Forms.RadioButton
    Friend WithEvents TypeDocSource As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents TypeDocGen As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents Impression As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents SearchPrint As System.Windows.Forms.DataGridViewButtonColumn
    Friend WithEvents cTypeDoc As System.Windows.Forms.ComboBox
    Friend WithEvents Label20 As System.Windows.Forms.Label
    Friend WithEvents bDuplique As System.Windows.Forms.Button
    Friend WithEvents crTransDoc As System.Windows.Forms.RadioButton
    Friend WithEvents crUpdateSrc As System.Windows.Forms.RadioButton
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage5 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage6 As System.Windows.Forms.TabPage
    Friend WithEvents bSaveSource As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents tTempDir As System.Windows.Forms.TextBox
    Friend WithEvents bSearchTemp As System.Windows.Forms.Button
    Friend WithEvents cPlanifUneFois_Date As System.Windows.Forms.DateTimePicker
    Friend WithEvents tPlanifHeure As System.Windows.Forms.MaskedTextBox
    Friend WithEvents Label16 As System.Windows.Forms.Label
    Friend WithEvents cPlanifLe As System.Windows.Forms.ComboBox
    Friend WithEvents Label17 As System.Windows.Forms.Label
    Friend WithEvents cPlanifName As System.Windows.Forms.ComboBox
    Friend WithEvents tLastScanDate As System.Windows.Forms.TextBox
    Friend WithEvents Label23 As System.Windows.Forms.Label
    Friend WithEvents cInterval As System.Windows.Forms.ComboBox
    Friend WithEvents Label24 As System.Windows.Forms.Label
    Friend WithEvents crExecPlanif As System.Windows.Forms.RadioButton
    Friend WithEvents crExecRegul As System.Windows.Forms.RadioButton
    Friend WithEvents tFreqScan As System.Windows.Forms.MaskedTextBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton
    Friend WithEvents DateTimePicker1 As System.Windows.Forms.DateTimePicker
    Friend WithEvents MaskedTextBox1 As System.Windows.Forms.MaskedTextBox
    Friend WithEvents MaskedTextBox2 As System.Windows.Forms.MaskedTextBox
    Friend WithEvents RadioButton2 As System.Windows.Forms.RadioButton
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox2 As System.Windows.Forms.ComboBox
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents Label25 As System.Windows.Forms.Label
    Friend WithEvents ComboBox3 As System.Windows.Forms.ComboBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents crImpExecRegul As System.Windows.Forms.RadioButton
    Friend WithEvents cImpPlanifUneFois_Date As System.Windows.Forms.DateTimePicker
    Friend WithEvents tImpFreq As System.Windows.Forms.MaskedTextBox
    Friend WithEvents tImpPlanifHeure As System.Windows.Forms.MaskedTextBox
    Friend WithEvents cImpPlanifName As System.Windows.Forms.ComboBox
    Friend WithEvents crImpExecPlanif As System.Windows.Forms.RadioButton
    Friend WithEvents Label26 As System.Windows.Forms.Label
    Friend WithEvents Label29 As System.Windows.Forms.Label
    Friend WithEvents Label27 As System.Windows.Forms.Label
    Friend WithEvents cImpInterval As System.Windows.Forms.ComboBox
    Friend WithEvents cImpPlanifLe As System.Windows.Forms.ComboBox
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents Label31 As System.Windows.Forms.Label
    Friend WithEvents tNbPrint As System.Windows.Forms.MaskedTextBox
    Friend WithEvents crImportDoc As System.Windows.Forms.RadioButton
    Friend WithEvents bTestFTP As System.Windows.Forms.Button
    Friend WithEvents bNewSource As System.Windows.Forms.Button
    Friend WithEvents cbSourceName As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents bSupSource As System.Windows.Forms.Button
    Friend WithEvents bDupSource As System.Windows.Forms.Button
    Friend WithEvents cbExport As System.Windows.Forms.ComboBox
    Friend WithEvents cbImportExport As System.Windows.Forms.CheckBox
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents tAdrMailErrSys As System.Windows.Forms.TextBox
    Friend WithEvents tCopieMailErrSBO As System.Windows.Forms.TextBox
    Friend WithEvents Label35 As System.Windows.Forms.Label
    Friend WithEvents tAdrMailErrSBO As System.Windows.Forms.TextBox
    Friend WithEvents tCopieMailErrPrest As System.Windows.Forms.TextBox
    Friend WithEvents Label33 As System.Windows.Forms.Label
    Friend WithEvents tAdrMailErrPrest As System.Windows.Forms.TextBox
    Friend WithEvents tCopieMailErrSys As System.Windows.Forms.TextBox
    Friend WithEvents Label32 As System.Windows.Forms.Label
    Friend WithEvents chSendErrSys As System.Windows.Forms.CheckBox
    Friend WithEvents chSendErrPrest As System.Windows.Forms.CheckBox
    Friend WithEvents chSendErrSBO As System.Windows.Forms.CheckBox
    Friend WithEvents chSrcSendErr As System.Windows.Forms.CheckBox
    Friend WithEvents tSrcAdreseErr As System.Windows.Forms.TextBox
    Friend WithEvents Label37 As System.Windows.Forms.Label
    Friend WithEvents Label39 As System.Windows.Forms.Label
    Friend WithEvents tRepBclErr As System.Windows.Forms.TextBox
    Friend WithEvents Label40 As System.Windows.Forms.Label
    Friend WithEvents chBclErrSBO As System.Windows.Forms.CheckBox
    Friend WithEvents chBclErrSys As System.Windows.Forms.CheckBox
    Friend WithEvents chBclErrPrest As System.Windows.Forms.CheckBox
    Friend WithEvents Label41 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents tbScriptFileName As System.Windows.Forms.TextBox
    Friend WithEvents cbScriptFileName As System.Windows.Forms.CheckBox
    Friend WithEvents cbEncodingFile As System.Windows.Forms.ComboBox
    Friend WithEvents cbEncoding As System.Windows.Forms.CheckBox
    Friend WithEvents Label34 As System.Windows.Forms.Label
    Friend WithEvents tMasque As System.Windows.Forms.TextBox
    Friend WithEvents chDraft As System.Windows.Forms.CheckBox
    Friend WithEvents cbTaxesSubtract As System.Windows.Forms.CheckBox
    Friend WithEvents bHelpTrTxtItems As System.Windows.Forms.LinkLabel
    Friend WithEvents tTrTxtItems As System.Windows.Forms.TextBox
    Friend WithEvents Label36 As System.Windows.Forms.Label
    Friend WithEvents chTrTxtItems As System.Windows.Forms.CheckBox
    Friend WithEvents tImportSources As System.Windows.Forms.TabPage
    Friend WithEvents clbImportSource As System.Windows.Forms.CheckedListBox
End Class
