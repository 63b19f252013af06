-- Exemple de procédure pour le format "Export SQL" : son nom se saisit dans la définition de l'export.
-- B1-EDI l'appelle ainsi, pour chaque document à exporter :
--     EXEC <procédure> '<ObjType>', '<DocEntry>'
-- et, quand l'export concatène les fichiers, une fois avant les documents :
--     EXEC <procédure> '-1', '-1'
--
-- Appel d'un document : une ligne par ligne de fichier, avec les colonnes
--     ID_File        identifiant du fichier (un document peut écrire plusieurs fichiers)
--     File_Name      nom du fichier (celui de la première ligne de chaque ID_File est retenu)
--     File_CodePage  encodage du fichier ('' = ASCII, sinon un nom d'encodage : 'iso-8859-15', 'utf-8'...)
--     File_LineOrder numéro de la ligne (cité dans le message d'une ligne vide)
--     File_Data      texte de la ligne ; une ligne vide arrête l'export du document
-- Appel '-1', '-1' : une ligne par fichier concaténé, avec ID_File, Concat_Name (nom du fichier
-- final, sans "/") et File_CodePage.
CREATE PROCEDURE OPT1_EDI_spExportSQL_Sample
    @ObjType NVARCHAR(20),
    @DocEntry NVARCHAR(20)
AS
BEGIN
    SET NOCOUNT ON

    IF @ObjType = '-1'
    BEGIN
        SELECT '1' AS ID_File, 'ENTETES.TXT' AS Concat_Name, 'iso-8859-15' AS File_CodePage
        UNION ALL
        SELECT '2', 'LIGNES.TXT', 'iso-8859-15'
        RETURN
    END

    IF @ObjType = '13'
    BEGIN
        -- Fichier 1 : l'entête de la facture ; fichier 2 : ses lignes
        SELECT '1' AS ID_File, 'FC_' + CAST(T0.DocNum AS NVARCHAR(20)) + '_ENT.TXT' AS File_Name, 'iso-8859-15' AS File_CodePage,
               0 AS File_LineOrder,
               'E;' + CAST(T0.DocNum AS NVARCHAR(20)) + ';' + T0.CardCode + ';' + CONVERT(NVARCHAR(8), T0.DocDate, 112) + ';' + CAST(T0.DocTotal AS NVARCHAR(30)) AS File_Data
        FROM OINV T0
        WHERE T0.DocEntry = @DocEntry
        UNION ALL
        SELECT '2', 'FC_' + CAST(T0.DocNum AS NVARCHAR(20)) + '_LIG.TXT', 'iso-8859-15',
               T1.VisOrder + 1,
               'L;' + CAST(T0.DocNum AS NVARCHAR(20)) + ';' + T1.ItemCode + ';' + CAST(T1.Quantity AS NVARCHAR(30)) + ';' + CAST(T1.LineTotal AS NVARCHAR(30))
        FROM OINV T0
        INNER JOIN INV1 T1 ON T1.DocEntry = T0.DocEntry
        WHERE T0.DocEntry = @DocEntry
        ORDER BY ID_File, File_LineOrder
    END
END
