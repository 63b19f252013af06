SELECT 1 AS "Ligne", 'UNH' AS "Segment", 'UNH+#MessageNum#+INVOIC:D:96A:UN''' AS "FileLine" FROM "OLatable" T0 WHERE T0."DocEntry" = @DocEntry
UNION ALL SELECT 2, 'BGM', 'BGM+380+' + CAST(T0."DocNum" AS NVARCHAR(20)) + '+9''' FROM "OLatable" T0 WHERE T0."DocEntry" = @DocEntry
UNION ALL SELECT 3, 'DTM', 'DTM+137:' + CONVERT(NVARCHAR(8), T0."DocDate", 112) + ':102''' FROM "OLatable" T0 WHERE T0."DocEntry" = @DocEntry
UNION ALL SELECT 4, 'NAD', 'NAD+BY+' + T0."CardCode" + '''' FROM "OLatable" T0 WHERE T0."DocEntry" = @DocEntry
UNION ALL SELECT 10 + 3 * T1."LineNum", 'LIN', 'LIN+' + CAST(T1."LineNum" + 1 AS NVARCHAR(20)) + '++' + T1."ItemCode" + '''' FROM "Latable1" T1 WHERE T1."DocEntry" = @DocEntry
UNION ALL SELECT 11 + 3 * T1."LineNum", 'QTY', 'QTY+47:' + CAST(CAST(T1."Quantity" AS DECIMAL(19,2)) AS NVARCHAR(20)) + '''' FROM "Latable1" T1 WHERE T1."DocEntry" = @DocEntry
UNION ALL SELECT 12 + 3 * T1."LineNum", 'MOA', 'MOA+203:' + CAST(CAST(T1."LineTotal" AS DECIMAL(19,2)) AS NVARCHAR(20)) + '''' FROM "Latable1" T1 WHERE T1."DocEntry" = @DocEntry
UNION ALL SELECT 100000, 'MOA', 'MOA+77:' + CAST(CAST(T0."DocTotal" AS DECIMAL(19,2)) AS NVARCHAR(20)) + '''' FROM "OLatable" T0 WHERE T0."DocEntry" = @DocEntry
UNION ALL SELECT 100001, 'UNT', 'UNT+' + CAST(6 + 3 * (SELECT COUNT(*) FROM "Latable1" T1 WHERE T1."DocEntry" = @DocEntry) AS NVARCHAR(20)) + '+#MessageNum#'''
ORDER BY 1
