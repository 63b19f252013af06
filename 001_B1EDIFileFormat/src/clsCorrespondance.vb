Imports IXVINOR_ClassLib

''' <summary>
''' Turns raw quoted field text into typed values, and every method first removes double quotes,
''' replacing them with spaces or deleting them. Numbers carry implied decimals: Quantité divides by
''' 100, so "12345" gives 123.45, and PrixUnitaire divides by 10000, so "1500000" gives 150. A null
''' input gives 0 for a quantity and 1 for a price. isQuantiteOk is true only when that scaled
''' quantity is above zero. DateComptable reads an 8-character year-month-day value into
''' "dd/MM/yyyy", which dataFichier parses with Convert.ToDateTime under the current culture. Prod
''' maps GOI to CARBURANT_GO, ADB and GNR to CARBURANT_GNR, and any other code to an empty string;
''' SDOne always returns an empty string.
''' </summary>
Public Class clsCorrespondance


    Public Sub New()

    End Sub

    Public Function Immatriculation(ByVal val As String) As String
        Return val.Replace("""", " ").Trim


    End Function

    Public Function isQuantiteOk(ByVal quantite As String) As Boolean
        Dim returnValue As Double = 0.0
        If Not quantite Is Nothing Then returnValue = xVal(quantite.Replace("""", "")) / 100
        If Not quantite Is Nothing AndAlso returnValue > 0 Then
            Return True
        End If
        Return False
    End Function


    Public Function isDateLigneCorrespond(ByVal year As String, ByVal month As String, ByVal day As String, ByVal val As String) As Boolean
        Return val.Replace("""", "").Equals(year + month + day)
    End Function
    Public Function dataFichier(ByVal pdate As String) As Date
        Return Convert.ToDateTime(DateComptable(pdate))
    End Function
    Public Function DateComptable(ByVal val As String) As String
        Dim annee As String = String.Empty
        Dim jour As String
        Dim month As String = String.Empty
        jour = String.Empty
        val = val.Replace("""", " ").Trim
        annee = val.Substring(0, 4)
        month = val.Substring(4, 2)
        jour = val.Substring(6, 2)
        Return jour + "/" + month + "/" + annee
    End Function

    Public Function PrixUnitaire(ByVal price As String) As Double
        Dim returnValue As Double = 0.0

        If Not price Is Nothing Then
            returnValue = xVal(price.Replace("""", "")) / 10000
        Else
            returnValue = 1
        End If



        Return returnValue
    End Function
    Public Function Quantité(ByVal quantite As String) As Double
        Dim returnValue As Double = 0.0
        If Not quantite Is Nothing Then
            returnValue = xVal(quantite.Replace("""", "")) / 100
        Else
            returnValue = 0
        End If
        Return returnValue
    End Function

    Public Function Prod(ByVal typeCarburant As String) As String
        Dim returnValue As String = String.Empty
        Dim Codecarburant As String = typeCarburant.Replace("""", " ").Trim
        If Codecarburant = "GOI" Then
            returnValue = "CARBURANT_GO"
        ElseIf Codecarburant = "ADB" Then
            returnValue = "CARBURANT_GNR"
        ElseIf Codecarburant = "GNR" Then
            returnValue = "CARBURANT_GNR"
        End If
        Return returnValue
    End Function

    Public Function Chauffeur(ByVal pNom As String) As String

        Return pNom.Replace("""", " ")

    End Function
    Public Function Transaction(ByVal idTransaction As String) As String

        Return idTransaction.Replace("""", " ").Trim
    End Function

    Public Function IsCorrectService(ByVal service As String) As Boolean
        Return service.Replace("""", " ").Trim = "TALRATIX"
    End Function
    Public Function SDOne(ByVal immatriculation As String) As String
        Return String.Empty
    End Function
End Class
