-- What the example's clicks need on a stand-in company (after stubs/SAPbobsCOM/company.sql), as B1-EDI's
-- definitions and installs leave it: an export of the orders in the Fenbetor format ("@IXVINOR_EDI_PARAMS"),
-- NATIXIS's tables with its export n°1 in progress
-- (one partner line), the user fields of the orders and invoices that Fenbetor's install adds, a partner, an
-- item in warehouse 01 and a country for the order.
CREATE TABLE "@IXVINOR_EDI_PARAMS" ("Code" NVARCHAR(50), "Name" NVARCHAR(100), "U_Name" NVARCHAR(100), "U_Type" NVARCHAR(1),
    "U_ObjType" NVARCHAR(10), "U_FileType" NVARCHAR(50), "U_SQLComp" NVARCHAR(254), "U_ErrDir" NVARCHAR(254));
INSERT INTO "@IXVINOR_EDI_PARAMS" VALUES ('0', '0', 'Commandes Fenbetor', 'E', 'CC', 'Fenbetor', '', '');
CREATE TABLE "@MG2S_EDI_NATIXISP" ("Code" NVARCHAR(50), "Name" NVARCHAR(100), "U_Version" NVARCHAR(10));
CREATE TABLE "@MG2S_EDI_NATIXIS" ("Code" NVARCHAR(50), "Name" NVARCHAR(100), "U_IXVINOR_B1E_TOEXP" NVARCHAR(1), "U_IXVINOR_B1E_ISEXP" NVARCHAR(1),
    "U_IXVINOR_B1E_DAEXP" DATETIME, "U_IXVINOR_B1E_STEXP" NVARCHAR(254), "U_IXVINOR_B1E_IDEXP" NVARCHAR(50), "U_NumFichier" NVARCHAR(50));
CREATE TABLE "@MG2S_EDI_NAT1" ("Code" NVARCHAR(50), "Name" NVARCHAR(100), "U_Export" NVARCHAR(50), "U_Validated" NVARCHAR(1), "U_CardCode" NVARCHAR(50),
    "U_CardName" NVARCHAR(100), "U_TransId" NVARCHAR(50), "U_RefPiece" NVARCHAR(50), "U_PieceNF" NVARCHAR(50), "U_TypePiece" NVARCHAR(50),
    "U_PeyMethod" NVARCHAR(50), "U_DatePiece" DATETIME, "U_DateEchPiece" DATETIME, "U_Montant" NUMERIC(19,6), "U_Currency" NVARCHAR(10),
    "U_Effet" NVARCHAR(50), "U_MontantEffet" NUMERIC(19,6), "U_MontantEffetI" NUMERIC(19,6), "U_RIB" NVARCHAR(100), "U_DateEchEffet" DATETIME,
    "U_MethodEffet" NVARCHAR(50));
INSERT INTO "@MG2S_EDI_NATIXIS" ("Code", "Name", "U_IXVINOR_B1E_TOEXP", "U_IXVINOR_B1E_ISEXP") VALUES ('1', 'Export n°1', 'N', 'N');
INSERT INTO "@MG2S_EDI_NAT1" ("Code", "Name", "U_Export", "U_Validated", "U_CardCode", "U_CardName", "U_PieceNF", "U_Montant")
    VALUES ('1', '1', '1', 'N', 'C100', 'Client 100', 'F0001', 120.5);
INSERT INTO "OCRD" ("CardCode", "CardName", "CardType") VALUES ('C100', 'Client 100', 'C');
INSERT INTO "OITM" ("ItemCode", "ItemName") VALUES ('ART1', 'Article 1');
INSERT INTO "OITW" ("ItemCode", "WhsCode", "OnHand", "IsCommited", "OnOrder") VALUES ('ART1', '01', 5, 0, 0);
INSERT INTO "OCRY" ("Code", "Name") VALUES ('FR', 'France');
ALTER TABLE "ORDR" ADD "U_IXVINOR_B1E_TOEXP" NVARCHAR(1) DEFAULT 'N';
ALTER TABLE "ORDR" ADD "U_IXVINOR_B1E_ISEXP" NVARCHAR(1) DEFAULT 'N';
ALTER TABLE "ORDR" ADD "U_IXVINOR_NoOrdre" NVARCHAR(50);
ALTER TABLE "RDR1" ADD "U_IXVINOR_Fenbetor_Qte" NUMERIC(19,6);
ALTER TABLE "ORDR" ADD "U_IXVINOR_Dte_Recu" NVARCHAR(30);
ALTER TABLE "ORDR" ADD "U_IXVINOR_Dte_Prepare" NVARCHAR(30);
ALTER TABLE "ORDR" ADD "U_IXVINOR_Dte_Expe" NVARCHAR(30);
ALTER TABLE "INV1" ADD "U_IXVINOR_Fenbetor_Qte" NUMERIC(19,6);
