' Exports one customer delivery (object type 15) as an XML shipment file for carrier shipping
' software, and imports the processed file back to record its status and per-package tracking
' numbers. CheckInstall and CheckSQLInstall must run first: they create the user tables and fields
' and the table functions SYMETIX_fnUPSGetShipDef and SYMETIX_fnUPSGetPackages, which GenereDoc
' reads through DoExtractXML. DoExtractXML checks the mandatory columns, then ExtractVals turns
' each column named Group.Element into nested XML elements. On import, OpenFile loads the file
' named by Me(0) into the XmlDoc field, and UpdateDoc matches it to the delivery by DocNum before
' writing back.
Imports System.xml
Imports ADODB
Imports System.IO
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.SBOTools.DI
Imports IXVINOR_SBOClass.SBOTools
Imports IXVINOR_ClassLib.Objets

Public Class Format_UPS
    Inherits clsFileFormatType
    ''' <summary>
    ''' Holds the parsed import file that UpdateDoc reads ProcessStatus and the tracking numbers
    ''' from. It stays loaded between calls and is reparsed by OpenFile only when the file path
    ''' changes.
    ''' </summary>
    Dim XmlDoc As System.Xml.XmlDocument

    Public Sub New()
        FormatID = "UPS_AUTO_IMP"
        FormatName = "UPS Auto Import Wolrdship"
        'Proprietes de base pour ce format.
        Me.isExportable = True
        Me.isImportable = True
        ' Not concatenable: each generated file carries exactly one delivery. This matches
        ' DocCount returning 1 and GetBaseNum reading a single number from the file name.
        Me.isConcatenable = False
        Me.isMasterDataEnabled = False
        ' UpdateDoc does no document status check of its own, so whatever this flag lets the base
        ' class pass on reaches it.
        Me.updateCloturedDocs = True
    End Sub

    ''' <summary>
    ''' No taxes are read on import; the import only writes a status field and package tracking
    ''' numbers onto an existing delivery.
    ''' </summary>
    Public Overrides ReadOnly Property withImportTaxes() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Creates the user tables and fields that the export functions and the import rely on. Every
    ''' block checks for existence first, so repeated calls are harmless. Order matters: a table
    ''' must exist before a field is added to it or a field links to it. On a DI failure the
    ''' metadata object is released before the throw, so no COM object is left alive.
    ''' </summary>
    Public Overrides Sub CheckInstall(ByRef oCompany As SAPbobsCOM.Company)
        Dim oUserTable As SAPbobsCOM.UserTablesMD
        Dim oUserFieldsMD As SAPbobsCOM.UserFieldsMD

        ' The base class installs its own fields before this format adds its own.
        Call MyBase.CheckInstall(oCompany)

        '=========================================================
        'Création des champs spécifiques a ce format
        'ajouter ici tout les champs necessaires pour le fonctionnement
        'du format que vous créer.
        'par exemple CardCode, DiNum, DocEntry, QRY_URL, ...
        '=========================================================

        'Specific code per format
        SBOTools.SBOcomp = oCompany

        ' The DI API adds the "@" prefix to user table names; that is why the field check below
        ' uses "@SYMETIX_PREPARATEUR" while TableName omits it.
        If SBOTools.UDTExists("SYMETIX_PREPARATEUR") = False Then
            oUserTable = DirectCast(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables), SAPbobsCOM.UserTablesMD)
            oUserTable.TableName = "SYMETIX_PREPARATEUR"
            oUserTable.TableDescription = "Préparateurs"
            ' A plain table with no business object. Its Code is what ODLN.U_SYMETIX_PREPARATEUR
            ' stores and what the ship-definition function joins on.
            oUserTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ' Add returns 0 on success. Any other value raises the DI error text, which stops the
            ' install and leaves the later tables and fields uncreated until the next run.
            If oUserTable.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserTable)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUserTable)
        End If

        ' Maps a preparer to an OHEM employee; the ship-definition function takes the sender's
        ' contact name and phone from that employee.
        If SBOTools.UDFExists("@SYMETIX_PREPARATEUR", "UPS_EMPID") = False Then
            oUserFieldsMD = DirectCast(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserFieldsMD.TableName = "SYMETIX_PREPARATEUR"
            oUserFieldsMD.Name = "UPS_EMPID"
            oUserFieldsMD.Description = "Salarié UPS"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 10
            If oUserFieldsMD.Add() <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserFieldsMD)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUserFieldsMD)
        End If

        ' Delivery header link to the preparer table; its value selects the sender contact in
        ' SYMETIX_fnUPSGetShipDef.
        If SBOTools.UDFExists("ODLN", "SYMETIX_PREPARATEUR") = False Then
            oUserFieldsMD = DirectCast(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserFieldsMD.TableName = "ODLN"
            oUserFieldsMD.Name = "SYMETIX_PREPARATEUR"
            oUserFieldsMD.Description = "Préparateur"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.LinkedTable = "SYMETIX_PREPARATEUR"
            oUserFieldsMD.Size = 30
            If oUserFieldsMD.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserFieldsMD)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUserFieldsMD)
        End If

        ' Lookup table for the service code. The value chosen on the delivery becomes
        ' ShipmentInformation.ServiceType, which the export requires to be non-empty.
        If SBOTools.UDTExists("SYMETIX_UPS_SrvType") = False Then
            oUserTable = DirectCast(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables), SAPbobsCOM.UserTablesMD)
            oUserTable.TableName = "SYMETIX_UPS_SrvType"
            oUserTable.TableDescription = "Type de service UPS"
            oUserTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            If oUserTable.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserTable)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUserTable)
        End If

        If SBOTools.UDFExists("ODLN", "SYMETIX_UPS_SrvType") = False Then
            oUserFieldsMD = DirectCast(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserFieldsMD.TableName = "ODLN"
            oUserFieldsMD.Name = "SYMETIX_UPS_SrvType"
            oUserFieldsMD.Description = "Type de service UPS"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.LinkedTable = "SYMETIX_UPS_SRVTYPE"
            oUserFieldsMD.Size = 30
            If oUserFieldsMD.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserFieldsMD)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUserFieldsMD)
        End If

        If SBOTools.UDTExists("SYMETIX_UPS_PackType") = False Then
            oUserTable = DirectCast(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables), SAPbobsCOM.UserTablesMD)
            oUserTable.TableName = "SYMETIX_UPS_PackType"
            oUserTable.TableDescription = "Type d'emballages UPS"
            oUserTable.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            If oUserTable.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserTable)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUserTable)
        End If

        ' Attached to OPKG, the package-type master, so each package type maps to one carrier
        ' code. A package whose type has no code stops the export.
        If SBOTools.UDFExists("OPKG", "SYMETIX_UPS_PackType") = False Then
            oUserFieldsMD = DirectCast(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserFieldsMD.TableName = "OPKG"
            oUserFieldsMD.Name = "SYMETIX_UPS_PackType"
            oUserFieldsMD.Description = "Type d'emballage UPS"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.LinkedTable = "SYMETIX_UPS_PACKTYPE"
            oUserFieldsMD.Size = 30
            If oUserFieldsMD.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserFieldsMD)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUserFieldsMD)
        End If

        ' CRD1 holds the partner's address rows. The ship-to row's value is the second choice for
        ' ShipTo.Telephone, after the delivery's own U_SYMETIX_UPS_Tel.
        If SBOTools.UDFExists("CRD1", "SYMETIX_UPS_Tel") = False Then
            oUserFieldsMD = DirectCast(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserFieldsMD.TableName = "CRD1"
            oUserFieldsMD.Name = "SYMETIX_UPS_Tel"
            oUserFieldsMD.Description = "Téléphone"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_Phone
            If oUserFieldsMD.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserFieldsMD)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUserFieldsMD)
        End If

        ' Address-level contact name, the second choice for ShipTo.Attention after the delivery's
        ' own value.
        If SBOTools.UDFExists("CRD1", "SYMETIX_UPS_CONTACT") = False Then
            oUserFieldsMD = DirectCast(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserFieldsMD.TableName = "CRD1"
            oUserFieldsMD.Name = "SYMETIX_UPS_CONTACT"
            oUserFieldsMD.Description = "Contact"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_Phone
            If oUserFieldsMD.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserFieldsMD)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUserFieldsMD)
        End If

        ' The same phone and contact pair is also added on the sales order header (ORDR).
        If SBOTools.UDFExists("ORDR", "SYMETIX_UPS_Tel") = False Then
            oUserFieldsMD = DirectCast(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserFieldsMD.TableName = "ORDR"
            oUserFieldsMD.Name = "SYMETIX_UPS_Tel"
            oUserFieldsMD.Description = "Téléphone"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_Phone
            If oUserFieldsMD.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserFieldsMD)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUserFieldsMD)
        End If

        If SBOTools.UDFExists("ORDR", "SYMETIX_UPS_CONTACT") = False Then
            oUserFieldsMD = DirectCast(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserFieldsMD.TableName = "ORDR"
            oUserFieldsMD.Name = "SYMETIX_UPS_CONTACT"
            oUserFieldsMD.Description = "Contact"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_Phone
            If oUserFieldsMD.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserFieldsMD)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUserFieldsMD)
        End If

        ' Manual package weight; when it is non-zero, SYMETIX_fnUPSGetPackages uses it instead of
        ' the weight computed from the item lines.
        If SBOTools.UDFExists("DLN7", "SYMETIX_UPS_Wght") = False Then
            oUserFieldsMD = DirectCast(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserFieldsMD.TableName = "DLN7"
            oUserFieldsMD.Name = "SYMETIX_UPS_Wght"
            oUserFieldsMD.Description = "UPS : Poids du colis (kg)"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Float
            oUserFieldsMD.SubType = SAPbobsCOM.BoFldSubTypes.st_Measurement
            If oUserFieldsMD.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserFieldsMD)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUserFieldsMD)
        End If

        ' Written only by UpdateDoc, from the TrackingNumbers of a file whose status is Processed:
        ' one number per package, in file order.
        If SBOTools.UDFExists("DLN7", "SYMETIX_UPS_TRACK") = False Then
            oUserFieldsMD = DirectCast(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserFieldsMD.TableName = "DLN7"
            oUserFieldsMD.Name = "SYMETIX_UPS_TRACK"
            oUserFieldsMD.Description = "UPS : N° Tracking"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 100
            If oUserFieldsMD.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserFieldsMD)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUserFieldsMD)
        End If


        ' Receives the ProcessStatus attribute of each matching imported file, processed or not.
        If SBOTools.UDFExists("ODLN", "SYMETIX_UPS_IMPST") = False Then
            oUserFieldsMD = DirectCast(oCompany.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields), SAPbobsCOM.UserFieldsMD)
            oUserFieldsMD.TableName = "ODLN"
            oUserFieldsMD.Name = "SYMETIX_UPS_IMPST"
            oUserFieldsMD.Description = "UPS : Import WorldShip"
            oUserFieldsMD.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            oUserFieldsMD.Size = 250
            If oUserFieldsMD.Add <> 0 Then
                modFileFormatTools.ReleaseComObject(oUserFieldsMD)
                Throw New ExceptionSysteme(oCompany.GetLastErrorDescription)
            End If
            modFileFormatTools.ReleaseComObject(oUserFieldsMD)
        End If


    End Sub

    ''' <summary>
    ''' True because CheckSQLInstall has a SQLScript (HANA) branch as well as the T-SQL one.
    ''' </summary>
    Public Overrides ReadOnly Property IsB1HCompatible() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Creates the database objects the export uses, in T-SQL when IsB1HVersion is False and in
    ''' SQLScript otherwise. An object is created only when IsMissing reports it absent, so an
    ''' existing function or procedure is never replaced. A changed body here therefore reaches only
    ''' databases where the object does not exist yet. Both branches must keep the same column
    ''' names, since ExtractVals builds the XML from them.
    ''' </summary>
    Public Overrides Sub CheckSQLInstall(ByRef cn As ADODB.Connection)
        'Procedure stockées
        If IsB1HVersion = False Then
            ' Inline table function with header values for one delivery, one row per ADM1 row (the
            ' comma join is a cross join). Coalesce over NULLIF treats an empty string as missing
            ' at each step. The recipient name is DLN12 GlbLocNumS, else CardName. Attention is
            ' the delivery contact, then the ship-to address contact, then the contact person's
            ' Name, else ''. Telephone follows the same chain with OCRD Phone1 last.
            If IsMissing(cn, "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'SYMETIX_fnUPSGetShipDef') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT')") Then
                ' The sender contact comes from OHEM through the preparer. The employee's empID as
                ' text is compared with U_UPS_EMPID, or with the preparer Code when U_UPS_EMPID is
                ' null. Example: Code '12' with U_UPS_EMPID null selects employee 12. An
                ' empty-string U_UPS_EMPID is not null and matches no employee, which leaves
                ' ShipFrom.Attention null and stops the export.
                cn.Execute("Create Function SYMETIX_fnUPSGetShipDef(@DocEntry int)" & vbCrLf &
                           "Returns Table as " & vbCrLf &
                           "Return" & vbCrLf &
                           "Select " & vbCrLf &
                           "Coalesce(NULLIF(T3.""GlbLocNumS"",''),T0.""CardName"") as ""ShipTo.CompanyOrName"", " & vbCrLf &
                           "Coalesce(NULLIF(T0.""U_SYMETIX_UPS_CONTACT"",''), Coalesce(NULLIF(T4.""U_SYMETIX_UPS_CONTACT"",''),Coalesce(T2.Name,''))) as  ""ShipTo.Attention"", " & vbCrLf &
                           "T3.StreetS as  ""ShipTo.Address1"", " & vbCrLf &
                           "T3.BlockS as  ""ShipTo.Address2"", " & vbCrLf &
                           "T3.CountyS as  ""ShipTo.Address3"", " & vbCrLf &
                           "T3.CountryS  as  ""ShipTo.CountryTerritory"", " & vbCrLf &
                           "T3.ZipCodeS   as  ""ShipTo.PostalCode"", " & vbCrLf &
                           "T3.CityS as ""ShipTo.CityOrTown"", " & vbCrLf &
                           "Coalesce(NULLIF(T0.""U_SYMETIX_UPS_Tel"",''), Coalesce(NULLIF(T4.""U_SYMETIX_UPS_Tel"",''),Coalesce(NULLIF(T2.""Tel1"",''), T1.""Phone1"")))  as ""ShipTo.Telephone"", " & vbCrLf &
                           "'TELTAZA' as ""ShipFrom.CompanyOrName"", " & vbCrLf &
                           "T7.LastName+' '+T7.FirstName as  ""ShipFrom.Attention"", " & vbCrLf &
                           "T5.Street as  ""ShipFrom.Address1"", " & vbCrLf &
                           "T5.Block as  ""ShipFrom.Address2"", " & vbCrLf &
                           "T5.Country as  ""ShipFrom.CountryTerritory"", " & vbCrLf &
                           "T5.ZipCode as  ""ShipFrom.PostalCode"", " & vbCrLf &
                           "T5.City as ""ShipFrom.CityOrTown""," & vbCrLf &
                           "T7.officeTel as  ""ShipFrom.Telephone"", " & vbCrLf &
                           "T0.U_SYMETIX_UPS_SrvType  as ""ShipmentInformation.ServiceType""" & vbCrLf &
                           "From ADM1 T5, ODLN T0" & vbCrLf &
                           "INNER JOIN DLN12 T3 on T0.DocEntry = T3.DocEntry " & vbCrLf &
                           "INNER JOIN OCRD T1 on T0.CardCode= T1.CardCode" & vbCrLf &
                           "Left JOIN CRD1 T4 on T0.CardCode= T4.CardCode and T0.ShipToCode=T4.Address and T4.AdresType='S' " & vbCrLf &
                           "Left Join OCPR T2 on T0.CardCode = T2.CardCode and T0.CntctCode =T2.CntctCode " & vbCrLf &
                           "Left Join ""@SYMETIX_PREPARATEUR"" T6 on T6.Code = T0.U_SYMETIX_PREPARATEUR " & vbCrLf &
                           "Left Join OHEM T7 on cast(T7.EmpID as nvarchar(30)) = coalesce(T6.U_UPS_EMPID, T6.Code) " & vbCrLf &
                           "Where T0.DocEntry =@DocEntry")
            End If

            If IsMissing(cn, "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'SYMETIX_fnUPSGetPackages') AND type in (N'FN', N'IF', N'TF', N'FS', N'FT')") Then
                ' One row per DLN7 package of the delivery. Reference1 joins DocNum and
                ' PackageNum, so package 2 of delivery 1052 becomes "1052-2". Weight is the manual
                ' U_SYMETIX_UPS_Wght when it is non-zero, otherwise the computed Poids, the sum of
                ' Quantity × SWeight1 × WightInMG divided by 1000000; for example 3 × 250 × 1000 /
                ' 1000000 = 0.75. The inner joins drop a package with no DLN8 lines or with a
                ' PkgType missing from OPKG. An item without a weight unit yields null, which SUM
                ' skips; when every line is null the weight is null and the export stops.
                cn.Execute("Create Function SYMETIX_fnUPSGetPackages(@DocEntry int) " & vbCrLf &
                           "Returns Table as  " & vbCrLf &
                           "Return " & vbCrLf &
                           "Select  " & vbCrLf &
                           "T2.U_SYMETIX_UPS_PackType as ""Package.PackageType"",  " & vbCrLf &
                           "cast(T1.DocNum as nvarchar(20))+'-'+CAST(T0.PackageNum as nvarchar(20)) as ""Package.Reference1"",  " & vbCrLf &
                           "coalesce(Cast(nullif(T0.U_SYMETIX_UPS_Wght,0) as nvarchar(10)),Cast(nullif(V.Poids,0) as nvarchar(20))) as ""Package.Weight"" " & vbCrLf &
                           "From  DLN7 T0 " & vbCrLf &
                           "INNER JOIN ODLN T1 on T1.DocEntry = T0.DocEntry " & vbCrLf &
                           "INNER JOIN OPKG T2 on T2.PkgType  = T0.PackageTyp " & vbCrLf &
                           "INNER JOIN (select T0.DocEntry , T0.PackageNum  ,(sum(T0.Quantity * coalesce(T2.SWeight1,0)*T4.WightInMG)/1000000) as 'Poids' " & vbCrLf &
                           "FROM DLN8 T0   " & vbCrLf &
                           "INNER JOIN OITM T2 ON T0.ItemCode = T2.ItemCode   " & vbCrLf &
                           "left Join OWGT T4 on T4.UnitCode = T2.SWght1Unit  " & vbCrLf &
                           "left Join OLGT T5 on T5.UnitCode = T2.SVolUnit  " & vbCrLf &
                           "group by T0.DocEntry , T0.PackageNum  )V on V.DocEntry =T0.DocEntry and V.PackageNum=T0.PackageNum " & vbCrLf &
                           "Where T0.DocEntry =@DocEntry")
            End If

            ' With PrefixExport "X" the name is IXVINOR_EDI_spCheckZU_X. An empty prefix adds no
            ' underscore.
            If IsMissing(cn, "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[dbo].[IXVINOR_EDI_spCheckZU" & IIf(PrefixExport <> "", "_" & PrefixExport, "") & "]') AND type in (N'P', N'PC')") Then

                ' Runs on delivery add or update (object type 15) and reads the default of the
                ' to-export field from CUFD on OINV. It runs three updates. A row whose stored
                ' system entry or type differs from its own DocEntry or ObjType, such as a copy
                ' carrying another document's values, gets its export flags reset. A row not meant
                ' for export loses its export date, state and ID. A row whose export state is not
                ' 'O' loses its date and ID. The updates filter on column values, not on
                ' @docentry, so each call touches every ODLN row that matches.
                cn.Execute("CREATE proc [dbo].[IXVINOR_EDI_spCheckZU" & IIf(PrefixExport <> "", "_" & PrefixExport, "") & "] " & vbCrLf &
                            "@object_type nvarchar(20), 				-- SBO Object Type " & vbCrLf &
                            "@transaction_type nchar(1),			-- [A]dd, [U]pdate, [D]elete, [C]ancel, C[L]ose " & vbCrLf &
                            "@list_of_cols_val_tab_del nvarchar(255) " & vbCrLf &
                            "AS " & vbCrLf &
                            "begin " & vbCrLf &
                            "IF ((@object_type in ('15')) AND ((@transaction_type='A') OR (@transaction_type='U'))) --On ne met pas les factures et avoir (13,14) parceque OSRI n'est lié qu'aux BL/retour et non aux factures --finallement si, on les met, parceque pour une facture qui ne vient pas d'un BL c'est le cas. Par contre on ne fait l'update que si la zone était précédemment vide. " & vbCrLf &
                            "       BEGIN " & vbCrLf &
                            "		DECLARE @docentry INT " & vbCrLf &
                            "		DECLARE @doctype INT " & vbCrLf &
                            "		DECLARE @Default char(1) " & vbCrLf &
                            "		SELECT @doctype=CAST(@object_type AS INT) " & vbCrLf &
                            "		SELECT @docentry=CAST(@list_of_cols_val_tab_del AS INT) " & vbCrLf &
                            "		Select @Default=Dflt from CUFD where TableID='OINV' and AliasID='" & LA_ZU_AEXPORTER & "'; " & vbCrLf &
                            "		--Remise à zero des valeurs si clé systeme différent de clé de controle " & vbCrLf &
                            "		UPDATE ODLN SET U_" & LA_ZU_AEXPORTER & "=@Default, U_" & LA_ZU_EXPORTER & "='N', U_" & LA_ZU_SYSTEM_ENTRY & "=cast(DocEntry as nvarchar(20)),U_" & LA_ZU_SYSTEM_TYPE & " = cast(ObjType as nvarchar(20)) WHERE (cast(DocEntry as nvarchar(20))<>isnull(U_" & LA_ZU_SYSTEM_ENTRY & ",'') or cast(ObjType as nvarchar(20))<>isnull(U_" & LA_ZU_SYSTEM_TYPE & ",'')) " & vbCrLf &
                            "		--Remise à zéro des valeur si on ne souhaite pas exporté le document " & vbCrLf &
                            "		UPDATE ODLN SET U_" & LA_ZU_EXPORTER & "='N',U_" & LA_ZU_DATEEXPORT & "=null,U_" & LA_ZU_ETATEXPORT & "='',U_" & LA_ZU_IDEXPORT & "=null  WHERE (U_" & LA_ZU_AEXPORTER & "='N' or U_" & LA_ZU_EXPORTER & "='N') and (U_" & LA_ZU_EXPORTER & "<>'N' or U_" & LA_ZU_DATEEXPORT & " is Not null or U_" & LA_ZU_ETATEXPORT & "<>'' or U_" & LA_ZU_IDEXPORT & " is Not null) " & vbCrLf &
                            "		--Cohérence DB Date et ID Export vide si Export <> Succés " & vbCrLf &
                            "		IF (@DocType=15) UPDATE ODLN SET U_" & LA_ZU_DATEEXPORT & "=null,U_" & LA_ZU_IDEXPORT & "=null WHERE U_" & LA_ZU_EXPORTER & "<>'O' and (U_" & LA_ZU_DATEEXPORT & " is not null or U_" & LA_ZU_IDEXPORT & " is not null ) " & vbCrLf &
                            "       End " & vbCrLf &
                            "End ")
            End If

        Else
            ' SQLScript form of the same check procedure. Parameters are read with the colon
            ' prefix, and the CUFD lookup names its alias literally instead of using
            ' LA_ZU_AEXPORTER.
            If IsMissing(cn, "SELECT * FROM objects WHERE SCHEMA_NAME = CURRENT_SCHEMA and OBJECT_NAME='IXVINOR_EDI_spCheckZU" & IIf(PrefixExport <> "", "_" & PrefixExport, "") & "' and OBJECT_TYPE='PROCEDURE'") Then
                cn.Execute("CREATE procedure ""IXVINOR_EDI_spCheckZU" & IIf(PrefixExport <> "", "_" & PrefixExport, "") & """ ( " & vbCrLf &
                            "object_type nvarchar(20), 				-- SBO Object Type  " & vbCrLf &
                            "transaction_type nchar(1),			-- [A]dd, [U]pdate, [D]elete, [C]ancel, C[L]ose  " & vbCrLf &
                            "list_of_cols_val_tab_del nvarchar(255) ) " & vbCrLf &
                            "LANGUAGE SQLSCRIPT  " & vbCrLf &
                            "SQL SECURITY INVOKER AS   " & vbCrLf &
                            "docentry  Integer ; " & vbCrLf &
                            "doctype  Integer; " & vbCrLf &
                            "Default  char(1) ; " & vbCrLf &
                            " " & vbCrLf &
                            "begin  " & vbCrLf &
                            "	IF ((object_type ='15')) AND ((transaction_type='A') OR (transaction_type='U')) THEN --On ne met pas les factures et avoir (13,14) parceque OSRI n'est lié qu'aux BL/retour et non aux factures --finallement si, on les met, parceque pour une facture qui ne vient pas d'un BL c'est le cas. Par contre on ne fait l'update que si la zone était précédemment vide.  " & vbCrLf &
                            "		SELECT CAST(:object_type AS INT), CAST(:list_of_cols_val_tab_del AS INT) into doctype,docentry from DUMMY; " & vbCrLf &
                            "	 " & vbCrLf &
                            "		Select ""Dflt"" into Default from CUFD where ""TableID""='OINV' and ""AliasID""='IXVINOR_B1E_ISEXP';  " & vbCrLf &
                            "		 " & vbCrLf &
                            "		--Remise à zero des valeurs si clé systeme différent de clé de controle  " & vbCrLf &
                            "		UPDATE ODLN SET  U_" & LA_ZU_AEXPORTER & "=:Default, U_" & LA_ZU_EXPORTER & " ='N', U_" & LA_ZU_SYSTEM_ENTRY & "=cast(""DocEntry"" as nvarchar(20)),U_" & LA_ZU_SYSTEM_TYPE & "= cast(""ObjType"" as nvarchar(20)) WHERE (Coalesce(U_" & LA_ZU_SYSTEM_ENTRY & ",'')<>cast(""DocEntry"" as nvarchar(20)) or coalesce(U_" & LA_ZU_SYSTEM_TYPE & ",'')<>cast(""ObjType"" as nvarchar(20))) ; " & vbCrLf &
                            "		 " & vbCrLf &
                            "		--Remise à zéro des valeur si on ne souhaite pas exporté le document  " & vbCrLf &
                            "		UPDATE ODLN SET U_" & LA_ZU_EXPORTER & "='N',U_" & LA_ZU_DATEEXPORT & " =null,U_" & LA_ZU_ETATEXPORT & "='',U_" & LA_ZU_IDEXPORT & "=null  WHERE ( U_" & LA_ZU_AEXPORTER & "='N' or U_" & LA_ZU_EXPORTER & " ='N') and (U_" & LA_ZU_EXPORTER & "<>'N' or U_" & LA_ZU_DATEEXPORT & "  is Not null or U_" & LA_ZU_ETATEXPORT & "<>'' or U_" & LA_ZU_IDEXPORT & "  is Not null) ; " & vbCrLf &
                            "		 " & vbCrLf &
                            "		--Cohérence DB Date et ID Export vide si Export <> Succés  " & vbCrLf &
                            "		IF (:DocType=15) THEN  " & vbCrLf &
                            "			UPDATE ODLN SET U_" & LA_ZU_DATEEXPORT & "=null,U_" & LA_ZU_IDEXPORT & "=null WHERE U_" & LA_ZU_EXPORTER & "<>'O' and (U_" & LA_ZU_DATEEXPORT & "  is not null or U_" & LA_ZU_IDEXPORT & " is not null ) ; " & vbCrLf &
                            "		END IF; " & vbCrLf &
                            "	End IF; " & vbCrLf &
                            "End ")
            End If

            ' SQLScript form of the ship-definition function. Here the result columns are declared
            ' with explicit widths, for example 35 for names and address lines and 2 for country
            ' codes. The body mirrors the T-SQL one, using || for concatenation and an explicit
            ' CROSS JOIN to ADM1.
            If IsMissing(cn, "SELECT * FROM sys.objects WHERE SCHEMA_NAME = CURRENT_SCHEMA and OBJECT_NAME='SYMETIX_fnUPSGetShipDef' and OBJECT_TYPE='FUNCTION'") Then
                cn.Execute("Create Function ""SYMETIX_fnUPSGetShipDef""(DocEntry int) " & vbCrLf &
                           "returns table (" & vbCrLf &
                           """ShipTo.CompanyOrName""Nvarchar(35)," & vbCrLf &
                           """ShipTo.Attention""Nvarchar(35)," & vbCrLf &
                           """ShipTo.Address1""Nvarchar(35)," & vbCrLf &
                           """ShipTo.Address2""Nvarchar(35)," & vbCrLf &
                           """ShipTo.Address3""Nvarchar(35)," & vbCrLf &
                           """ShipTo.CountryTerritory""Nvarchar(2)," & vbCrLf &
                           """ShipTo.PostalCode""Nvarchar(9)," & vbCrLf &
                           """ShipTo.CityOrTown""Nvarchar(30)," & vbCrLf &
                           """ShipTo.Telephone""Nvarchar(30)," & vbCrLf &
                           """ShipFrom.CompanyOrName""Nvarchar(35)," & vbCrLf &
                           """ShipFrom.Attention""Nvarchar(35)," & vbCrLf &
                           """ShipFrom.Address1""Nvarchar(35)," & vbCrLf &
                           """ShipFrom.Address2""Nvarchar(35)," & vbCrLf &
                           """ShipFrom.CountryTerritory""Nvarchar(2)," & vbCrLf &
                           """ShipFrom.PostalCode""Nvarchar(9)," & vbCrLf &
                           """ShipFrom.CityOrTown""Nvarchar(30)," & vbCrLf &
                           """ShipFrom.Telephone""Nvarchar(30)," & vbCrLf &
                           """ShipmentInformation.ServiceType"" Nvarchar(25))" & vbCrLf &
                           "LANGUAGE SQLSCRIPT  " & vbCrLf &
                           "SQL SECURITY INVOKER AS " & vbCrLf &
                           "BEGIN" & vbCrLf &
                           "RETURN " & vbCrLf &
                           "Select  " & vbCrLf &
                           "Coalesce(NULLIF(T3.""GlbLocNumS"",''),T0.""CardName"") as ""ShipTo.CompanyOrName"",  " & vbCrLf &
                           "Coalesce(NULLIF(T0.""U_SYMETIX_UPS_CONTACT"",''), Coalesce(NULLIF(T4.""U_SYMETIX_UPS_CONTACT"",''),Coalesce(T2.""Name"",''))) as  ""ShipTo.Attention"",  " & vbCrLf &
                           "T3.""StreetS"" as  ""ShipTo.Address1"",  " & vbCrLf &
                           "T3.""BlockS"" as  ""ShipTo.Address2"",  " & vbCrLf &
                           "T3.""CountyS"" as  ""ShipTo.Address3"",  " & vbCrLf &
                           "T3.""CountryS""  as  ""ShipTo.CountryTerritory"",  " & vbCrLf &
                           "T3.""ZipCodeS""   as  ""ShipTo.PostalCode"",  " & vbCrLf &
                           "T3.""CityS"" as ""ShipTo.CityOrTown"",  " & vbCrLf &
                           "Coalesce(NULLIF(T0.""U_SYMETIX_UPS_Tel"",''), Coalesce(NULLIF(T4.""U_SYMETIX_UPS_Tel"",''),Coalesce(NULLIF(T2.""Tel1"",''), T1.""Phone1""))) as ""ShipTo.Telephone"",  " & vbCrLf &
                           "'TELTAZA' as ""ShipFrom.CompanyOrName"",  " & vbCrLf &
                           "T7.""lastName""||' '||T7.""firstName"" as  ""ShipFrom.Attention"",  " & vbCrLf &
                           "T5.""Street"" as  ""ShipFrom.Address1"",  " & vbCrLf &
                           "T5.""Block"" as  ""ShipFrom.Address2"",  " & vbCrLf &
                           "T5.""Country"" as  ""ShipFrom.CountryTerritory"",  " & vbCrLf &
                           "T5.""ZipCode"" as  ""ShipFrom.PostalCode"",  " & vbCrLf &
                           "T5.""City"" as ""ShipFrom.CityOrTown"", " & vbCrLf &
                           "T7.""officeTel"" as  ""ShipFrom.Telephone"",  " & vbCrLf &
                           "T0.""U_SYMETIX_UPS_SrvType""  as ""ShipmentInformation.ServiceType"" " & vbCrLf &
                           "From ADM1 T5" & vbCrLf &
                           "CROSS JOIN ODLN T0 " & vbCrLf &
                           "INNER JOIN DLN12 T3 on T0.""DocEntry"" = T3.""DocEntry""  " & vbCrLf &
                           "INNER JOIN OCRD T1 on T0.""CardCode""= T1.""CardCode"" " & vbCrLf &
                           "Left JOIN CRD1 T4 on T0.""CardCode""= T4.""CardCode"" and T0.""ShipToCode""=T4.""Address"" and T4.""AdresType""='S'  " & vbCrLf &
                           "Left Join OCPR T2 on T0.""CardCode"" = T2.""CardCode"" and T0.""CntctCode"" =T2.""CntctCode""  " & vbCrLf &
                           "Left Join ""@SYMETIX_PREPARATEUR"" T6 on T6.""Code"" = T0.""U_SYMETIX_PREPARATEUR""  " & vbCrLf &
                           "Left Join OHEM T7 on  cast(T7.""empID"" as nvarchar(30)) =coalesce(T6.""U_UPS_EMPID"", T6.""Code"")  " & vbCrLf &
                           "Where T0.""DocEntry"" =:DocEntry;" & vbCrLf &
                           "END")
            End If
            ' SQLScript form of the package function with the same weight and reference rules; its
            ' return table declares Package.Weight as Numeric(19,6).
            If IsMissing(cn, "SELECT * FROM sys.objects WHERE SCHEMA_NAME = CURRENT_SCHEMA and OBJECT_NAME='SYMETIX_fnUPSGetPackages' and OBJECT_TYPE='FUNCTION'") Then
                cn.Execute("Create Function ""SYMETIX_fnUPSGetPackages""(DocEntry int) " & vbCrLf &
                           "returns table (""Package.PackageType"" nvarchar(10), ""Package.Reference1""  nvarchar(30), ""Package.Weight"" Numeric (19,6)) " & vbCrLf &
                           "LANGUAGE SQLSCRIPT  " & vbCrLf &
                           "SQL SECURITY INVOKER AS   " & vbCrLf &
                           "Begin " & vbCrLf &
                           "RETURN Select   " & vbCrLf &
                           "T2.""U_SYMETIX_UPS_PackType"" as ""Package.PackageType"",   " & vbCrLf &
                           "cast(T1.""DocNum"" as nvarchar(20))||'-'||CAST(T0.""PackageNum"" as nvarchar(20)) as ""Package.Reference1"",   " & vbCrLf &
                           "coalesce(Cast(nullif(T0.""U_SYMETIX_UPS_Wght"",0) as nvarchar(10)),Cast(nullif(V.""Poids"",0) as nvarchar(20))) as ""Package.Weight"" " & vbCrLf &
                           "From  DLN7 T0  " & vbCrLf &
                           "INNER JOIN ODLN T1 on T1.""DocEntry"" = T0.""DocEntry""  " & vbCrLf &
                           "INNER JOIN OPKG T2 on T2.""PkgType""  = T0.""PackageTyp""  " & vbCrLf &
                           "INNER JOIN (select T0.""DocEntry"" , T0.""PackageNum""  ,(sum(T0.""Quantity"" * coalesce(T2.""SWeight1"",0)*T4.""WightInMG"")/1000000) as ""Poids""  " & vbCrLf &
                           "FROM DLN8 T0    " & vbCrLf &
                           "INNER JOIN OITM T2 ON T0.""ItemCode"" = T2.""ItemCode""    " & vbCrLf &
                           "left Join OWGT T4 on T4.""UnitCode"" = T2.""SWght1Unit""   " & vbCrLf &
                           "group by T0.""DocEntry"" , T0.""PackageNum"" )V on V.""DocEntry"" =T0.""DocEntry"" and V.""PackageNum""=T0.""PackageNum""  " & vbCrLf &
                           "Where T0.""DocEntry"" =:DocEntry; " & vbCrLf &
                           "End")
            End If
        End If

        ' Base-class database objects are installed after this format's own.
        MyBase.checkSQLInstall(cn)
    End Sub

    ''' <summary>
    ''' Writes one delivery as an XML file into DirectoryName and sets Me(0) to its name. Failures
    ''' are not thrown to the caller: the file list is cleared and the message goes to
    ''' LastErrorString, so callers must check that instead of catching.
    ''' </summary>
    Public Overrides Sub GenereDoc(ByRef oComp As SAPbobsCOM.Company, DocType As clsDocTypeDefinition, DocEntry As String)
        Try
            SBOTools.SBOcomp = oComp
            Dim xmlExport As System.Xml.XmlDocument

            ' Only customer deliveries are exported, since both SQL functions read ODLN and its
            ' package tables.
            If DocType.ObjType <> "15" Then Throw New Exception("Seuls les bons de livraisons clients peuvent être exportés.")

            ' The file name is the short type code plus the delivery's DocNum: TypeCourt 'LC' and
            ' DocNum 1052 give 'LC_1052.xml', which GetBaseNum reverses on import. CInt rejects a
            ' non-numeric DocEntry before it reaches the SQL text.
            Me(0) = DocType.TypeCourt & "_" & SBOTools.GetSelect("Select ""DocNum"" from ODLN where ""DocEntry"" = " & CInt(DocEntry)) & ".xml"

            xmlExport = DoExtractXML(DocEntry, DocType.ObjType, oComp)
            ' XmlDocument.Save follows the encoding named in the declaration, so the file is
            ' written as Windows-1252.
            xmlExport.Save(Me.DirectoryName & "/" & Me(0))
        Catch ex As Exception
            File.Clear()
            LastErrorString = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Builds OpenShipments/OpenShipment and fills it from the two table functions. The header
    ''' groups (ShipTo, ShipFrom, ShipmentInformation) come first, then one Package element per
    ''' package row. Each result set is queried twice: once on tbExtract to check mandatory values,
    ''' and once inside ExtractVals to write them. A failed check throws, and the partly built
    ''' document goes with the exception.
    ''' </summary>
    Public Function DoExtractXML(pDocEntry As String, pObjType As String, pComp As SAPbobsCOM.Company) As System.Xml.XmlDocument
        Dim tbExtract As SAPbobsCOM.Recordset
        Dim tbValues As SAPbobsCOM.Recordset
        Dim ReqSQL As String
        Dim xmlOut As System.Xml.XmlDocument
        Dim RootNewNode As Xml.XmlElement
        Dim NewNode As Xml.XmlElement
        Dim xmlDocType As Xml.XmlDeclaration
        Dim i As Integer, j As Integer

        '==============================Création de l'entete du fichier XML et de sa structure de base==============
        xmlOut = New System.Xml.XmlDocument
        ' InsertBefore with the still-null DocumentElement appends the declaration to the empty
        ' document, so it ends up first, ahead of the root added next.
        xmlDocType = xmlOut.CreateXmlDeclaration("1.0", "WINDOWS-1252", "")
        xmlOut.InsertBefore(xmlDocType, xmlOut.DocumentElement)

        RootNewNode = xmlOut.CreateElement("OpenShipments")
        RootNewNode.Attributes.Append(xmlOut.CreateAttribute("xmlns"))
        RootNewNode.Attributes("xmlns").Value = "x-schema:OpenShipments.xdr"
        xmlOut.AppendChild(RootNewNode)

        ' OpenShipment starts with empty ProcessStatus and ShipmentOption attributes. On import,
        ' UpdateDoc reads ProcessStatus from the first OpenShipment of the returned file, and the
        ' value 'Processed' triggers storing tracking numbers.
        NewNode = xmlOut.CreateElement("OpenShipment")
        NewNode.Attributes.Append(xmlOut.CreateAttribute("ProcessStatus"))
        NewNode.Attributes.Append(xmlOut.CreateAttribute("ProcessStatus"))
        NewNode.Attributes.Append(xmlOut.CreateAttribute("ShipmentOption"))
        NewNode.Attributes("ProcessStatus").Value = ""
        NewNode.Attributes("ShipmentOption").Value = ""
        RootNewNode.AppendChild(NewNode)
        ' From here on RootNewNode points at OpenShipment, so every group element that ExtractVals
        ' builds becomes its child.
        RootNewNode = NewNode

        '============Récupérer les entetes de documents à exporter======================
        Using DBJ As New BusinessObjectManager(pComp)

            ' Both recordsets are scoped to the BusinessObjectManager's Using block. ExtractVals
            ' re-runs each query on tbValues, while tbExtract serves only the checks.
            tbValues = DBJ.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            tbExtract = DBJ.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
            ' CInt keeps the DocEntry numeric inside the SQL text; a non-numeric value throws
            ' here.
            ReqSQL = "Select * from ""SYMETIX_fnUPSGetShipDef""(" & CInt(pDocEntry) & ")"
            tbExtract.DoQuery(ReqSQL)

            ' Only the first header row is checked. An empty mandatory column stops the export
            ' with a message naming the field: Substring(7) strips 'ShipTo.' and Substring(9)
            ' strips 'ShipFrom.', so 'ShipTo.PostalCode' is reported as 'PostalCode'. Optional
            ' columns such as Address2 or Telephone may be empty and are then left out of the XML.
            For i = 0 To tbExtract.Fields.Count - 1
                If tbExtract.Fields.Item(i).Value.ToString() = "" Then
                    Select Case tbExtract.Fields.Item(i).Name.ToUpper
                        Case "ShipTo.CompanyOrName".ToUpper, "ShipTo.Attention".ToUpper, "ShipTo.Address1".ToUpper, "ShipTo.PostalCode".ToUpper, "ShipTo.CityOrTown".ToUpper, "ShipTo.CountryTerritory".ToUpper
                            Throw New Exception("Le champ " & tbExtract.Fields.Item(i).Name.Substring(7) & " du destinataire est obligatoire")
                        Case "ShipFrom.CompanyOrName".ToUpper, "ShipFrom.Attention".ToUpper, "ShipFrom.Address1".ToUpper, "ShipFrom.PostalCode".ToUpper, "ShipFrom.CityOrTown".ToUpper, "ShipFrom.CountryTerritory".ToUpper
                            Throw New Exception("Le champ " & tbExtract.Fields.Item(i).Name.Substring(9) & " de l'exépditeur est obligatoire")
                        Case "ShipmentInformation.ServiceType".ToUpper
                            Throw New Exception("Le type de service UPS est obligatoire")
                    End Select
                End If
            Next

            ' Re-runs the header query on tbValues and appends ShipTo, ShipFrom and
            ' ShipmentInformation under OpenShipment.
            ExtractVals(tbValues, ReqSQL, xmlOut, RootNewNode)


            '==========Extraction des lignes de package============
            ReqSQL = "Select * from ""SYMETIX_fnUPSGetPackages""(" & CInt(pDocEntry) & ")"
            tbExtract.DoQuery(ReqSQL)

            ' All package rows are checked before any is written, so one bad package stops the
            ' whole file.
            While tbExtract.EoF = False

                ' A value counts as missing when it is empty or null. A null Weight is what the
                ' package function returns when neither the manual weight nor the computed one is
                ' non-zero. Only PackageType and Weight are checked; Reference1 is not.
                For j = 0 To tbExtract.Fields.Count - 1
                    If tbExtract.Fields.Item(j).Value.ToString() = "" OrElse tbExtract.Fields.Item(j).IsNull() = SAPbobsCOM.BoYesNoEnum.tYES Then
                        Select Case tbExtract.Fields.Item(j).Name.ToUpper
                            Case "Package.PackageType".ToUpper
                                Throw New Exception("Le type d'emballage UPS est obligatoire")
                            Case "Package.Weight".ToUpper
                                Throw New Exception("Le poids du colis est obligatoire")
                        End Select

                    End If
                Next j
                tbExtract.MoveNext()

            End While
            ' Adds one Package element per row, each with PackageType, Reference1 and Weight
            ' children. A delivery with no package row passes the checks and gets no Package
            ' element.
            ExtractVals(tbValues, ReqSQL, xmlOut, RootNewNode)

        End Using 'DbJob finisher

        ' GenereDoc saves the returned document; nothing here writes to disk.
        Return xmlOut

    End Function

    ''' <summary>
    ''' Runs pReqSql on pTbextract and turns each row into XML under pRootNode. A column named
    ''' Group.Element goes into a Group element that is created on first use within the row, so all
    ''' ShipTo columns of one row share one ShipTo element. The next row starts a fresh dictionary,
    ''' which gives one Package element per package row. Example: ShipTo.CityOrTown = 'Paris' yields
    ''' a ShipTo element holding a CityOrTown element with the text Paris.
    ''' </summary>
    Private Sub ExtractVals(ByRef pTbextract As SAPbobsCOM.Recordset, pReqSql As String, ByRef pXmlDoc As System.Xml.XmlDocument, ByRef pRootNode As System.Xml.XmlElement)
        Dim ElementParent As String
        Dim Element As String
        Dim NV As System.Xml.XmlElement
        Dim DicoNode As Dictionary(Of String, System.Xml.XmlElement)
        Dim i As Integer
        pTbextract.DoQuery(pReqSql)

        While pTbextract.EoF = False
            DicoNode = New Dictionary(Of String, System.Xml.XmlElement)
            For i = 0 To pTbextract.Fields.Count - 1
                ' The text before the first dot is the group. A column name without a dot becomes
                ' a group of its own, and Split(...)(1) below then throws when its value is
                ' non-empty.
                ElementParent = pTbextract.Fields.Item(i).Name.ToString.Split("."c)(0)
                If Not DicoNode.ContainsKey(ElementParent) Then
                    ' The group element is appended even when all its columns are empty, so such a
                    ' group still appears as an empty element.
                    DicoNode.Add(ElementParent, pXmlDoc.CreateElement(ElementParent))
                    pRootNode.AppendChild(DicoNode.Item(ElementParent))
                End If
                ' An empty value leaves the element out entirely; nulls are treated the same way
                ' only as far as their ToString gives an empty string.
                If pTbextract.Fields.Item(i).Value.ToString <> "" Then
                    Element = pTbextract.Fields.Item(i).Name.ToString.Split("."c)(1)
                    NV = DicoNode.Item(ElementParent).AppendChild(pXmlDoc.CreateElement(Element))
                    ' A query can return '#' to force an element that is present but empty, which
                    ' an empty value alone cannot produce.
                    If pTbextract.Fields.Item(i).Value.ToString <> "#" Then
                        NV.InnerText = pTbextract.Fields.Item(i).Value.ToString
                    Else
                        NV.InnerText = ""
                    End If
                End If
            Next i

            pTbextract.MoveNext()
        End While
    End Sub

    ''' <summary>
    ''' Loads the import file Dir\Me(0) into XmlDoc and skips the reload while the path matches the
    ''' last one loaded. LastFullName is a Static local, so it keeps its value for the instance
    ''' across calls. Setting XmlResolver to Nothing stops the parser from fetching external DTDs or
    ''' entities.
    ''' </summary>
    Protected Overrides Sub OpenFile()
        Static LastFullName As String = ""
        If XmlDoc Is Nothing OrElse LastFullName <> Me.Dir & "\" & Me(0) Then
            XmlDoc = New System.Xml.XmlDocument
            XmlDoc.XmlResolver = Nothing
            Try
                ' The file is first parsed as received; only a parse failure takes the repair path
                ' below.
                XmlDoc.Load(Me.Dir & "\" & Me(0))
            Catch ex As Exception
                ' cas particulier du caractère esper de s & et du caractère esperluette & utilisé dans les téléphones qui fait planter la lecture du fichier xml.
                Dim xmlContenu As String = FileRead(Me.Dir & "\" & Me(0), True, True, Nothing, True)
                ' Only an & that does not start a character or predefined entity reference is escaped.
                xmlContenu = modFileFormatTools.EscapeAmpersands(xmlContenu)
                ' The repaired text goes to tmp.xml in the temp folder and is loaded from there,
                ' leaving the received file untouched; every repair reuses that same temp name. If
                ' this second load also fails, the exception reaches the caller before
                ' LastFullName is set, so the next call tries again.
                FileWrite(Path.Combine(Path.GetTempPath(), "tmp.xml"), xmlContenu, False, False, Nothing)
                XmlDoc.Load(Path.Combine(Path.GetTempPath(), "tmp.xml"))
            End Try
            LastFullName = Me.Dir & "\" & Me(0)
        End If
    End Sub

    ''' <summary>
    ''' Each file carries one shipment for one delivery.
    ''' </summary>
    Public Overrides Function DocCount() As Integer
        Return 1
    End Function

    ''' <summary>
    ''' Copies or re-encodes the current file into DirDest under the same base name with '.xml'.
    ''' Example: Me(0) 'LC_1052.xml' gives DirDest &amp; 'LC_1052.xml', the same path as the source,
    ''' so the delete and the copy are skipped and, without pEncoding, nothing is written. A name
    ''' with no dot makes Substring throw.
    ''' </summary>
    Public Overrides Sub Extract(DirDest As String, docNum As Integer, Optional pEncoding As System.Text.Encoding = Nothing)
        Dim FileName As String = DirDest & Me(0).Substring(0, Me(0).LastIndexOf(".")) & ".xml"
        ' The case-insensitive compare keeps the source from being deleted when target and source
        ' are the same path.
        If IO.File.Exists(FileName) AndAlso String.Compare(FileName, DirDest & Me(0), True) <> 0 Then IO.File.Delete(FileName)
        If pEncoding Is Nothing Then
            If String.Compare(FileName, DirDest & Me(0), True) <> 0 Then IO.File.Copy(DirDest & Me(0), FileName)
        Else
            ' FileRead is evaluated as an argument before FileWrite runs, so rewriting the same
            ' path works on text already read. The output is UTF-16, whatever pEncoding the input
            ' was read with.
            FileWrite(FileName, FileRead(DirDest & Me(0), False, True, pEncoding, False), False, False, System.Text.Encoding.Unicode)
        End If

    End Sub

    ''' <summary>
    ''' This format has no master data.
    ''' </summary>
    Public Overrides Sub GenereMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer, ByRef pAdoCn As ADODB.Connection)
    End Sub

    ''' <summary>
    ''' A function with no Return gives its type's default: 0 here, and 0 or Nothing for the other
    ''' empty getters below. No line data is read from this file.
    ''' </summary>
    Public Overrides Function GetBasedLineNum(FileLineNumber As Integer) As Integer
    End Function

    ''' <summary>
    ''' Reverses the name built in GenereDoc: 'LC_1052.xml' gives '1052', which UpdateDoc compares
    ''' with DocNum. A name with a different prefix keeps it, for example 'XX_1052', so that file
    ''' never matches a delivery.
    ''' </summary>
    Public Overrides Function GetBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Return Me(0).Replace("LC_", "").Replace(".xml", "")
    End Function

    Public Overrides Function GetBaseQuantity(FileLineNumber As Integer) As Double

    End Function

    ''' <summary>
    ''' Both type getters return 'LC', the prefix GetBaseNum strips.
    ''' </summary>
    Public Overrides Function GetDocType(I As Integer, ByRef ocomp As SAPbobsCOM.Company) As String
        Return "LC"
    End Function

    Public Overrides Function GetTypeBaseNum(ByRef ocomp As SAPbobsCOM.Company) As String
        Return "LC"
    End Function

    ''' <summary>
    ''' The file carries no external number.
    ''' </summary>
    Public Overrides Function GetExtNum() As String
        Return ""
    End Function

    Public Overrides Function GetItemCode(FileLineNumber As Integer) As String

    End Function

    ''' <summary>
    ''' Returns 0: the import updates only the header and the packages, never document lines.
    ''' </summary>
    Public Overrides Function GetLinesCount() As Integer

    End Function

    Public Overrides Function GetQuantity(FileLineNumber As Integer) As Double

    End Function

    Public Overrides Sub ImportMasterData(ByRef oComp As SAPbobsCOM.Company, ByRef CptOk As Integer, ByRef cptErr As Integer)

    End Sub

    ''' <summary>
    ''' Import side. Any file whose base number differs from the delivery DocNum is ignored.
    ''' ProcessStatus is always stored in U_SYMETIX_UPS_IMPST. Tracking numbers are stored only when
    ''' it equals "Processed", and then they go to packages 0, 1, 2 and so on in file order. Too
    ''' many numbers throws before Update, so nothing is saved. Too few leaves the remaining
    ''' packages unchanged.
    ''' </summary>
    Public Overrides Function UpdateDoc(ByVal ocomp As SAPbobsCOM.Company, ByRef oDocSource As Object, Optional ByRef ADOcn As ADODB.Connection = Nothing) As en_ResultType
        ' The late-bound oDocSource is held as Documents so that Packages and UserFields are used
        ' with their types.
        Dim lDocSource As SAPbobsCOM.Documents

        ' OpenFile must run first, because XmlDoc is read on the very next lines.
        Me.OpenFile()

        lDocSource = oDocSource
        ' The file belongs to the delivery only when its base number equals DocNum. 'LC_1052.xml'
        ' against DocNum 1053 returns Ignore and changes nothing.
        If oDocSource.DocNum.ToString <> GetBaseNum(ocomp) Then Return en_ResultType.Ignore
        ' Only the first OpenShipment is read. If that element lacks the ProcessStatus attribute,
        ' Attributes(...) returns Nothing and this line throws.
        lDocSource.UserFields.Fields.Item("U_SYMETIX_UPS_IMPST").Value = XmlDoc.GetElementsByTagName("OpenShipment").Item(0).Attributes("ProcessStatus").Value

        If XmlDoc.GetElementsByTagName("OpenShipment").Item(0).Attributes("ProcessStatus").Value = "Processed" Then
            Dim i As Integer = 0
            ' Reads the children of the first TrackingNumbers element; if the file has none,
            ' Item(0) is Nothing and the loop throws. The first child goes to package 0, the
            ' second to package 1, and so on.
            For Each node As System.Xml.XmlNode In XmlDoc.GetElementsByTagName("TrackingNumbers").Item(0).ChildNodes
                If i >= lDocSource.Packages.Count Then Throw New ExceptionSBO("Le nombre de numéro de tracking dépasse le nombre de colis")
                ' SetCurrentLine selects package i (zero-based), so the following line writes that
                ' package's tracking field.
                lDocSource.Packages.SetCurrentLine(i)
                lDocSource.Packages.UserFields.Fields.Item("U_SYMETIX_UPS_TRACK").Value = node.InnerText
                i += 1
            Next
        End If

        ' Update runs on the late-bound object, the same instance as lDocSource, and saves the
        ' status field and the tracking numbers together. A non-zero result raises the DI error
        ' text.
        If oDocSource.Update <> 0 Then
            Throw New ExceptionSysteme("Erreur lors de la mise à jour du documents de base : " & ocomp.GetLastErrorDescription)
        End If
        Return en_ResultType.Done
    End Function

    ''' <summary>
    ''' Only the update path is supported; transformation and document creation always throw.
    ''' </summary>
    Public Overrides Function TransformeDoc(ByVal ocomp As SAPbobsCOM.Company, ByRef oDocSource As Object, ByRef oDocDest As Object, ByVal ListOfTxtItems As String, Optional ByVal BaseDocOnSource As Boolean = True, Optional ByRef ADOcn As ADODB.Connection = Nothing) As en_ResultType
        Throw New ExceptionSysteme("La transformation de documents n'est pas géré par ce format de fichier")
    End Function

    Public Overrides Function CreateDocument(ByVal ocomp As SAPbobsCOM.Company, ByRef oDoc As SAPbobsCOM.Documents, ByVal pSubtract As Boolean, Optional ByRef ADOcn As ADODB.Connection = Nothing, Optional pEMAILADRERRSBO As String = "") As en_ResultType
        Throw New ExceptionSysteme("La génération de nouveaux documents n'est pas géré par ce format de fichier")
    End Function

End Class
