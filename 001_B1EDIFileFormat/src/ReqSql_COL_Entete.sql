SELECT 'E;' + CAST("DocNum" AS NVARCHAR(20)) + ';' + "CardCode" + ';' + CAST(CAST("DocTotal" AS DECIMAL(19,2)) AS NVARCHAR(20)) AS "Document" FROM "OLaTable" WHERE "DocEntry" = @DocEntry
