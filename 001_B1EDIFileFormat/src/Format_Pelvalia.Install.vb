' Makes sure the SAP Business One company holds the user fields, user tables, indexes and
' formatted searches that the Pelvalia file format works with, and creates only what is absent.
' CheckInstall runs the base class checks and then a fixed sequence. It covers sales order line
' and header fields; packing-instruction, file-numbering, item-sync, stock and tracking tables;
' item, batch, item-group and warehouse fields; two tracking indexes; and four searches. Each step
' tests for existence first, so repeated runs skip finished work. The first failed Add throws
' ExceptionSysteme and stops; objects made before it remain, so a rerun resumes at that step.
Imports IXVINOR_SBOClass.SBOTools
Imports SAPbobsCOM
Imports B1_EDI_FileFormat.B1_EDI_FileFormat
Imports IXVINOR_Waiter


Partial Public Class Format_Pelvalia
    Inherits clsFileFormatType

    ''' <summary>
    ''' Needs a connected company, since every existence test and every GetBusinessObject call goes
    ''' through it. Order inside the method matters: a user table is created before its own fields,
    ''' the linked table before the field that points at it, and all tracking fields before the
    ''' indexes over them. Objects are only ever added here, never altered or removed. Changing the
    ''' size or type of a field that already exists in a database therefore has no effect there.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        ' The base class checks run before any Pelvalia object is looked at. An exception from
        ' them ends the method before the first field below is tested.
        MyBase.CheckInstall(oCompany)

        ' Shared by every user-table block and reassigned each time. The DI API expects a metadata
        ' object to be released before another one is obtained, which is why each block releases
        ' it on both the success path and the failure path.
        Dim otable As SAPbobsCOM.UserTablesMD
        ' Reused for every user-field block in the same way as otable. At most one of the two is
        ' held at a time, because each block releases its object before the next block starts.
        Dim oField As SAPbobsCOM.UserFieldsMD

        ' RDR1 holds sales order lines and ORDR the header. User fields are stored with a "U_"
        ' prefix, so this one is read as U_IXVINOR_Fenbetor_Qte.
        If Not UDFExists("RDR1", "IXVINOR_Fenbetor_Qte") Then
            ' Each field block has the same shape: test, get a fresh UserFieldsMD, set table,
            ' name, description and type, call Add, release. The existence test uses the name
            ' without its U_ prefix, the same form that is given to Name.
            oField = oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oField.TableName = "RDR1"
            oField.Name = "IXVINOR_Fenbetor_Qte"
            oField.Description = "Qte à servir"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            ' db_Float with the st_Quantity subtype stores a decimal shown with the company's
            ' quantity precision, so a fractional quantity such as 2.5 is kept.
            oField.SubType = BoFldSubTypes.st_Quantity
            ' Add returns 0 on success and a nonzero error code on failure. Only the code is
            ' tested; the readable text comes from the company object.
            If oField.Add <> 0 Then
                ' The text is captured before the release and before the throw. Later blocks fold
                ' these steps onto one line, and they still read the description from oCompany
                ' rather than from the released field object.
                Dim sErreur As String = oCompany.GetLastErrorDescription
                modFileFormatTools.ReleaseComObject(oField)
                ' Throwing here skips every later block. If this first line field fails, none of
                ' the other fields, tables, indexes or searches below are created on this run.
                Throw New ExceptionSysteme(sErreur)
            End If
            ' Release on the success path, so the next block can obtain its own metadata object.
            modFileFormatTools.ReleaseComObject(oField)
        End If

        ' Another quantity field on the same line table. Each field is tested and added on its
        ' own, so an installation that already has one of them still receives the other.
        If Not UDFExists("RDR1", "IXVINOR_Fenbetor_Prep") Then
            oField = oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oField.TableName = "RDR1"
            oField.Name = "IXVINOR_Fenbetor_Prep"
            oField.Description = "Qte en cours de préparation"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oField.SubType = BoFldSubTypes.st_Quantity
            ' Single-line form of the failure branch: the release runs first, then the throw. The
            ' message is read from oCompany while the exception is built.
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        If Not UDFExists("RDR1", "IXVINOR_Fenbetor_Lots") Then
            oField = oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oField.TableName = "RDR1"
            oField.Name = "IXVINOR_Fenbetor_Lots"
            oField.Description = "Détails des lots préparés"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' db_Alpha with Size 254 is the widest text this field type takes in B1. Anything
            ' longer calls for db_Memo, which is used for the parcel details in the next block.
            oField.Size = 254
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        If Not UDFExists("RDR1", "IXVINOR_Fenbetor_Colis") Then
            oField = oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oField.TableName = "RDR1"
            oField.Name = "IXVINOR_Fenbetor_Colis"
            oField.Description = "Détails des colis expédiés"
            ' db_Memo takes no Size and holds text well past the 254 characters of the alpha field
            ' above.
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        If Not UDFExists("RDR1", "IXVINOR_Fenbetor_Line") Then
            oField = oCompany.GetBusinessObject(BoObjectTypes.oUserFields)
            oField.TableName = "RDR1"
            oField.Name = "IXVINOR_Fenbetor_Line"
            oField.Description = "No Ligne ordre"
            oField.Type = BoFieldTypes.db_Alpha
            ' Five characters: a value such as 12345 fits, a sixth character does not.
            oField.Size = 5
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        '************************************************** Ordre de livraison

        'Numéro ordre
        If Not UDFExists("ORDR", "IXVINOR_NoOrdre") Then
            ' The tracking searches at the end read U_IXVINOR_NoOrdre from ODLN (deliveries). They
            ' rely on B1 adding marketing document header fields to every document table, not only
            ' to ORDR.
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "ORDR"
            oField.Name = "IXVINOR_NoOrdre"
            oField.Description = "Numéro d'ordre"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Ten characters. Deliveries whose copy of this field is empty are left out of every
            ' tracking search at the end of this method.
            oField.Size = 10
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        ' Recu le
        If Not UDFExists("ORDR", "IXVINOR_Dte_Recu") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "ORDR"
            oField.Name = "IXVINOR_Dte_Recu"
            oField.Description = "Recu le"
            ' Kept as 30-character text rather than db_Date, like the two header dates that
            ' follow. Whatever text is written is stored as is, and ordering or comparing these
            ' values works on the text, not on calendar order.
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oField.Size = 30
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        ' Date préparation
        If Not UDFExists("ORDR", "IXVINOR_Dte_Prepare") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "ORDR"
            oField.Name = "IXVINOR_Dte_Prepare"
            oField.Description = "Préparée le"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oField.Size = 30
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        ' Date expédition
        If Not UDFExists("ORDR", "IXVINOR_Dte_Expe") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "ORDR"
            oField.Name = "IXVINOR_Dte_Expe"
            oField.Description = "Expédiée le"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oField.Size = 30
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        ' Champ Info
        If Not UDFExists("ORDR", "IXVINOR_Info") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "ORDR"
            oField.Name = "IXVINOR_Info"
            oField.Description = "Informations"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' 250 characters, four short of the 254 used by the line lots field.
            oField.Size = 250
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        'Instructions de livaison
        If Not UDFExists("ORDR", "IXVINOR_LivInstruc") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "ORDR"
            oField.Name = "IXVINOR_LivInstruc"
            oField.Description = "Instructions de livraison"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oField.Size = 120
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        ' The order's carrier code, written in the 4 characters of the ASO order file and required by the save check.
        If Not UDFExists("ORDR", "IXVINOR_Type_Transp") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "ORDR"
            oField.Name = "IXVINOR_Type_Transp"
            oField.Description = "Code transporteur"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oField.Size = 4
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        ' Point Relais
        If Not UDFExists("ORDR", "IXVINOR_AXE_PRELAIS") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "ORDR"
            oField.Name = "IXVINOR_AXE_PRELAIS"
            oField.Description = "Référence point relais"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oField.Size = 20
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        ' Nb lignes
        If Not UDFExists("ORDR", "IXVINOR_AXE_SLINES") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "ORDR"
            oField.Name = "IXVINOR_AXE_SLINES"
            oField.Description = "Nombre de lignes envoyées"
            oField.Type = BoFieldTypes.db_Numeric
            ' db_Numeric holds whole numbers, and EditSize 7 limits them to seven digits, so the
            ' highest count is 9,999,999.
            oField.EditSize = 7
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        ' Quantité livrée
        If Not UDFExists("ORDR", "IXVINOR_AXE_QTOT") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "ORDR"
            oField.Name = "IXVINOR_AXE_QTOT"
            oField.Description = "Quantité totale envoyée"
            oField.Type = BoFieldTypes.db_Numeric
            ' Same seven-digit whole-number limit as the line count. A fractional total such as
            ' 12.5 cannot be held here, unlike the db_Float quantity fields on the lines.
            oField.EditSize = 7
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        'Create UDT Instruction de colisage
        If Not UDTExists("IXVINOR_AXE_ICOL1") Then
            ' A user table's physical name carries an "@" prefix, so this table is
            ' @IXVINOR_AXE_ICOL1 in SQL. bott_NoObject makes it a plain Code/Name table with no
            ' registered object behind it.
            otable = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            otable.TableName = "IXVINOR_AXE_ICOL1"
            otable.TableDescription = "Instructions de colisage n°1"
            otable.TableType = BoUTBTableType.bott_NoObject
            If otable.Add <> 0 Then modFileFormatTools.ReleaseComObject(otable) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(otable)
        End If

        ' This field belongs to the user table just created, so it must stay after that block.
        ' Adding a field to a table that does not exist yet makes Add fail and stops the method.
        ' The table name is passed without its @ prefix here.
        If Not UDFExists("IXVINOR_AXE_ICOL1", "Code_Instr") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_ICOL1"
            oField.Name = "Code_Instr"
            oField.Description = "Code instruction"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Three characters per instruction code.
            oField.Size = 3
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        ' The field links to IXVINOR_AXE_ICOL1, which must already exist. It is created just
        ' above, and moving this block before it would make Add fail.
        If Not UDFExists("ORDR", "IXVINOR_ColInstr1") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "ORDR"
            oField.Name = "IXVINOR_ColInstr1"
            oField.Description = "Instructions de colisage"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oField.Size = 8
            ' The stored value refers to the Code of a row in the linked table.
            oField.LinkedTable = "IXVINOR_AXE_ICOL1"
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        ' Date livraison
        If Not UDFExists("ORDR", "IXVINOR_AXE_Liv") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "ORDR"
            oField.Name = "IXVINOR_AXE_Liv"
            oField.Description = "Date livraison (Factures)"
            ' A true db_Date, unlike the 30-character text dates above, so it sorts and compares
            ' as a calendar date.
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Date
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        '******************************** numérotation des fichiers

        If Not UDTExists("IXVINOR_AXE_Nums") Then
            ' Plain Code/Name table for file numbering. The four fields that follow each need this
            ' table to exist first.
            otable = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            otable.TableName = "IXVINOR_AXE_Nums"
            otable.TableDescription = "Numérotation des fichiers"
            otable.TableType = BoUTBTableType.bott_NoObject
            If otable.Add <> 0 Then modFileFormatTools.ReleaseComObject(otable) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(otable)
        End If

        If Not UDFExists("IXVINOR_AXE_Nums", "TypeFichier") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Nums"
            oField.Name = "TypeFichier"
            oField.Description = "Type de fichiers"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oField.Size = 1
            ' Value and Description fill the current valid-value entry, and that entry is kept
            ' when Add runs. With no ValidValues.Add call, L is the only allowed value.
            oField.ValidValues.Value = "L"
            oField.ValidValues.Description = "Ordre de livraison"
            oField.Mandatory = BoYesNoEnum.tYES
            ' B1 needs a default for a mandatory user field. The default L equals the only allowed
            ' value, so every row of this table holds L.
            oField.DefaultValue = "L"


            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        If Not UDFExists("IXVINOR_AXE_Nums", "Prefixe") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Nums"
            oField.Name = "Prefixe"
            oField.Description = "Prefixe du numéro"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Prefix and suffix both allow four characters.
            oField.Size = 4
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        If Not UDFExists("IXVINOR_AXE_Nums", "Cpt") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Nums"
            oField.Name = "Cpt"
            oField.Description = "Position du compteur"
            ' The counter is a db_Float with the quantity subtype, so it is kept as a decimal
            ' rather than as a whole number.
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Float


            oField.SubType = BoFldSubTypes.st_Quantity
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        If Not UDFExists("IXVINOR_AXE_Nums", "Suffixe") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Nums"
            oField.Name = "Suffixe"
            oField.Description = "Suffixe du numéro"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oField.Size = 4
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


