-- Example data of the site: the business tables its pages use, their rows, the functions of its
-- actions and two employees with different rights. Loaded after EnterpriseClient/Schema.sql.
-- Every business table is keyed by company, division and department (the session filters) and
-- its own number or code.

CREATE TABLE "Customers" (
    "CompanyID" text NOT NULL,
    "DivisionID" text NOT NULL,
    "DepartmentID" text NOT NULL,
    "CustomerID" text NOT NULL,
    "CustomerName" text NOT NULL,
    "CustomerPhone" text,
    PRIMARY KEY ("CompanyID", "DivisionID", "DepartmentID", "CustomerID")
);

CREATE TABLE "Warehouses" (
    "CompanyID" text NOT NULL,
    "DivisionID" text NOT NULL,
    "DepartmentID" text NOT NULL,
    "WarehouseID" text NOT NULL,
    "WarehouseName" text NOT NULL,
    PRIMARY KEY ("CompanyID", "DivisionID", "DepartmentID", "WarehouseID")
);

CREATE TABLE "WarehouseBins" (
    "CompanyID" text NOT NULL,
    "DivisionID" text NOT NULL,
    "DepartmentID" text NOT NULL,
    "WarehouseID" text NOT NULL,
    "WarehouseBinID" text NOT NULL,
    "BinDescription" text,
    PRIMARY KEY ("CompanyID", "DivisionID", "DepartmentID", "WarehouseID", "WarehouseBinID"),
    FOREIGN KEY ("CompanyID", "DivisionID", "DepartmentID", "WarehouseID") REFERENCES "Warehouses"
);

-- The OrderHeader object: OrderHeader with its lines (OrderDetail) and its invoices (InvoiceHeader).
-- CustomerID is the lookup Customers_Via_CustomerID, which fills CustomerName and CustomerPhone.
CREATE TABLE "OrderHeader" (
    "CompanyID" text NOT NULL,
    "DivisionID" text NOT NULL,
    "DepartmentID" text NOT NULL,
    "OrderNumber" serial NOT NULL,
    "OrderDate" date NOT NULL DEFAULT current_date,
    "CustomerID" text NOT NULL,
    "CustomerName" text,
    "CustomerPhone" text,
    "Memorize" boolean NOT NULL DEFAULT false,
    "Posted" boolean NOT NULL DEFAULT false,
    "Total" numeric(12, 2) NOT NULL DEFAULT 0,
    "LockedBy" text,
    "LockTS" timestamp,
    PRIMARY KEY ("CompanyID", "DivisionID", "DepartmentID", "OrderNumber"),
    FOREIGN KEY ("CompanyID", "DivisionID", "DepartmentID", "CustomerID") REFERENCES "Customers"
);

-- Lookups Warehouses_Via_WarehouseID and WarehouseBins_Via_WarehouseBinID (WarehouseSelector).
CREATE TABLE "OrderDetail" (
    "CompanyID" text NOT NULL,
    "DivisionID" text NOT NULL,
    "DepartmentID" text NOT NULL,
    "OrderNumber" integer NOT NULL,
    "LineNumber" serial NOT NULL,
    "ItemID" text NOT NULL,
    "Description" text,
    "Quantity" numeric(12, 2) NOT NULL DEFAULT 1,
    "Price" numeric(12, 2) NOT NULL DEFAULT 0,
    "WarehouseID" text,
    "WarehouseBinID" text,
    PRIMARY KEY ("CompanyID", "DivisionID", "DepartmentID", "OrderNumber", "LineNumber"),
    FOREIGN KEY ("CompanyID", "DivisionID", "DepartmentID", "OrderNumber") REFERENCES "OrderHeader" ON DELETE CASCADE,
    FOREIGN KEY ("CompanyID", "DivisionID", "DepartmentID", "WarehouseID") REFERENCES "Warehouses",
    FOREIGN KEY ("CompanyID", "DivisionID", "DepartmentID", "WarehouseID", "WarehouseBinID") REFERENCES "WarehouseBins"
);

