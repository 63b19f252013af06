Imports IXVINOR_ClassLib

''' <summary>
''' Base of the carrier formats (TNT, DPD). A carrier sends one invoice file whose lines are
''' shipments; Facture gathers them and Save turns them into the purchase document the import
''' asked for. The carrier's supplier (CardCode) and the service item billed on each line
''' (ItemCode) are read from the format's settings ("ParamsFormat\" &amp; carrier).
''' </summary>
Public MustInherit Class clsFormatsTransporteurs
    Inherits clsFileFormatType

    ''' <summary>
    ''' Slots of the file list: the file the carrier runs comes first, its companion files after.
    ''' </summary>
    Public Class Format
        Public Enum FileTypes
            Executable = 0
            SubFiles = 1
        End Enum
    End Class

    ''' <summary>
    ''' A carrier invoice: its header and its lines keyed by their number in the file.
    ''' </summary>
    Public Class Facture
        Public Transporteur As String
        Public NoFacture As String
        Public DateFacture As Date
        Public NoCompte As String = ""
        Public NoSCompte1 As String = ""
        Public NoSCompte2 As String = ""
        Private Lines As New SortedDictionary(Of Integer, Fact_Line)

        Public Sub New(ByVal pTransporteur As String, ByVal pNoFacture As String)
            Transporteur = pTransporteur
            NoFacture = pNoFacture
        End Sub

        ''' <summary>
        ''' The line of that number, created empty the first time it is asked for.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal i As Integer) As Fact_Line
            Get
                If Not Lines.ContainsKey(i) Then Lines.Add(i, New Fact_Line)
                Return Lines(i)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return Lines.Count
            End Get
        End Property

        Public Class Fact_Line
            Public Expediteur As String = ""
            Public Destinataire As String = ""
            Public NoEnvoi As String = ""
            Public NoColis As String = ""
            Public RefClient1 As String = ""
            Public RefClient2 As String = ""
            Public RefClient3 As String = ""
            Public Poids As Double
            Public PrixTotal As Double
            Public Devise As String = ""
        End Class

        ''' <summary>
        ''' Fills oDoc (a purchase invoice or delivery note) with one line per shipment, priced at
        ''' its total, and adds it. A document already holding this invoice number for the supplier
        ''' is not made twice.
        ''' </summary>
        Public Function Save(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents) As clsFileFormatType.en_ResultType
            Dim sSection As String = RegEntryParamsFormat & "\" & Transporteur
            Dim sCardCode As String = Objets.GlobalGetSetting(AppName, sSection, "CardCode", "", Nothing)
            Dim sItemCode As String = Objets.GlobalGetSetting(AppName, sSection, "ItemCode", "", Nothing)
            If sCardCode = "" OrElse sItemCode = "" Then Throw New ExceptionSysteme("Paramétrage insuffisant : fournisseur (CardCode) ou article (ItemCode) du transporteur " & Transporteur & " non défini")
            If Lines.Count = 0 Then Throw New ExceptionPrestataire("La facture " & NoFacture & " ne contient pas de ligne")

            Dim oRs As SAPbobsCOM.Recordset = ocomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' The supplier's documents are read without values in the SQL and compared here.
            oRs.DoQuery("SELECT ""CardCode"", ""NumAtCard"" FROM ""O" & IIf(oDoc.DocObjectCode = SAPbobsCOM.BoObjectTypes.oPurchaseInvoices, "PCH", "PDN") & """")
            While Not oRs.EoF
                If CStr(oRs.Fields.Item(0).Value) = sCardCode AndAlso CStr(oRs.Fields.Item(1).Value) = NoFacture Then Return clsFileFormatType.en_ResultType.Ignore
                oRs.MoveNext()
            End While

            oDoc.CardCode = sCardCode
            oDoc.NumAtCard = NoFacture
            oDoc.DocDate = DateFacture
            oDoc.TaxDate = DateFacture
            Dim first As Boolean = True
            For Each oLine As Fact_Line In Lines.Values
                If Not first Then oDoc.Lines.Add()
                first = False
                oDoc.Lines.ItemCode = sItemCode
                oDoc.Lines.Quantity = 1
                oDoc.Lines.UnitPrice = oLine.PrixTotal
            Next
            If oDoc.Add() <> 0 Then Throw New ExceptionSBO(ocomp.GetLastErrorDescription)
            Return clsFileFormatType.en_ResultType.Done
        End Function
    End Class

End Class