#Region "UDF Synchronisation de la fiche article"
        ' The item and warehouse tables each get their own IXVINOR_AXE_SYNC. The same name in two
        ' tables does not conflict.
        If Not UDFExists("OITM", "IXVINOR_AXE_SYNC") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "OITM"
            oField.Name = "IXVINOR_AXE_SYNC"
            oField.Description = "Fenbetor : Synchronisation"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oField.Size = 1
            oField.ValidValues.Value = "Y"
            oField.ValidValues.Description = "Oui"
            ' ValidValues.Add closes the Y entry and opens a new one, which the next two
            ' statements fill with N. Dropping that Add call would make N overwrite Y and leave a
            ' single allowed value.
            oField.ValidValues.Add()
            oField.ValidValues.Value = "N"
            oField.ValidValues.Description = "Non"
            oField.Mandatory = BoYesNoEnum.tYES
            ' Mandatory with default Y, so an item saved without a choice gets Y.
            oField.DefaultValue = "Y"
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        ' OBTN holds batch master records. This field allows 100 characters, ten times the LOT
        ' field of the stock table below.
        If Not UDFExists("OBTN", "IXVINOR_AXE_LOT") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "OBTN"
            oField.Name = "IXVINOR_AXE_LOT"
            oField.Description = "Fenbetor : Numéro de lot"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oField.Size = 100
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        If Not UDFExists("OITM", "IXVINOR_AXE_STATE") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "OITM"
            oField.Name = "IXVINOR_AXE_STATE"
            oField.Description = "Fenbetor : Status"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' 250-character text on the item record.
            oField.Size = 250
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        If Not UDFExists("OITM", "IXVINOR_AXE_DESC") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "OITM"
            oField.Name = "IXVINOR_AXE_DESC"
            oField.Description = "Fenbetor : Désignation courte"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Twenty characters, the same size as FR_SHORTDESC in the item-sync table.
            oField.Size = 20
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        ' OITB is the item-group table. The field takes 25 characters, the same size as the TYPE
        ' field of the item-sync table.
        If Not UDFExists("OITB", "IXVINOR_AXE_TYPE") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "OITB"
            oField.Name = "IXVINOR_AXE_TYPE"
            oField.Description = "Fenbetor : Type article"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oField.Size = 25
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        ' A copy of the item SYNC definition above. The two are created independently, so a change
        ' to one, such as its allowed values or default, has to be made to both to keep them
        ' alike.
        If Not UDFExists("OWHS", "IXVINOR_AXE_SYNC") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "OWHS"
            oField.Name = "IXVINOR_AXE_SYNC"
            oField.Description = "Fenbetor : Synchronisation"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oField.Size = 1
            oField.ValidValues.Value = "Y"
            oField.ValidValues.Description = "Oui"
            oField.ValidValues.Add()
            oField.ValidValues.Value = "N"
            oField.ValidValues.Description = "Non"
            oField.Mandatory = BoYesNoEnum.tYES
            oField.DefaultValue = "Y"
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


