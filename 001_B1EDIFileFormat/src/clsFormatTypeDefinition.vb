''' <summary>
''' Builds a shared collection of format handler objects, keyed by format ID, the first time
''' FileTypes is read. LoadFilesDefinition creates one instance of every known format, then keeps
''' only those the license allows and those fit for the current B1H mode. Every later read returns
''' the same collection, so changes to the license options afterwards have no effect on it.
''' </summary>
Public Class clsFormatTypeDefinition

    Friend Shared FileTypeList As Collection = Nothing
    Public Shared ReadOnly Property FileTypes() As Collection
        Get
            ' Nothing means not yet loaded.
            If FileTypeList Is Nothing Then
                Call LoadFilesDefinition()
            End If
            Return FileTypeList
        End Get
    End Property


    Private Shared Sub LoadFilesDefinition()
        ' Declared as Object, so the Add calls below are late bound.
        Dim xList As Object = New Collection

        FileTypeList = New Collection()

        xList.Add(New Format_AFP)
        xList.Add(New Format_Agena3000)
        xList.Add(New Format_ASSRECEPTION)
        xList.Add(New Format_Fenbetor)
        xList.Add(New Format_Pelvalia)
        xList.Add(New Format_BaseEDI)
        xList.Add(New Format_BaseEDI_Carton)
        xList.Add(New Format_BOWE)
        xList.Add(New Format_Chronopost)
        xList.Add(New Format_CLIENTCALVAREX)
        xList.Add(New Format_MIRELOR)
        xList.Add(New Format_COLIPOSTE)
        xList.Add(New Format_CommandeCALLEVEL)
        xList.Add(New Format_ConnecteurTNT)
        xList.Add(New Format_DPD)
        xList.Add(New Format_EasyRestTicketCaisse)
        xList.Add(New Format_EasyRestStock)
        xList.Add(New Format_EasyRestTransfert)
        xList.Add(New Format_EasyRestClient)
        xList.Add(New Format_ExportSQL)
        xList.Add(New Format_Exports_XML)
        xList.Add(New Format_GenerateurTS)
        xList.Add(New Format_HLF)
        xList.Add(New Format_Logwin)
        xList.Add(New Format_NATIXIS)
        xList.Add(New Format_OPTO33_EDIFACT)
        xList.Add(New Format_OPTO33_Plat)
        xList.Add(New Format_OpenTrans)
        xList.Add(New Format_CALVAREX)
        xList.Add(New Format_UPS)
        xList.Add(New Format_MIVAZA)
        xList.Add(New Format_TLR)
        xList.Add(New Format_TX2)
        xList.Add(New Format_XML_STD)
        xList.Add(New Format__GP)
        xList.Add(New Format__GP_OO)
        xList.Add(New Format_OPTO11)
        xList.Add(New FormatB1POrdreReception)
        xList.Add(New Format_TELLEFEN_Commandes)
        xList.Add(New Format_VALVOBEX_OO)
        xList.Add(New Format_EUROEDI)
        xList.Add(New Format_WELTARIX)
        xList.Add(New Format_OASIS)

        ' The loop casts each item to clsFileFormatType, so every entry above must derive from it.
        ' An empty Options string admits every format. Otherwise the match is a case-insensitive
        ' substring test: options "AFP;DPD" admit AFP and DPD, and they also admit any format
        ' whose ID appears inside that text.
        For Each xFormat As clsFileFormatType In xList
            'License
            If IXVINOR_SBOClass.LicenseLib.Options = "" OrElse IXVINOR_SBOClass.LicenseLib.Options.ToUpper().Contains(xFormat.FormatID.ToUpper()) Then
                ' Outside B1H mode every licensed format passes; in B1H mode only formats marked
                ' compatible pass.
                If (xFormat.IsB1HCompatible OrElse clsFileFormatType.IsB1HVersion = False) Then

                    ' FormatID is the key, so two formats with the same ID would make
                    ' Collection.Add throw.
                    FileTypeList.Add(xFormat, xFormat.FormatID)

                End If
            End If
        Next

    End Sub
End Class
