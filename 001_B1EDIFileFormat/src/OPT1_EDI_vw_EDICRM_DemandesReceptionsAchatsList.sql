CREATE VIEW OPT1_EDI_vw_EDICRM_DemandesReceptionsAchatsList AS
SELECT E.Code, E.U_DocDate, E.U_StatutGeneration, E.U_DateGeneration
FROM "@MG2S_DVTC_ASR_ENT" E
WHERE ISNULL(E.U_StatutGeneration, '') <> 'OK'
