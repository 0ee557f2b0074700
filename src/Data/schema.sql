-- Schema of the eBook library (SQLite). Every table the code reads.
-- A book's own header/detail tables are not here: each book has its own (see example/seed.sql).
-- Internal books (pages, complementary controls, special events, signature cycles) key their rows by NUM_DOC.
-- BOOLEAN columns hold 0 or 1, DATETIME columns hold text such as 2024-03-05 00:00:00.

CREATE TABLE IF NOT EXISTS eBooks (
    Id INTEGER PRIMARY KEY,
    Name TEXT NOT NULL,
    Description TEXT,
    TemplateId INTEGER,
    HeaderTableName TEXT,
    DetailTableName TEXT,
    Report1 TEXT,
    Report2 TEXT,
    OptionalProcess TEXT,
    OptionalParameters TEXT,
    TaskList1 INTEGER,
    TaskList2 INTEGER,
    isMonthlyBook BOOLEAN DEFAULT 0
);

CREATE TABLE IF NOT EXISTS eBookTemplates (
    Id INTEGER PRIMARY KEY,
    ParentTemplate INTEGER DEFAULT 0,
    Description TEXT
);

CREATE TABLE IF NOT EXISTS eBookTemplateFields (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    TemplateId INTEGER NOT NULL,
    Section TEXT NOT NULL,              -- 'E' header, 'D' detail
    FieldName TEXT NOT NULL,
    Description TEXT,
    FieldType TEXT NOT NULL,            -- CLAVE, TEXTO, NUMERO, FECHA, SINO, ARCHIVO
    PageIndex INTEGER DEFAULT 0,
    Coord_X INTEGER DEFAULT 0,
    Coord_Y INTEGER DEFAULT 0,
    Width INTEGER DEFAULT 100,
    TabIndex INTEGER DEFAULT 0,
    MultiLine BOOLEAN DEFAULT 0,
    Hide BOOLEAN DEFAULT 0,
    isMandatory BOOLEAN DEFAULT 0,
    isTotalizable BOOLEAN DEFAULT 0,
    isBaseField BOOLEAN DEFAULT 0,
    isReadOnly BOOLEAN DEFAULT 0,
    Formula TEXT DEFAULT '',            -- field names in square brackets: [CANTIDAD]*[PRECIO]
    CalculationOrder INTEGER DEFAULT 0,
    LinkToBook INTEGER DEFAULT 0,       -- NUMERO field holding a document number of this book id
    Length INTEGER DEFAULT 0
);

CREATE TABLE IF NOT EXISTS eBookTemplatePages (
    NUM_DOC INTEGER PRIMARY KEY,
    TemplateId INTEGER NOT NULL,
    Name TEXT,
    Description TEXT,
    [Order] INTEGER DEFAULT 0           -- 0 is the main page, a field's PageIndex is a page's Order
);

-- Internal book CONTROLES_COMPLEMENTARIOS (register it in eBooks with this HeaderTableName).
CREATE TABLE IF NOT EXISTS eBookComplementaryControls (
    NUM_DOC INTEGER PRIMARY KEY,
    TemplateId INTEGER NOT NULL,
    Name TEXT,
    Caption TEXT,
    ControlType INTEGER DEFAULT 0,      -- 0 Label, 1 DataGridView
    PageIndex INTEGER DEFAULT 0,
    CoordX INTEGER DEFAULT 0,
    CoordY INTEGER DEFAULT 0,
    Width INTEGER DEFAULT 100,
    Height INTEGER DEFAULT 20,
    Query TEXT                          -- for a grid: the SQL whose rows it shows
);

CREATE TABLE IF NOT EXISTS eBookSpecialEvents (
    NUM_DOC INTEGER PRIMARY KEY,
    BookId INTEGER NOT NULL,
    EventTypeId INTEGER NOT NULL,       -- 1 SelectionChanged, 2 AfterDocumentIsSaved, 3 OnBeforeNewDocumentsActivated, 19 BeforeSavingDocument
    xBookDelegateName TEXT,             -- Namespace.Type.Method
    InParameters TEXT,
    OutParameters TEXT
);

CREATE TABLE IF NOT EXISTS eBookSignatureCycles (
    NUM_DOC INTEGER PRIMARY KEY,
    BookId INTEGER NOT NULL,
    Description TEXT,
    TipodeCiclo INTEGER DEFAULT 0
);

CREATE TABLE IF NOT EXISTS SessionVariables (
    SessionId INTEGER NOT NULL,
    Name TEXT NOT NULL,
    Value TEXT
);

CREATE TABLE IF NOT EXISTS eBookFilters (
    Id INTEGER PRIMARY KEY,
    Description TEXT,
    FilterText TEXT                     -- SQL condition, @PARM01..@PARM10 are replaced by quoted parameters
);

CREATE TABLE IF NOT EXISTS Bitacora (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    UserId INTEGER,
    Type TEXT,
    Text TEXT,
    Fecha DATETIME
);

CREATE TABLE IF NOT EXISTS Users (
    ID INTEGER PRIMARY KEY,
    Login TEXT NOT NULL UNIQUE,
    Iniciales TEXT,
    Password TEXT
);

-- Notes of documents (xEBN180021).
CREATE TABLE IF NOT EXISTS eBookNotes (
    NUM_DOC INTEGER PRIMARY KEY,
    TableName TEXT NOT NULL,          -- the book's header table
    DocumentNumber INTEGER NOT NULL,  -- NUM_DOC of the document
    Fecha TEXT,
    Usuario TEXT,
    Nota TEXT
);