-- A transaction row: TargetForm, KeyField and TransactionNumber name the form that opens it
-- (ChildLinkField with IsTransactionLink). Seen from the InvoiceHeader object, OrderNumber is the
-- lookup OrderHeader_Via_OrderNumber.
CREATE TABLE "InvoiceHeader" (
    "CompanyID" text NOT NULL,
    "DivisionID" text NOT NULL,
    "DepartmentID" text NOT NULL,
    "InvoiceNumber" serial NOT NULL,
    "OrderNumber" integer NOT NULL,
    "InvoiceDate" date NOT NULL DEFAULT current_date,
    "Total" numeric(12, 2) NOT NULL DEFAULT 0,
    "TargetForm" text NOT NULL DEFAULT 'InvoiceHeader',
    "KeyField" text NOT NULL DEFAULT 'InvoiceNumber',
    "TransactionNumber" text,
    "LockedBy" text,
    "LockTS" timestamp,
    PRIMARY KEY ("CompanyID", "DivisionID", "DepartmentID", "InvoiceNumber"),
    FOREIGN KEY ("CompanyID", "DivisionID", "DepartmentID", "OrderNumber") REFERENCES "OrderHeader" ON DELETE CASCADE
);

-- Action "PostOrder": posts an order and makes its invoice; an order already posted is refused.
CREATE FUNCTION "PostOrder"("CompanyID" text, "DivisionID" text, "DepartmentID" text, "OrderNumber" integer)
RETURNS TABLE ("InvoiceNumber" integer) LANGUAGE plpgsql AS $$
DECLARE
    o "OrderHeader";
    n integer;
BEGIN
    SELECT * INTO o FROM "OrderHeader" h
     WHERE h."CompanyID" = $1 AND h."DivisionID" = $2 AND h."DepartmentID" = $3 AND h."OrderNumber" = $4;
    IF NOT FOUND THEN
        RAISE EXCEPTION 'Order % does not exist', $4;
    END IF;
    IF o."Posted" THEN
        RAISE EXCEPTION 'Order % is already posted', $4;
    END IF;
    UPDATE "OrderHeader" h SET "Posted" = true, "Total" = COALESCE((SELECT sum(d."Quantity" * d."Price")
        FROM "OrderDetail" d WHERE d."CompanyID" = $1 AND d."DivisionID" = $2 AND d."DepartmentID" = $3 AND d."OrderNumber" = $4), 0)
     WHERE h."CompanyID" = $1 AND h."DivisionID" = $2 AND h."DepartmentID" = $3 AND h."OrderNumber" = $4
    RETURNING h."Total" INTO o."Total";
    INSERT INTO "InvoiceHeader" ("CompanyID", "DivisionID", "DepartmentID", "OrderNumber", "Total")
    VALUES ($1, $2, $3, $4, o."Total") RETURNING "InvoiceHeader"."InvoiceNumber" INTO n;
    UPDATE "InvoiceHeader" i SET "TransactionNumber" = n::text
     WHERE i."CompanyID" = $1 AND i."DivisionID" = $2 AND i."DepartmentID" = $3 AND i."InvoiceNumber" = n;
    RETURN QUERY SELECT n;
END $$;

-- Action "PostAll": posts the department's unposted orders as PostOrder does; gives their count.
CREATE FUNCTION "PostAll"("CompanyID" text, "DivisionID" text, "DepartmentID" text)
RETURNS integer LANGUAGE plpgsql AS $$
DECLARE
    n integer;
    posted integer := 0;
BEGIN
    FOR n IN SELECT h."OrderNumber" FROM "OrderHeader" h
              WHERE h."CompanyID" = $1 AND h."DivisionID" = $2 AND h."DepartmentID" = $3 AND NOT h."Posted" ORDER BY 1 LOOP
        PERFORM "PostOrder"($1, $2, $3, n);
        posted := posted + 1;
    END LOOP;
    RETURN posted;
END $$;

INSERT INTO "Customers" VALUES
    ('ACME', 'MAIN', 'SALES', 'C001', 'Alpha Corp', '555-0101'),
    ('ACME', 'MAIN', 'SALES', 'C002', 'Beta Ltd', '555-0102'),
    ('ACME', 'MAIN', 'SALES', 'C003', 'Gamma Inc', NULL);

INSERT INTO "Warehouses" VALUES
    ('ACME', 'MAIN', 'SALES', 'MAIN', 'Main warehouse'),
    ('ACME', 'MAIN', 'SALES', 'EAST', 'East warehouse');

