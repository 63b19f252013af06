' Finds a working report runtime by trying the version 13, 12 and 10 libraries in that order,
' returning the first one that initializes and throwing if none does. Each attempt's log or
' exception text is appended to a shared log that callers read through LogInit.
Imports IXVINOR_CrystalInterface
Public Class Tools

#Region "LOG DETECTION RUNTIME"

    ''' <summary>
    ''' Shared by all callers and cleared at the start of each getCrystalTools call, so it holds
    ''' only the latest detection run.
    ''' </summary>
    Private Shared _LogInit As String = ""
    Public Shared ReadOnly Property LogInit As String
        Get
            Return _LogInit
        End Get
    End Property
    Private Shared Sub AddLog(pMsg As String)
        _LogInit &= pMsg & vbCrLf
    End Sub

#End Region

    Public Shared Function getCrystalTools(pAppName As String) As ICrystalDefinition
        _LogInit = ""

        Dim CrystalTools As ICrystalDefinition = Nothing

        Try
            CrystalTools = IXVINOR_CrystalLib_13.CrystalLibTools.init(pAppName)
            AddLog("Init Runtime 13 : " & IXVINOR_CrystalLib_13.CrystalLibTools.LogInit)
        Catch ex As Exception
            AddLog("Init Runtime 13 : EXCEPTION : " & ex.Message & ex.StackTrace)
            ' Reset so a failed init leaves Nothing, which makes the next older runtime get tried.
            CrystalTools = Nothing
        End Try

        If CrystalTools Is Nothing Then
            Try
                CrystalTools = IXVINOR_CrystalLib_12.CrystalLibTools.init(pAppName)
                AddLog("Init Runtime 12 : " & IXVINOR_CrystalLib_12.CrystalLibTools.LogInit)
            Catch ex As Exception
                AddLog("Init Runtime 12 : EXCEPTION : " & ex.Message & ex.StackTrace)
                CrystalTools = Nothing
            End Try
        End If

        If CrystalTools Is Nothing Then
            Try
                CrystalTools = IXVINOR_CrystalLib_10.CrystalLibTools.init(pAppName)
                AddLog("Init Runtime 10 : " & IXVINOR_CrystalLib_10.CrystalLibTools.LogInit)
            Catch ex As Exception
                AddLog("Init Runtime 10 : EXCEPTION : " & ex.Message & ex.StackTrace)
                CrystalTools = Nothing
            End Try
        End If

        ' Reached only after all three attempts fail; the log then holds each failure's message
        ' and stack trace.
        If CrystalTools Is Nothing Then Throw New System.Exception("Aucun Runtime CrystalReport n'a été détecté sur le poste")

        Return CrystalTools
    End Function

    Public Shared Function RuntimeCrystalReportVersion(pAppName As String) As String
        ' Runs the full detection again on each call, which resets LogInit.
        Return getCrystalTools(pAppName).RuntimeCrystalReportVersion()
    End Function

End Class
