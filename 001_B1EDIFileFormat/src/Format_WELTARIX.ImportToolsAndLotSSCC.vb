' Helpers for a partial file-format class that turns an input file into SAP Business One draft
' documents. SendMailForRetry sends one message and turns a failed send into an exception.
' CreateDraftLine fills one draft line per call, and its ByRef counters carry the line position,
' source position, price total and flagged items between calls. OpenFile reads the first listed
' file, rewrites its separators and saves a temporary copy. LotSSCC keeps a number with a list of
' distinct strings.
Imports B1_EDI_FileFormat.clsFileFormatType
Imports IXVINOR_SBOClass
Imports IXVINOR_ClassLib.Objets
Imports IXVINOR_Waiter.Waiter
Imports System.Xml



Partial Public Class Format_WELTARIX
    Inherits clsFileFormatType

    Public Sub SendMailForRetry(ByVal pMailFrom As String, ByVal pMailTo As String, ByVal pMailSubject As String, ByVal pMailBody As String, ByVal pServSMTP As String, ByVal pLoginSMTP As String, ByVal pPassSmtp As String)
        'Envoi de l'email
        Dim msg As New IXVINOR_Mail.MailTools(pMailFrom, pMailTo, pMailSubject, pMailBody, pServSMTP, pLoginSMTP, pPassSmtp, False, Nothing, False)

        ' Release is called only after a successful send; on failure the mail library's error text
        ' is thrown to the caller.
        If msg.Send(False) = True Then
            msg.Release()
        Else
            Throw New System.Exception(msg.LastErrorString)
        End If
    End Sub


#Region "anciens code"

    ''' <summary>
    ''' The caller must start j at 0, so the first call fills the line the draft already holds and
    ''' each later call adds a new one first.
    ''' </summary>
    Public Sub CreateDraftLine(ByRef oDraft As SAPbobsCOM.Documents, ByRef j As Integer, ByVal RS2 As SAPbobsCOM.Recordset, ByVal row As DataRowView, ByRef oDocSource As SAPbobsCOM.Documents, ByRef i As Integer, ByRef DiffPrice As Double, ByRef ListItemCode As List(Of String), ByVal Quantity As Double)

        Dim oDraftLN As SAPbobsCOM.Document_Lines = oDraft.Lines

        If j <> 0 Then
            oDraftLN.Add()
        End If

        ' These three fields link the draft line to the base document line read from RS2, and the
        ' price also comes from that base line.
        oDraftLN.BaseType = RS2.Fields.Item("ObjType").Value
        oDraftLN.BaseLine = RS2.Fields.Item("LineNum").Value
        oDraftLN.BaseEntry = RS2.Fields.Item("DocEntry").Value

        oDraftLN.ItemCode = row("ItemCode")
        oDraftLN.Quantity = Quantity
        oDraftLN.Price = RS2.Fields.Item("Price").Value

        ' The scan resumes at i, not 0, so two file rows with the same item code map to successive
        ' source lines. If nothing matches, i ends at Lines.Count and later calls scan nothing.
        While i <= oDocSource.Lines.Count - 1
            oDocSource.Lines.SetCurrentLine(i)

            If (oDocSource.Lines.ItemCode = row("ItemCode")) Then
                Call IXVINOR_SBOClass.SBOTools.DI.UserFieldsCopy(oDocSource.Lines, oDraft.Lines, False)
                i = i + 1
                Exit While
            End If

            i = i + 1
        End While

        ' DiffPrice adds (file price − base price) × quantity. For example, file 10.50, base 10.00
        ' and quantity 4 add 2.00, while U_SYMETIX_EDI_DiffPrice stores −0.50 with the opposite
        ' sign.
        If (row("UnitPrice") <> RS2.Fields.Item("Price").Value) Then
            DiffPrice = DiffPrice + ((row("UnitPrice") - RS2.Fields.Item("Price").Value) * Quantity)
            oDraftLN.UserFields.Fields.Item("U_SYMETIX_EDI_Price").Value = row("UnitPrice")
            oDraftLN.UserFields.Fields.Item("U_SYMETIX_EDI_DiffPrice").Value = RS2.Fields.Item("Price").Value - row("UnitPrice")

            ' An item appearing on several rows with a price gap is added once per row.
            ListItemCode.Add(row("ItemCode"))

        End If

        j = j + 1
        oDraftLN = Nothing
    End Sub

    Protected Overrides Sub OpenFile()
        Me.FileString = FileRead(Me.Dir & "\" & Me(0), False, True, Nothing, True)
        Dim EnteteString As String = FileRead(Me.Dir & "\" & Me(0), True, True, Nothing, True)
        ' An apostrophe becomes a line break and a colon becomes "+", so "QTY+21:5'" turns into
        ' "QTY+21+5" followed by a line break.
        Me.FileString = Me.FileString.Replace("'", vbCrLf)
        Me.FileString = Me.FileString.Replace(":", "+")
        FileWrite(System.IO.Path.Combine(System.IO.Path.GetTempPath(), "tmp.xml"), FileString, False, False, Nothing)

    End Sub
#End Region

    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)


    End Sub

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)
    End Sub


    ''' <summary>
    ''' Add keeps Liste free of duplicates with a case-sensitive check. Since Liste is public, Add
    ''' rebuilds it if it has been set to Nothing.
    ''' </summary>
    Protected Class LotSSCC
        Public Numero As Integer
        Public Liste As List(Of String)

        Public Sub New(ByVal pNumero As Integer)
            Me.Numero = pNumero
            Me.Liste = New List(Of String)
        End Sub

        Public Sub Add(ByVal texte As String)
            If Me.Liste Is Nothing Then
                Me.Liste = New List(Of String)
            End If
            If Me.Liste.Contains(texte) = False Then
                Me.Liste.Add(texte)
            End If
        End Sub

    End Class
End Class
