' Exposes one shared event log object to any code that references the class.
Imports IXVINOR_ClassLib.Objets

Public Class clsELog
    Public Shared ELog As New System.Diagnostics.EventLog
End Class
