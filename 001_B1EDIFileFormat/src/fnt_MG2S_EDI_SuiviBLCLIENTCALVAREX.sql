CREATE FUNCTION MG2S_EDI_fnSuiviBLCLIENTCALVAREX (@DocEntry INT, @ObjType INT)
RETURNS TABLE AS RETURN
SELECT D.NumAtCard + ';' + ISNULL(D.U_MG2S_EDI_CPLNoCli, '') + ';' + CAST(D.DocNum AS NVARCHAR(20)) + ';' + ISNULL(CONVERT(NVARCHAR(10), D.U_MG2S_B1E_DAEXP, 103), '') + ';'
     + T.Transporteur + ';' + T.Colis + ';' + ISNULL(T.Statut, '') + ';' + ISNULL(CONVERT(NVARCHAR(10), T.DateEvt, 103), '') AS txt
FROM ODLN D
INNER JOIN DLN7 P ON P.DocEntry = D.DocEntry
INNER JOIN (SELECT 'CHRONOPOST' AS Transporteur, U_NumLtChr AS Colis, U_Statut AS Statut, U_DatEvt_Date AS DateEvt FROM "@IXVINOR_EDI_CPSUIVI" WHERE U_EDIExpDate IS NULL
            UNION ALL
            SELECT 'COLIPOSTE', U_Colis, U_CodeEvt, U_DateEvt FROM "@IXVINOR_EDI_SCSUIVI" WHERE U_EDIExpDate IS NULL) T ON T.Colis = P.U_IXVINOR_EDI_CPNumCol
WHERE D.DocEntry = @DocEntry AND D.ObjType = @ObjType