#End Region

        ' Plain Code/Name table holding item data. All its fields below test for the table first
        ' and must stay after this block.
        If Not UDTExists("IXVINOR_AXE_Items") Then
            otable = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            otable.TableName = "IXVINOR_AXE_Items"
            otable.TableDescription = "Fenbetor : Synchronisations"
            otable.TableType = BoUTBTableType.bott_NoObject
            If otable.Add <> 0 Then modFileFormatTools.ReleaseComObject(otable) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(otable)
        End If

        If Not UDFExists("IXVINOR_AXE_Items", "ID") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Items"
            oField.Name = "ID"
            oField.Description = "Code Article"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Twenty characters; B1 stores it as column U_ID of @IXVINOR_AXE_Items.
            oField.Size = 20
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        If Not UDFExists("IXVINOR_AXE_Items", "TYPE") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Items"
            oField.Name = "TYPE"
            oField.Description = "Type Article"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oField.Size = 25
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        If Not UDFExists("IXVINOR_AXE_Items", "GAMME") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Items"
            oField.Name = "GAMME"
            oField.Description = "Gamme Article"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oField.Size = 10
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        If Not UDFExists("IXVINOR_AXE_Items", "LIGNE") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Items"
            oField.Name = "LIGNE"
            oField.Description = "Ligne Article"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oField.Size = 20
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        If Not UDFExists("IXVINOR_AXE_Items", "FR_DESC") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Items"
            oField.Name = "FR_DESC"
            oField.Description = "Désignation (FR)"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' French and English descriptions each take 50 characters.
            oField.Size = 50
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        If Not UDFExists("IXVINOR_AXE_Items", "EN_DESC") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Items"
            oField.Name = "EN_DESC"
            oField.Description = "Désignation (EN)"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oField.Size = 50
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        If Not UDFExists("IXVINOR_AXE_Items", "FR_SHORTDESC") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Items"
            oField.Name = "FR_SHORTDESC"
            oField.Description = "Désignation courte(FR)"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oField.Size = 20
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        If Not UDFExists("IXVINOR_AXE_Items", "EAN13") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Items"
            oField.Name = "EAN13"
            oField.Description = "Code EAN 13"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Exactly 13 characters, the length of an EAN-13 code.
            oField.Size = 13
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        If Not UDFExists("IXVINOR_AXE_Items", "isLot") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Items"
            oField.Name = "isLot"
            oField.Description = "Gestion des numéros de lot"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oField.Size = 1
            ' Same Y/N pattern as the item sync field, with one ValidValues.Add between the two
            ' values and a default of Y.
            oField.ValidValues.Value = "Y"
            oField.ValidValues.Description = "Oui"
            oField.ValidValues.Add()
            oField.ValidValues.Value = "N"
            oField.ValidValues.Description = "Non"
            oField.Mandatory = BoYesNoEnum.tYES
            oField.DefaultValue = "Y"
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        If Not UDFExists("IXVINOR_AXE_Items", "Poids") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Items"
            oField.Name = "Poids"
            oField.Description = "Poids"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            ' Each dimension is a db_Float with the measurement subtype, paired with a five-digit
            ' whole-number unit field: Poids with PoidsUnit, Larg with LargUnit, Long with
            ' LongUnit and Haut with HautUnit.
            oField.SubType = BoFldSubTypes.st_Measurement
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        If Not UDFExists("IXVINOR_AXE_Items", "PoidsUnit") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Items"
            oField.Name = "PoidsUnit"
            oField.Description = "Poids - Unité"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            ' EditSize 5 allows unit codes up to 99999.
            oField.EditSize = 5
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        If Not UDFExists("IXVINOR_AXE_Items", "Larg") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Items"
            oField.Name = "Larg"
            oField.Description = "Largeur"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oField.SubType = BoFldSubTypes.st_Measurement
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        If Not UDFExists("IXVINOR_AXE_Items", "LargUnit") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Items"
            oField.Name = "LargUnit"
            oField.Description = "Largeur - Unité"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oField.EditSize = 5
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        If Not UDFExists("IXVINOR_AXE_Items", "Long") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Items"
            oField.Name = "Long"
            oField.Description = "Longeur"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oField.SubType = BoFldSubTypes.st_Measurement
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        If Not UDFExists("IXVINOR_AXE_Items", "LongUnit") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Items"
            oField.Name = "LongUnit"
            oField.Description = "Longeur - Unité"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oField.EditSize = 5
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        If Not UDFExists("IXVINOR_AXE_Items", "Haut") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Items"
            oField.Name = "Haut"
            oField.Description = "Hauteur"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oField.SubType = BoFldSubTypes.st_Measurement
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        If Not UDFExists("IXVINOR_AXE_Items", "HautUnit") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Items"
            oField.Name = "HautUnit"
            oField.Description = "Hauteur - Unité"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            oField.EditSize = 5
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        '******************************************************************************************* *********************************** TABLES COMPLEMENTAIRES SAP


        If Not UDTExists("IXVINOR_AXE_Stock") Then
            ' Plain Code/Name table for item stock positions. Each row carries an item, a store
            ' code, a lot, a quantity and a position date.
            otable = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            otable.TableName = "IXVINOR_AXE_Stock"
            otable.TableDescription = "Fenbetor : Stock articles"
            otable.TableType = BoUTBTableType.bott_NoObject
            If otable.Add <> 0 Then modFileFormatTools.ReleaseComObject(otable) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(otable)
        End If

        If Not UDFExists("IXVINOR_AXE_Stock", "ID") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Stock"
            oField.Name = "ID"
            oField.Description = "Code Article"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oField.Size = 20
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        If Not UDFExists("IXVINOR_AXE_Stock", "Magasin") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Stock"
            oField.Name = "Magasin"
            oField.Description = "Magasin"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Four allowed values need three ValidValues.Add calls, one between each pair. The
            ' last entry, P, is filled without a following Add and is kept when the field is
            ' added. The descriptions match the Logistique, Ecart, Retour and Pilon column names
            ' in the stock-gap search.
            oField.ValidValues.Value = "D"
            oField.ValidValues.Description = "Logistique"
            oField.ValidValues.Add()
            oField.ValidValues.Value = "E"
            oField.ValidValues.Description = "Ecart"
            oField.ValidValues.Add()
            oField.ValidValues.Value = "R"
            oField.ValidValues.Description = "Retour"
            oField.ValidValues.Add()
            oField.ValidValues.Value = "P"
            oField.ValidValues.Description = "Pilon"
            ' Size is set after the values, and any order works before Add. The field is neither
            ' mandatory nor given a default, so a row may leave it empty.
            oField.Size = 1

            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        If Not UDFExists("IXVINOR_AXE_Stock", "LOT") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Stock"
            oField.Name = "LOT"
            oField.Description = "N° Lot"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Ten characters, while the batch field on OBTN takes 100, so a lot number longer than
            ' ten characters does not fit here.
            oField.Size = 10
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        If Not UDFExists("IXVINOR_AXE_Stock", "Qte") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Stock"
            oField.Name = "Qte"
            oField.Description = "Quantité"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            ' Decimal quantity using the company's quantity precision.
            oField.SubType = BoFldSubTypes.st_Quantity
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        If Not UDFExists("IXVINOR_AXE_Stock", "Date") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_Stock"
            oField.Name = "Date"
            oField.Description = "Date de position"
            ' db_Date, so the position date sorts as a date.
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Date
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        '******************************************************************************************* SUIVI TRACKING

        If Not UDTExists("IXVINOR_AXE_TRACKING") Then
            ' Plain Code/Name table for parcel tracking. Its five fields and two indexes follow in
            ' that order.
            otable = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            otable.TableName = "IXVINOR_AXE_TRACKING"
            otable.TableDescription = "Fenbetor : Suivi Tracking"
            otable.TableType = BoUTBTableType.bott_NoObject
            If otable.Add <> 0 Then modFileFormatTools.ReleaseComObject(otable) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(otable)
        End If

        If Not UDFExists("IXVINOR_AXE_TRACKING", "NoOL") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_TRACKING"
            oField.Name = "NoOL"
            oField.Description = "Numéro OL"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Twenty characters, twice the size of the IXVINOR_NoOrdre header field.
            oField.Size = 20
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        If Not UDFExists("IXVINOR_AXE_TRACKING", "NoTracking") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_TRACKING"
            oField.Name = "NoTracking"
            oField.Description = "Numéro Colis"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Thirty characters per parcel number.
            oField.Size = 30
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        If Not UDFExists("IXVINOR_AXE_TRACKING", "Status") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_TRACKING"
            oField.Name = "Status"
            oField.Description = "Code Status"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Thirty characters; this column also gets its own index below.
            oField.Size = 30
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        If Not UDFExists("IXVINOR_AXE_TRACKING", "Date") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_TRACKING"
            oField.Name = "Date"
            oField.Description = "Date Status"
            ' The status date is a db_Date.
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Date
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If


        If Not UDFExists("IXVINOR_AXE_TRACKING", "DateIntegr") Then
            oField = oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            oField.TableName = "IXVINOR_AXE_TRACKING"
            oField.Name = "DateIntegr"
            oField.Description = "Date intégration"
            oField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' The integration date is 30-character text, unlike the db_Date status date just above
            ' it.
            oField.Size = 30
            If oField.Add <> 0 Then modFileFormatTools.ReleaseComObject(oField) : Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            modFileFormatTools.ReleaseComObject(oField)
        End If

        ' Index checks take the physical name with the @ prefix and field names without U_, unlike
        ' the UDT and UDF calls above. This block must come after all tracking fields, since an
        ' index cannot cover a field that does not exist yet.
        If Not IndexExists("@IXVINOR_AXE_TRACKING", "Id") Then
            ' The Id index lists NoOL before NoTracking, so it serves lookups on the order number
            ' alone as well as on order and parcel together. A nonzero return counts as failure
            ' and stops the method with a message naming the index and table.
            If CreateIndex("@IXVINOR_AXE_TRACKING", "Id", "NoOL,NoTracking", False) <> 0 Then
                Throw New ExceptionSysteme("Impossible de créer l'index 'Id' pour la table '@IXVINOR_AXE_TRACKING' : " & oCompany.GetLastErrorDescription)
            End If
        End If

        If Not IndexExists("@IXVINOR_AXE_TRACKING", "Status") Then
            ' Single-column index for lookups by status code.
            If CreateIndex("@IXVINOR_AXE_TRACKING", "Status", "Status", False) <> 0 Then
                Throw New ExceptionSysteme("Impossible de créer l'index 'Status' pour la table '@IXVINOR_AXE_TRACKING' : " & oCompany.GetLastErrorDescription)
            End If
        End If


        '******************************************************************************************* REQUETES FORMATEES

        CheckFormatedSearch("IXVINOR_B1-EDI", "Ecart de stock SAP vs Fenbetor", "Select ISNULL(T1.ItemCode, v.Article) Article,    " & vbCrLf &
                            "isnull(T1.ItemName, 'Article inexistant dans SAP') Désignation ,    " & vbCrLf &
                            " v.Lot,V.Statut, V.StockSAP, V.EDI 'Prélèvement en cours',    " & vbCrLf &
                            " v.StockSAP-V.EDI as 'Disponible Théorique',  v.Logistique as 'Stock Fenbetor+',   " & vbCrLf &
                            " v.StockSAP-V.EDI-v.Logistique as 'Ecart de stock' ,v.Ecart as 'Ecart Fenbetor',   " & vbCrLf &
                            " v.Retour,v.Pilon from (     " & vbCrLf &
                            vbTab & " Select SAP.ItemCode Article,SAP.BatchNum Lot ,SAP.status Statut, SAP.StockSAP,   " & vbCrLf &
                            vbTab & "SAP.[Préparations EDI] EDI,  isnull(AXE.Logistique,0) Logistique,isnull(AXE.Ecart,0) Ecart,   " & vbCrLf &
                            vbTab & "isnull(AXE.Retour,0) Retour,isnull(AXE.Pilon,0) Pilon,     " & vbCrLf &
                            vbTab & "SAP.StockSAP-isnull(AXE.Logistique,0) as EcartSAPLogistique     " & vbCrLf &
                            vbTab & "from IXVINOR_vwSAP_Stock SAP     " & vbCrLf &
                            vbTab & "Left Join IXVINOR_vwFenbetor_Stock AXE on AXE.ItemCode=SAP.ItemCode and AXE.BatchNum=SAP.BatchNUM     " & vbCrLf &
                            vbTab & "union      " & vbCrLf &
                            vbTab & "Select AXE.ItemCode,AXE.BatchNum,isnull(SAP.status,''), isnull(SAP.StockSAP,0),   " & vbCrLf &
                            vbTab & "isnull(SAP.[Préparations EDI],0),  AXE.Logistique,AXE.Ecart,AXE.Retour,AXE.Pilon,     " & vbCrLf &
                            vbTab & "isnull(SAP.StockSAP,0)-isnull(AXE.Logistique,0) as EcartSAPLogistique    " & vbCrLf &
                            vbTab & "from IXVINOR_vwFenbetor_Stock AXE     " & vbCrLf &
                            vbTab & "Left Join IXVINOR_vwSAP_Stock SAP on AXE.ItemCode=SAP.ItemCode and AXE.BatchNum=SAP.BatchNUM  ) V    " & vbCrLf &
                            vbTab & " /* OIBT T2 */    " & vbCrLf &
                            vbTab & "left JOIN OITM T1 ON V.Article=T1.ItemCode     " & vbCrLf &
                            "Where V.EcartSAPLogistique <>0  and  V.EcartSAPLogistique<>V.EDI  " & vbCrLf &
                            "and (T1.ItemCode='[%0]' or '[%0]'='')     " & vbCrLf &
                            "and (V.Lot /* T2.BatchNum */ ='[%1]' or '[%1]'='')     " & vbCrLf &
                            "order by ISNULL(T1.ItemCode, v.Article)  ", Nothing, Nothing, "-1", Nothing, False)


        ' The stock-gap search above joins both stock views twice, once from each side, and
        ' combines them with UNION. Items found only in SAP or only at Fenbetor both appear, and
        ' rows found in both come out once. Example: StockSAP 100, picks in progress 10, Fenbetor
        ' Logistique 85 gives Disponible Théorique 90 and Ecart de stock 5. Its raw gap of 15
        ' differs from 10, so the row shows. With Logistique 90 the raw gap equals the 10 in
        ' progress and the row is hidden. "[%0]"-style markers are prompts, and an empty answer
        ' removes that filter through the "or '[%n]'=''" branch.
        CheckFormatedSearch("IXVINOR_B1-EDI", "Suivi des colis Pelvalia", "select T0.CardCode, T0.docEntry, T0.DocNum , T0.U_IXVINOR_NoOrdre , V.U_NoTracking 'No Colis', V.Statut, V.U_Date 'Date Statut' from ODLN T0 " & vbCrLf &
                            "CROSS APPLY IXVINOR_AXE_fnGetTracking(T0.U_IXVINOR_NoOrdre,'Y')V " & vbCrLf &
                            "where T0.U_IXVINOR_NoOrdre <> '' " & vbCrLf &
                            "and (T0.CardCode = '[%0]' or '[%0]'='') " & vbCrLf &
                            "and (T0.U_IXVINOR_NoOrdre  = '[%2]' or '[%2]'='') " & vbCrLf &
                            "and (V.U_NoTracking /* SELECT * from DLN1 T1 Where T1.U_IXVINOR_Fenbetor_Colis=*/ = '[%1]' or '[%1]'='')", Nothing, Nothing, "-1", Nothing, False)

        ' Both tracking searches for a delivery use the same query shape. Deliveries from ODLN are
        ' cross-applied to the tracking function, so a delivery for which it returns no rows is
        ' left out. The <> '' test also drops deliveries whose order number is empty or NULL.
        ' Prompts appear in the order %0 (business partner), %2 (order number), %1 (parcel). This
        ' variant adds V.IsError = 'Y' and so lists only rows flagged as errors.
        CheckFormatedSearch("IXVINOR_B1-EDI", "Suivi des colis Pelvalia en erreur", "select T0.CardCode, T0.docEntry, T0.DocNum , T0.U_IXVINOR_NoOrdre , V.U_NoTracking 'No Colis', V.Statut, V.U_Date 'Date Statut' from ODLN T0 " & vbCrLf &
                             "CROSS APPLY IXVINOR_AXE_fnGetTracking(T0.U_IXVINOR_NoOrdre,'Y')V " & vbCrLf &
                             "where T0.U_IXVINOR_NoOrdre <> '' " & vbCrLf &
                             "and V.IsError = 'Y' " & vbCrLf &
                             "and (T0.CardCode = '[%0]' or '[%0]'='') " & vbCrLf &
                             "and (T0.U_IXVINOR_NoOrdre  = '[%2]' or '[%2]'='') " & vbCrLf &
                             "and (V.U_NoTracking /* SELECT * from DLN1 T1 Where T1.U_IXVINOR_Fenbetor_Colis=*/ = '[%1]' or '[%1]'='')", Nothing, Nothing, "-1", Nothing, False)

        ' Passes 'N' to the tracking function instead of 'Y'. The order-number prompt %2 has no
        ' empty fallback, so it must be answered: an empty answer matches only '', which the <> ''
        ' test already excludes, giving no rows. ROW_NUMBER ordered by V.Row numbers the results
        ' 1, 2, 3. ORDER BY 1 sorts on that ID, so rows come out in V.Row order.
        CheckFormatedSearch("IXVINOR_B1-EDI", "Historique statut colis", "select ROW_NUMBER () over (order by V.Row) as ID,  T0.U_IXVINOR_NoOrdre , V.U_NoTracking 'No Colis', V.Statut, V.U_Date 'Date Statut' from ODLN T0 " & vbCrLf &
                             "CROSS APPLY IXVINOR_AXE_fnGetTracking(T0.U_IXVINOR_NoOrdre,'N')V " & vbCrLf &
                             "where T0.U_IXVINOR_NoOrdre <> '' " & vbCrLf &
                             "and (T0.U_IXVINOR_NoOrdre  = '[%2]' ) " & vbCrLf &
                             "and (V.U_NoTracking /* SELECT * from DLN1 T1 Where T1.U_IXVINOR_Fenbetor_Colis=*/ = '[%1]' or '[%1]'='')" & vbCrLf &
                             "order by 1", Nothing, Nothing, "-1", Nothing, False)

    End Sub

End Class
