CREATE FUNCTION OPT1_EDI_fn_EDICRM_GenereReceptionsAchats (@Code NVARCHAR(50))
RETURNS TABLE AS RETURN
SELECT C.CardCode, E.U_DocDate, L.U_BaseEntry, L.U_BaseLine, L.U_Quantity
FROM "@MG2S_DVTC_ASR_ENT" E
INNER JOIN "@MG2S_DVTC_ASR_LIG" L ON L.U_Demande = E.Code
INNER JOIN OPOR C ON C.DocEntry = L.U_BaseEntry
WHERE E.Code = @Code
