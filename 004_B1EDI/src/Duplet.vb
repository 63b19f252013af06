''' <summary>
''' A code and its label, as one item of a combo box: the combo shows Value (ToString), the code
''' behind it is read back through Code.
''' </summary>
Public Class Duplet

    Public Code As Object
    Public Value As String

    Public Sub New(ByVal pCode As Object, ByVal pValue As String)
        Code = pCode
        Value = pValue
    End Sub

    Public Overrides Function ToString() As String
        Return Value
    End Function

    ''' <summary>
    ''' Selects in the combo the first Duplet whose Code equals pCode (compared as values, then as
    ''' text). No match leaves the combo without selection.
    ''' </summary>
    Public Shared Sub SelectCodeInCB(ByVal pCB As ComboBox, ByVal pCode As Object)
        pCB.SelectedItem = Nothing
        If pCode Is Nothing Then Exit Sub
        For Each o As Object In pCB.Items
            Dim d As Duplet = TryCast(o, Duplet)
            If d Is Nothing OrElse d.Code Is Nothing Then Continue For
            If d.Code.Equals(pCode) OrElse d.Code.ToString = pCode.ToString Then
                pCB.SelectedItem = d
                Exit Sub
            End If
        Next
    End Sub

End Class
