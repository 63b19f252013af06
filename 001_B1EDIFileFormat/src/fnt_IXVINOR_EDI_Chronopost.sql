CREATE FUNCTION IXVINOR_EDI_fnChronopost (@DocEntry INT)
RETURNS TABLE AS RETURN
SELECT CAST(D.DocNum AS NVARCHAR(20)) + ';' + CAST(P.PackageNum AS NVARCHAR(20)) + ';' + D.CardCode + ';' + D.CardName + ';'
     + ISNULL(A.StreetS, '') + ';' + A.ZipCodeS + ';' + A.CityS + ';' + A.CountryS + ';'
     + ISNULL(D.U_IXVINOR_EDI_CPCtcDes, '') + ';' + ISNULL(D.U_IXVINOR_EDI_CPTelDes, '') + ';' + ISNULL(D.U_IXVINOR_EDI_CPMelDes, '') + ';'
     + COALESCE(D.U_IXVINOR_EDI_CPTypExp, C.U_IXVINOR_EDI_CPTypExp) + ';' + ISNULL(C.U_IXVINOR_EDI_CPSsCpt, '') + ';' + ISNULL(C.U_IXVINOR_EDI_CPLiv, '') AS txt
FROM ODLN D
INNER JOIN DLN7 P ON P.DocEntry = D.DocEntry
INNER JOIN OCRD C ON C.CardCode = D.CardCode
LEFT JOIN DLN12 A ON A.DocEntry = D.DocEntry
WHERE D.DocEntry = @DocEntry