-- Reports. Query is a SELECT whose @p0, @p1 ... take the caller's parameters (a book's report: @p0 = NUM_DOC as text).
CREATE TABLE IF NOT EXISTS eBookReports (
    Id INTEGER PRIMARY KEY,
    [Key] TEXT,
    Title TEXT,
    Query TEXT
);
CREATE TABLE IF NOT EXISTS eBookReportVariables (
    Id INTEGER PRIMARY KEY,
    ReportId INTEGER NOT NULL,
    Name TEXT,
    Question TEXT
);

-- Signers. The cycles themselves are eBookSignatureCycles (above; TipodeCiclo 0 Jerarquico, 1 NoJerarquico).
CREATE TABLE IF NOT EXISTS eBookSignerGroups (
    NUM_DOC INTEGER PRIMARY KEY,
    CicloId INTEGER NOT NULL,
    Descripcion TEXT,
    OrdenJerarquico INTEGER NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS eBookSigners (
    NUM_DOC INTEGER PRIMARY KEY,
    GrupoId INTEGER NOT NULL,
    Iniciales TEXT NOT NULL
);
CREATE TABLE IF NOT EXISTS eBookDocumentSignatures (
    NUM_DOC INTEGER PRIMARY KEY,
    IdDocumento INTEGER NOT NULL,
    FechaFirmado TEXT,
    GrupoFirmante INTEGER NOT NULL,
    Iniciales TEXT NOT NULL,
    Ciclo INTEGER NOT NULL
);

-- Integrators, their pages and the pages' field relations.
-- PageType: 0 Header, 1 Query. RelationType: 0 OneToOne, 1 OneToMany.
CREATE TABLE IF NOT EXISTS eBookIntegrators (
    NUM_DOC INTEGER PRIMARY KEY,
    [Key] TEXT NOT NULL,
    BookName TEXT NOT NULL,
    ViewKey TEXT
);
CREATE TABLE IF NOT EXISTS eBookIntegratorPages (
    NUM_DOC INTEGER PRIMARY KEY,
    IntegratorId INTEGER NOT NULL,
    [Order] INTEGER NOT NULL DEFAULT 0,
    Name TEXT NOT NULL,
    Description TEXT,
    BookName TEXT,
    ViewKey TEXT,
    ReportKey TEXT,
    PageType INTEGER NOT NULL DEFAULT 0,
    RelationType INTEGER NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS eBookIntegratorFieldRelations (
    NUM_DOC INTEGER PRIMARY KEY,
    PageId INTEGER NOT NULL,
    FieldName TEXT NOT NULL,        -- field of the page's book
    ParentFieldName TEXT NOT NULL   -- field of the integrator's general book
);

-- Views (a key naming a template).
CREATE TABLE IF NOT EXISTS eBookViews (
    NUM_DOC INTEGER PRIMARY KEY,
    [Key] TEXT NOT NULL,
    TemplateId INTEGER NOT NULL
);

-- Process buttons. ProgramName/SectionName are CLS_ButtonInfo's enum names (Integrator, CapturaInsumos);
-- ProgramId is the integrator's id; buttons are grouped in one dock panel per PanelCaption.
CREATE TABLE IF NOT EXISTS eBookProcessButtons (
    NUM_DOC INTEGER PRIMARY KEY,
    ProgramName TEXT NOT NULL,
    SectionName TEXT NOT NULL,
    ProgramId INTEGER NOT NULL,
    PanelCaption TEXT NOT NULL DEFAULT '',
    Caption TEXT NOT NULL,
    Process TEXT NOT NULL,
    Parameters TEXT,
    [Order] INTEGER NOT NULL DEFAULT 0
);

-- Stored layouts of controls.
CREATE TABLE IF NOT EXISTS eBookControlsLayouts (
    NUM_DOC INTEGER PRIMARY KEY,
    FormName TEXT NOT NULL,
    ControlName TEXT NOT NULL,
    [Key] TEXT NOT NULL,
    LayoutXml TEXT
);

-- Files attached to fields (UploadFile).
CREATE TABLE IF NOT EXISTS eBookFileAttachments (
    NUM_DOC INTEGER PRIMARY KEY,
    BookId INTEGER NOT NULL,
    Section TEXT NOT NULL,
    CveEnc TEXT NOT NULL,
    FieldName TEXT NOT NULL,
    Iniciales TEXT,
    FileName TEXT,
    Content BLOB,
    Fecha TEXT
);

-- Task lists. A book's TaskList1/TaskList2 name a TaskListId; its processes run in [Order] for the current
-- document, Parameters with @NUM_DOC as for the book's optional process.
CREATE TABLE IF NOT EXISTS eBookTaskListProcesses (
    NUM_DOC INTEGER PRIMARY KEY,
    TaskListId INTEGER NOT NULL,
    [Order] INTEGER NOT NULL DEFAULT 0,
    Process TEXT NOT NULL,
    Parameters TEXT
);

-- The toolbar's Agenda and Contactos, the rows of each user (Usuario is his login).
CREATE TABLE IF NOT EXISTS Agenda (NUM_DOC INTEGER PRIMARY KEY, Usuario TEXT NOT NULL, Fecha TEXT, Asunto TEXT);
CREATE TABLE IF NOT EXISTS Contactos (NUM_DOC INTEGER PRIMARY KEY, Usuario TEXT NOT NULL, Nombre TEXT, Telefono TEXT, Correo TEXT);
