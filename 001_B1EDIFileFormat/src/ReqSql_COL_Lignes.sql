SELECT 'L;' + "ItemCode" + ';' + CAST(CAST("Quantity" AS DECIMAL(19,2)) AS NVARCHAR(20)) AS "LigneDocument" FROM "LaTable1" WHERE "DocEntry" = @DocEntry ORDER BY "LineNum"