INSERT INTO "WarehouseBins" VALUES
    ('ACME', 'MAIN', 'SALES', 'MAIN', 'A1', 'Aisle 1'),
    ('ACME', 'MAIN', 'SALES', 'MAIN', 'A2', 'Aisle 2'),
    ('ACME', 'MAIN', 'SALES', 'EAST', 'E1', 'East 1');

-- Orders 1 to 12 for the employees' department (two list pages of 10), with totals for the list's
-- charts, 13 for another one.
INSERT INTO "OrderHeader" ("CompanyID", "DivisionID", "DepartmentID", "OrderDate", "CustomerID", "CustomerName", "CustomerPhone", "Total")
SELECT 'ACME', 'MAIN', 'SALES', date '2024-01-01' + i, c."CustomerID", c."CustomerName", c."CustomerPhone", 10 * i
  FROM generate_series(1, 12) i
  JOIN "Customers" c ON c."CustomerID" = 'C00' || (i % 3 + 1);
INSERT INTO "Customers" VALUES ('ACME', 'MAIN', 'SERVICE', 'C001', 'Alpha Service', NULL);
INSERT INTO "OrderHeader" ("CompanyID", "DivisionID", "DepartmentID", "CustomerID", "CustomerName")
VALUES ('ACME', 'MAIN', 'SERVICE', 'C001', 'Alpha Service');

INSERT INTO "OrderDetail" ("CompanyID", "DivisionID", "DepartmentID", "OrderNumber", "ItemID", "Description", "Quantity", "Price", "WarehouseID", "WarehouseBinID") VALUES
    ('ACME', 'MAIN', 'SALES', 1, 'ITEM1', 'Bolts', 10, 1.50, 'MAIN', 'A1'),
    ('ACME', 'MAIN', 'SALES', 1, 'ITEM2', 'Nuts', 20, 0.25, 'MAIN', 'A2'),
    ('ACME', 'MAIN', 'SALES', 2, 'ITEM1', 'Bolts', 5, 1.50, 'EAST', 'E1');

-- Order 1 is posted, with invoice 1.
SELECT "PostOrder"('ACME', 'MAIN', 'SALES', 1);

INSERT INTO "Employees" ("EmployeeID", "CompanyID", "DivisionID", "DepartmentID") VALUES
    ('admin', 'ACME', 'MAIN', 'SALES'),
    ('clerk', 'ACME', 'MAIN', 'SALES');

-- admin has every right on every object; clerk may open OrderHeader only, and not change it.
INSERT INTO "AccessPermissions" ("EmployeeID", "ObjectName", "CanInsert", "CanUpdate", "CanDelete")
SELECT 'admin', o, true, true, true
  FROM unnest(ARRAY['OrderHeader', 'InvoiceHeader', 'Customers', 'Warehouses']) o;
INSERT INTO "AccessPermissions" ("EmployeeID", "ObjectName", "CanInsert", "CanUpdate", "CanDelete")
VALUES ('clerk', 'OrderHeader', false, false, false);

-- German texts of the pages' phrases, and the warehouse-bin lookup list for admin.
INSERT INTO "Translations" ("Language", "ObjID", "Text") VALUES
    ('de_DE', 'Session', 'Sitzung'),
    ('de_DE', 'Root', 'Stamm'),
    ('de_DE', 'Orders', 'Aufträge'),
    ('de_DE', 'Order', 'Auftrag'),
    ('de_DE', 'Lines', 'Positionen'),
    ('de_DE', 'Invoices', 'Rechnungen'),
    ('de_DE', 'Order Processing', 'Auftragsbearbeitung'),
    ('de_DE', 'Setup', 'Einrichtung'),
    ('de_DE', 'Customers', 'Kunden'),
    ('de_DE', 'Edit', 'Bearbeiten'),
    ('de_DE', 'Save', 'Speichern'),
    ('de_DE', 'Cancel', 'Abbrechen'),
    ('de_DE', 'Memorize', 'Merken'),
    ('de_DE', 'UnMemorize', 'Nicht merken'),
    ('de_DE', 'Post selected', 'Markierte buchen'),
    ('de_DE', 'New order', 'Neuer Auftrag'),
    ('de_DE', 'Show Search', 'Suche anzeigen'),
    ('de_DE', 'Hide Search', 'Suche ausblenden');
INSERT INTO "AccessPermissions" ("EmployeeID", "ObjectName", "CanInsert", "CanUpdate", "CanDelete")
VALUES ('admin', 'WarehouseBins', false, false, false);
