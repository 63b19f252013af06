' Installs, into an SAP Business One company through the DI API, the user-defined fields and
' tables that the Fenbetor file format uses, then registers a saved formatted search that compares
' stock between the two systems. CheckInstall first runs the base format's install, then walks a
' fixed sequence of blocks. Each block asks SBOTools whether a field or table exists and, only
' when it is absent, builds a metadata object, adds it and releases it. Order matters: each user
' table is created before the fields placed in it, and before the order-header field that links to
' it. Any failed Add goes through EchecAjout, which turns the company's last error into an
' ExceptionSysteme that the caller throws.
Partial Public Class Format_Fenbetor : Inherits clsFileFormatType

    ''' <summary>
    ''' Creates the ERP custom fields and tables the Fenbetor format relies on, plus a saved
    ''' stock-comparison query. Every step first checks whether the object exists, so running this
    ''' again on an installed company adds only what is absent. The first failed Add throws and
    ''' stops the run. Objects created before the failure stay in place, and the next run resumes
    ''' after them.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)

        ' The shared install steps of the base format run before any Fenbetor-specific object is
        ' added.
        MyBase.CheckInstall(oCompany)
        ' Both variables are reused by every block below. Each block assigns a fresh object from
        ' GetBusinessObject and releases it before the next block starts, so at most one metadata
        ' object is alive at a time, as the DI API expects when metadata objects are added one
        ' after another.
        Dim oUserField As SAPbobsCOM.UserFieldsMD
        Dim oUserTable As SAPbobsCOM.UserTablesMD

        ' Every block follows this shape. The existence check uses only the table and field name,
        ' so a field that is already present is left untouched even if its type or size differs
        ' from what is set here; editing a definition below does not change a company that is
        ' already installed.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("RDR1", "IXVINOR_Fenbetor_Qte") Then
            ' GetBusinessObject returns a plain object that CType casts to the field metadata
            ' interface. A new object is requested in each block because the previous one has
            ' already been released and cannot be reused.
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            ' RDR1 is the sales order line table, so this field and the four that follow are
            ' stored per order line.
            oUserField.TableName = "RDR1"
            oUserField.Name = "IXVINOR_Fenbetor_Qte"
            oUserField.Description = "Qte à servir"
            ' db_Float with the st_Quantity subtype gives a decimal quantity column. The same
            ' pairing is used for the other quantity fields in this method and for the Cpt
            ' counter.
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Quantity
            ' Add returns 0 on success. On any other value EchecAjout releases oUserField itself,
            ' so the release on the next line runs only on success; adding a release before the
            ' Throw would free the object twice.
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If

        ' A second quantity column on the same order lines. It is defined exactly like
        ' IXVINOR_Fenbetor_Qte apart from its name and description.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("RDR1", "IXVINOR_Fenbetor_Prep") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "RDR1"
            oUserField.Name = "IXVINOR_Fenbetor_Prep"
            oUserField.Description = "Qte en cours de préparation"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Quantity
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If

        If Not IXVINOR_SBOClass.SBOTools.UDFExists("RDR1", "IXVINOR_Fenbetor_Lots") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "RDR1"
            oUserField.Name = "IXVINOR_Fenbetor_Lots"
            oUserField.Description = "Détails des lots préparés"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Size limits this line-level text to 254 characters, the widest Alpha field created
            ' on RDR1.
            oUserField.Size = 254
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If

        If Not IXVINOR_SBOClass.SBOTools.UDFExists("RDR1", "IXVINOR_Fenbetor_Colis") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "RDR1"
            oUserField.Name = "IXVINOR_Fenbetor_Colis"
            oUserField.Description = "Détails des colis expédiés"
            ' db_Memo is given no Size here, unlike every Alpha field in this method, so the
            ' parcel details are not bounded by a character count set in this code.
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If

        If Not IXVINOR_SBOClass.SBOTools.UDFExists("RDR1", "IXVINOR_Fenbetor_Line") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "RDR1"
            oUserField.Name = "IXVINOR_Fenbetor_Line"
            oUserField.Description = "No Ligne ordre"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Size 5 allows a line reference of at most five characters. It is stored as text, so
            ' any leading zeros in the value are kept as written.
            oUserField.Size = 5
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If

        ' The order's carrier code, written in the 4 characters of the ASO order file and required by the save check.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("ORDR", "IXVINOR_Type_Transp") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_Type_Transp"
            oUserField.Description = "Code transporteur"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 4
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If

        ' From here to IXVINOR_LivInstruc the fields go on ORDR, the sales order header, while the
        ' five fields above sit on RDR1, its line table.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("ORDR", "IXVINOR_NoOrdre") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_NoOrdre"
            oUserField.Description = "Numéro d'ordre"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 10
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("ORDR", "IXVINOR_Dte_Recu") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_Dte_Recu"
            oUserField.Description = "Recu le"
            ' The three Dte fields are Alpha text of up to 30 characters, not db_Date like
            ' IXVINOR_AXE_Liv further down. Their values are kept exactly as written and sort in
            ' SQL as strings.
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 30
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("ORDR", "IXVINOR_Dte_Prepare") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_Dte_Prepare"
            oUserField.Description = "Préparée le"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 30
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' Same text shape as IXVINOR_Dte_Recu and IXVINOR_Dte_Prepare; the three blocks differ
        ' only in name and description.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("ORDR", "IXVINOR_Dte_Expe") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_Dte_Expe"
            oUserField.Description = "Expédiée le"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 30
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("ORDR", "IXVINOR_Info") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_Info"
            oUserField.Description = "Informations"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Free text of up to 250 characters. The delivery instruction field just below is
            ' narrower, at 120 characters.
            oUserField.Size = 250
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("ORDR", "IXVINOR_LivInstruc") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_LivInstruc"
            oUserField.Description = "Instructions de livraison"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 120
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        '''''''''Instructions de colisage stockées dans l'en-tête commande'''''''''
        If Not IXVINOR_SBOClass.SBOTools.UDTExists("IXVINOR_AXE_ICOL1") Then
            ' A user table must exist before any field can be added to it, so this block precedes
            ' Code_Instr and the linked ORDR field.
            oUserTable = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables), SAPbobsCOM.UserTablesMD)
            oUserTable.TableName = "IXVINOR_AXE_ICOL1"
            oUserTable.TableDescription = "Instructions de colisage n°1"
            ' bott_NoObject makes a plain table that is not bound to a registered user-defined
            ' object, so its rows carry only the standard Code and Name columns plus the fields
            ' added here.
            oUserTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            If oUserTable.Add() <> 0 Then Throw EchecAjout(oCompany, oUserTable)
            modFileFormatTools.ReleaseComObject(oUserTable)
        End If
        ' The field is checked separately from its table, so a run that stopped between the table
        ' Add and this field Add completes the table on the next run.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_AXE_ICOL1", "Code_Instr") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "IXVINOR_AXE_ICOL1"
            oUserField.Name = "Code_Instr"
            oUserField.Description = "Code instruction"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Code_Instr holds at most three characters.
            oUserField.Size = 3
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If

        ' This field depends on the IXVINOR_AXE_ICOL1 table created above. Moving it before that
        ' block would make the linked-table Add fail on a fresh company.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("ORDR", "IXVINOR_ColInstr1") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_ColInstr1"
            oUserField.Description = "Instructions de colisage"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 8
            ' LinkedTable points the field at the rows of IXVINOR_AXE_ICOL1 instead of leaving it
            ' as free text, which is why that table has to exist before this Add.
            oUserField.LinkedTable = "IXVINOR_AXE_ICOL1"
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If

        'Date livraison (Factures)
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("ORDR", "IXVINOR_AXE_Liv") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "ORDR"
            oUserField.Name = "IXVINOR_AXE_Liv"
            oUserField.Description = "Date livraison (Factures)"
            ' This is the only order-header date stored as db_Date, so it holds a real date value
            ' rather than the text used by the Dte fields.
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Date
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If

        '''''''''Numerotation des fichiers'''''''''
        If Not IXVINOR_SBOClass.SBOTools.UDTExists("IXVINOR_AXE_Nums") Then
            ' Created before its four fields (TypeFichier, Prefixe, Cpt, Suffixe), so that each
            ' field Add has a table to attach to.
            oUserTable = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables), SAPbobsCOM.UserTablesMD)
            oUserTable.TableName = "IXVINOR_AXE_Nums"
            oUserTable.TableDescription = "Numérotation des fichiers"
            oUserTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            If oUserTable.Add() <> 0 Then Throw EchecAjout(oCompany, oUserTable)
            modFileFormatTools.ReleaseComObject(oUserTable)
        End If
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_AXE_Nums", "TypeFichier") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "IXVINOR_AXE_Nums"
            oUserField.Name = "TypeFichier"
            oUserField.Description = "Type de fichiers"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 1
            ' Only one valid value is set and ValidValues.Add is never called, so TypeFichier
            ' accepts only L. A second file type would need an Add call before the next Value is
            ' set, as the SYNC fields below do.
            oUserField.ValidValues.Value = "L"
            oUserField.ValidValues.Description = "Ordre de livraison"
            ' The field is mandatory and its DefaultValue is L, so a row added without a type
            ' still receives L.
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUserField.DefaultValue = "L"
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_AXE_Nums", "Prefixe") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "IXVINOR_AXE_Nums"
            oUserField.Name = "Prefixe"
            oUserField.Description = "Prefixe du numéro"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Prefixe and Suffixe are both capped at four characters.
            oUserField.Size = 4
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_AXE_Nums", "Cpt") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "IXVINOR_AXE_Nums"
            oUserField.Name = "Cpt"
            oUserField.Description = "Position du compteur"
            ' The counter uses the quantity float type, so it is stored as a decimal number rather
            ' than an integer, and code that reads it gets a floating-point value.
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Quantity
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_AXE_Nums", "Suffixe") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "IXVINOR_AXE_Nums"
            oUserField.Name = "Suffixe"
            oUserField.Description = "Suffixe du numéro"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 4
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If

        '''''''''Synchronisation Article'''''''''
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OITM", "IXVINOR_AXE_SYNC") Then
            ' Synchronisation flag on items (OITM), restricted to Y or N.
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "OITM"
            oUserField.Name = "IXVINOR_AXE_SYNC"
            oUserField.Description = "Fenbetor : Synchronisation"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 1
            ' ValidValues starts with one empty entry. Value and Description fill that entry,
            ' ValidValues.Add appends a new entry and moves to it, and N then fills the new one,
            ' giving two allowed values.
            oUserField.ValidValues.Value = "Y"
            oUserField.ValidValues.Description = "Oui"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "N"
            oUserField.ValidValues.Description = "Non"
            ' The field is mandatory with a default of Y, so a new item is flagged Y unless
            ' something else is set.
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUserField.DefaultValue = "Y"
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ''LOT''
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OBTN", "IXVINOR_AXE_LOT") Then
            ' Batch-level field on OBTN, 100 characters wide, much wider than the 10-character LOT
            ' column of IXVINOR_AXE_Stock below.
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "OBTN"
            oUserField.Name = "IXVINOR_AXE_LOT"
            oUserField.Description = "Fenbetor : Numéro de lot"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 100
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' Status text of up to 250 characters on each item.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OITM", "IXVINOR_AXE_STATE") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "OITM"
            oUserField.Name = "IXVINOR_AXE_STATE"
            oUserField.Description = "Fenbetor : Status"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 250
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' Size 20 matches FR_SHORTDESC in IXVINOR_AXE_Items.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OITM", "IXVINOR_AXE_DESC") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "OITM"
            oUserField.Name = "IXVINOR_AXE_DESC"
            oUserField.Description = "Fenbetor : Désignation courte"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 20
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' This field sits on OITB, the item group table, rather than on OITM. Its size 25 matches
        ' the TYPE column of IXVINOR_AXE_Items.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OITB", "IXVINOR_AXE_TYPE") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "OITB"
            oUserField.Name = "IXVINOR_AXE_TYPE"
            oUserField.Description = "Fenbetor : Type article"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 25
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If

        ''Position de stocks''
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("OWHS", "IXVINOR_AXE_SYNC") Then
            ' Same field name as the OITM synchronisation flag, but on OWHS, the warehouse table.
            ' UDFExists is checked per table, so each table gets its own copy with the same Y/N
            ' values and default Y.
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "OWHS"
            oUserField.Name = "IXVINOR_AXE_SYNC"
            oUserField.Description = "Fenbetor : Synchronisation"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 1
            oUserField.ValidValues.Value = "Y"
            oUserField.ValidValues.Description = "Oui"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "N"
            oUserField.ValidValues.Description = "Non"
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUserField.DefaultValue = "Y"
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If

        ' Table created before its nine fields. A run that failed partway through resumes with
        ' whichever of its fields are still missing.
        If Not IXVINOR_SBOClass.SBOTools.UDTExists("IXVINOR_AXE_Items") Then
            oUserTable = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables), SAPbobsCOM.UserTablesMD)
            oUserTable.TableName = "IXVINOR_AXE_Items"
            oUserTable.TableDescription = "Fenbetor : Synchronisations"
            oUserTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            If oUserTable.Add() <> 0 Then Throw EchecAjout(oCompany, oUserTable)
            modFileFormatTools.ReleaseComObject(oUserTable)
        End If

        ' ID is a user column of size 20, separate from the Code and Name columns that every user
        ' table has.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_AXE_Items", "ID") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "IXVINOR_AXE_Items"
            oUserField.Name = "ID"
            oUserField.Description = "Code Article"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 20
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' Size 25, the same width as IXVINOR_AXE_TYPE on OITB.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_AXE_Items", "TYPE") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "IXVINOR_AXE_Items"
            oUserField.Name = "TYPE"
            oUserField.Description = "Type Article"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 25
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' Range code of up to 10 characters.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_AXE_Items", "GAMME") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "IXVINOR_AXE_Items"
            oUserField.Name = "GAMME"
            oUserField.Description = "Gamme Article"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 10
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' Line code of up to 20 characters.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_AXE_Items", "LIGNE") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "IXVINOR_AXE_Items"
            oUserField.Name = "LIGNE"
            oUserField.Description = "Ligne Article"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 20
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' French and English descriptions both allow 50 characters.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_AXE_Items", "FR_DESC") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "IXVINOR_AXE_Items"
            oUserField.Name = "FR_DESC"
            oUserField.Description = "Désignation (FR)"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 50
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_AXE_Items", "EN_DESC") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "IXVINOR_AXE_Items"
            oUserField.Name = "EN_DESC"
            oUserField.Description = "Désignation (EN)"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 50
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' Short description of up to 20 characters, the same width as IXVINOR_AXE_DESC on OITM.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_AXE_Items", "FR_SHORTDESC") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "IXVINOR_AXE_Items"
            oUserField.Name = "FR_SHORTDESC"
            oUserField.Description = "Désignation courte(FR)"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 20
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' Text field of exactly 13 characters. Because it is stored as text rather than as a
        ' number, any leading zeros in the code are kept.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_AXE_Items", "EAN13") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "IXVINOR_AXE_Items"
            oUserField.Name = "EAN13"
            oUserField.Description = "Code EAN 13"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 13
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' Y/N flag built with the same fill-then-Add pattern as the SYNC fields, mandatory with a
        ' default of Y.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_AXE_Items", "isLot") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "IXVINOR_AXE_Items"
            oUserField.Name = "isLot"
            oUserField.Description = "Gestion des numéros de lot"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 1
            oUserField.ValidValues.Value = "Y"
            oUserField.ValidValues.Description = "Oui"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "N"
            oUserField.ValidValues.Description = "Non"
            oUserField.Mandatory = SAPbobsCOM.BoYesNoEnum.tYES
            oUserField.DefaultValue = "Y"
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If

        ''Stocks''
        If Not IXVINOR_SBOClass.SBOTools.UDTExists("IXVINOR_AXE_Stock") Then
            ' Stock position table. It is created before its five fields, and the saved search
            ' below does not query it by name.
            oUserTable = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables), SAPbobsCOM.UserTablesMD)
            oUserTable.TableName = "IXVINOR_AXE_Stock"
            oUserTable.TableDescription = "Fenbetor : Stock articles"
            oUserTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            If oUserTable.Add() <> 0 Then Throw EchecAjout(oCompany, oUserTable)
            modFileFormatTools.ReleaseComObject(oUserTable)
        End If

        ' Item code column of 20 characters, the same width as ID in IXVINOR_AXE_Items.
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_AXE_Stock", "ID") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "IXVINOR_AXE_Stock"
            oUserField.Name = "ID"
            oUserField.Description = "Code Article"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserField.Size = 20
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_AXE_Stock", "Magasin") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "IXVINOR_AXE_Stock"
            oUserField.Name = "Magasin"
            oUserField.Description = "Magasin"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' Four valid values use the same fill-then-Add pattern: three Add calls give four
            ' entries, because the first entry exists before any Add. Unlike the Y/N fields,
            ' Magasin has no Mandatory flag or default, so a row may leave it empty.
            oUserField.ValidValues.Value = "D"
            oUserField.ValidValues.Description = "Logistique"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "E"
            oUserField.ValidValues.Description = "Ecart"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "R"
            oUserField.ValidValues.Description = "Retour"
            oUserField.ValidValues.Add()
            oUserField.ValidValues.Value = "P"
            oUserField.ValidValues.Description = "Pilon"
            ' Size is assigned after ValidValues here. All properties are sent together at Add, so
            ' the order of these assignments does not affect the result.
            oUserField.Size = 1
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_AXE_Stock", "LOT") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "IXVINOR_AXE_Stock"
            oUserField.Name = "LOT"
            oUserField.Description = "N° Lot"
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' LOT allows only 10 characters, while the OBTN batch field above allows 100.
            oUserField.Size = 10
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_AXE_Stock", "Qte") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "IXVINOR_AXE_Stock"
            oUserField.Name = "Qte"
            oUserField.Description = "Quantité"
            ' Quantity held as a decimal float, like the other quantity fields.
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserField.SubType = SAPbobsCOM.BoFldSubTypes.st_Quantity
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        If Not IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_AXE_Stock", "Date") Then
            oUserField = CType(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserField.TableName = "IXVINOR_AXE_Stock"
            oUserField.Name = "Date"
            oUserField.Description = "Date de position"
            ' Position date stored as a real date value.
            oUserField.Type = SAPbobsCOM.BoFieldTypes.db_Date
            If oUserField.Add() <> 0 Then Throw EchecAjout(oCompany, oUserField)
            modFileFormatTools.ReleaseComObject(oUserField)
        End If
        ' Registers the stock-comparison search under category IXVINOR_B1-EDI. The inner UNION of
        ' two LEFT JOINs on ItemCode and BatchNum acts as a full outer join: SAP-only rows get
        ' Fenbetor amounts of 0, Fenbetor-only rows get SAP stock 0, and matched rows with equal
        ' values in both branches are merged by UNION. A row stays when StockSAP minus Logistique
        ' is neither 0 nor equal to EDI. Example: StockSAP 100, EDI 10 and Logistique 90 give 10,
        ' which equals EDI, so the row is hidden; Logistique 85 gives 15, so the row is shown with
        ' Ecart de stock 5. An empty [%0] or [%1] turns off the item or batch filter.
        IXVINOR_SBOClass.SBOTools.CheckFormatedSearch("IXVINOR_B1-EDI", "Ecart de stock SAP vs Fenbetor", _
                    "Select ISNULL(T1.ItemCode, v.Article) Article,    " & vbNewLine & _
                    "isnull(T1.ItemName, 'Article inexistant dans SAP') Désignation ,    " & vbNewLine & _
                    " v.Lot,V.Statut, V.StockSAP, V.EDI 'Prélèvement en cours',    " & vbNewLine & _
                    " v.StockSAP-V.EDI as 'Disponible Théorique',  v.Logistique as 'Stock Fenbetor+',   " & vbNewLine & _
                    " v.StockSAP-V.EDI-v.Logistique as 'Ecart de stock' ,v.Ecart as 'Ecart Fenbetor',   " & vbNewLine & _
                    " v.Retour,v.Pilon from (     " & vbNewLine & _
                    vbTab & " Select SAP.ItemCode Article,SAP.BatchNum Lot ,SAP.status Statut, SAP.StockSAP,   " & vbNewLine & _
                    vbTab & "SAP.[Préparations EDI] EDI,  isnull(AXE.Logistique,0) Logistique,isnull(AXE.Ecart,0) Ecart,   " & vbNewLine & _
                    vbTab & "isnull(AXE.Retour,0) Retour,isnull(AXE.Pilon,0) Pilon,     " & vbNewLine & _
                    vbTab & "SAP.StockSAP-isnull(AXE.Logistique,0) as EcartSAPLogistique     " & vbNewLine & _
                    vbTab & "from IXVINOR_vwSAP_Stock SAP     " & vbNewLine & _
                    vbTab & "Left Join IXVINOR_vwFenbetor_Stock AXE on AXE.ItemCode=SAP.ItemCode and AXE.BatchNum=SAP.BatchNUM     " & vbNewLine & _
                    vbTab & "union      " & vbNewLine & _
                    vbTab & "Select AXE.ItemCode,AXE.BatchNum,isnull(SAP.status,''), isnull(SAP.StockSAP,0),   " & vbNewLine & _
                    vbTab & "isnull(SAP.[Préparations EDI],0),  AXE.Logistique,AXE.Ecart,AXE.Retour,AXE.Pilon,     " & vbNewLine & _
                    vbTab & "isnull(SAP.StockSAP,0)-isnull(AXE.Logistique,0) as EcartSAPLogistique    " & vbNewLine & _
                    vbTab & "from IXVINOR_vwFenbetor_Stock AXE     " & vbNewLine & _
                    vbTab & "Left Join IXVINOR_vwSAP_Stock SAP on AXE.ItemCode=SAP.ItemCode and AXE.BatchNum=SAP.BatchNUM  ) V    " & vbNewLine & _
                    vbTab & " /* OIBT T2 */    " & vbNewLine & _
                    vbTab & "left JOIN OITM T1 ON V.Article=T1.ItemCode     " & vbNewLine & _
                    "Where V.EcartSAPLogistique <>0  and  V.EcartSAPLogistique<>V.EDI  " & vbNewLine & _
                    "and (T1.ItemCode='[%0]' or '[%0]'='')     " & vbNewLine & _
                    "and (V.Lot /* T2.BatchNum */ ='[%1]' or '[%1]'='')     " & vbNewLine & _
                    "order by ISNULL(T1.ItemCode, v.Article)  " _
                    , Nothing, Nothing, "-1", Nothing, False)

    End Sub

    ''' <summary>
    ''' Reads the company's last error text, releases the metadata object whose Add failed and
    ''' returns the exception to throw.
    ''' </summary>
    Private Shared Function EchecAjout(ByVal oCompany As SAPbobsCOM.Company, ByVal oObjet As Object) As ExceptionSysteme
        ' The message is read first, right after the failed Add, so the text describes that
        ' failure.
        Dim sMessage As String = oCompany.GetLastErrorDescription()
        ' The failed object is released here because the Throw in CheckInstall skips that block's
        ' own release.
        modFileFormatTools.ReleaseComObject(oObjet)
        ' The exception is returned rather than thrown, so each caller writes Throw
        ' EchecAjout(...) and the exception is raised from inside CheckInstall.
        Return New ExceptionSysteme(sMessage)
    End Function

End Class
