' Stand-in for IXVINOR_CrystalLib_12, the maker's wrapper of the Crystal Reports 12 runtime.
' No Crystal runtime exists here (a renderer, not rebuilt): init answers with a definition that says so.
Public Class CrystalLibTools
    Implements IXVINOR_CrystalInterface.ICrystalDefinition

    Public Shared Property LogInit As String = ""

    Public Shared Function init(pAppName As String) As IXVINOR_CrystalInterface.ICrystalDefinition
        LogInit = "Stand-in Crystal Reports 12 for " & pAppName & " : no runtime is rendered"
        Return New CrystalLibTools()
    End Function

    Public Function RuntimeCrystalReportVersion() As String Implements IXVINOR_CrystalInterface.ICrystalDefinition.RuntimeCrystalReportVersion
        Return "12 (stand-in)"
    End Function
End Class
