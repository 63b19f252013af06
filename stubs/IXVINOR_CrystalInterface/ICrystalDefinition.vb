' Stand-in for IXVINOR_CrystalInterface, the contract of the maker's Crystal Reports runtime libraries.
' Crystal Reports is a renderer that can't be had here: see README, "stubs/".
Public Interface ICrystalDefinition
    Function RuntimeCrystalReportVersion() As String
End Interface
