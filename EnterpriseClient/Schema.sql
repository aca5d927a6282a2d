-- Tables the library itself reads. Loaded into a fresh database before the example data.

-- One row per employee who may sign in; EmployeeID is the login name.
CREATE TABLE "Employees" (
    "EmployeeID" text PRIMARY KEY,
    "CompanyID" text,
    "DivisionID" text,
    "DepartmentID" text
);

-- A row means the employee may open the object; the flags give the rights inside it.
CREATE TABLE "AccessPermissions" (
    "EmployeeID" text NOT NULL,
    "ObjectName" text NOT NULL,
    "CanInsert" boolean NOT NULL DEFAULT false,
    "CanUpdate" boolean NOT NULL DEFAULT false,
    "CanDelete" boolean NOT NULL DEFAULT false,
    PRIMARY KEY ("EmployeeID", "ObjectName")
);

-- Texts of the phrases per language; Language is the SupportedLanguage name, e.g. 'de_DE'.
CREATE TABLE "Translations" (
    "Language" text NOT NULL,
    "ObjID" text NOT NULL,
    "Text" text NOT NULL,
    PRIMARY KEY ("Language", "ObjID")
);
