SELECT 1 AS "Ligne", 'ENT;#InterChangeRef#;#MessageNum#;' + CAST(T0."DocNum" AS NVARCHAR(20)) + ';' + CONVERT(NVARCHAR(8), T0."DocDate", 112) + ';' + T0."CardCode" + ';' + CAST(CAST(T0."DocTotal" AS DECIMAL(19,2)) AS NVARCHAR(20)) AS "FileLine" FROM "OLatable" T0 WHERE T0."DocEntry" = @DocEntry
UNION ALL SELECT 2 + T1."LineNum", 'LIG;' + T1."ItemCode" + ';' + CAST(CAST(T1."Quantity" AS DECIMAL(19,2)) AS NVARCHAR(20)) + ';' + CAST(CAST(T1."LineTotal" AS DECIMAL(19,2)) AS NVARCHAR(20)) FROM "Latable1" T1 WHERE T1."DocEntry" = @DocEntry
ORDER BY 1
