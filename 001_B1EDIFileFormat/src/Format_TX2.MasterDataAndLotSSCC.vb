' Gives Format_TX2 empty master-data generation and import overrides, so both calls do nothing for
' this format, plus a nested holder pairing a number with distinct strings.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports IXVINOR_ClassLib

Partial Public Class Format_TX2
    Inherits B1_EDI_FileFormat.clsFileFormatType

#Region "Attributes"

#End Region

#Region "Properties"

#End Region

#Region "Constructors"

#End Region

#Region "Functions"

    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)

    End Sub

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)

    End Sub

#End Region


    Protected Class LotSSCC
        Public Numero As Integer
        Public Liste As List(Of String)
        Public Sub New(ByVal pNumero As Integer)
            Numero = pNumero
            Liste = New List(Of String)
        End Sub
        Public Sub Add(ByVal texte As String)
            ' Rebuilds the list if the public field was set to Nothing, so Add does not fail on
            ' it.
            If Liste Is Nothing Then Liste = New List(Of String)
            ' Duplicates are silently ignored, so the list holds each text once.
            If Not Liste.Contains(texte) Then
                Liste.Add(texte)
            End If
        End Sub
    End Class
End Class
