-- Example data, run on a new database after src/Data/schema.sql.
-- Formulas name other fields in square brackets: [CANTIDAD]*[PRECIO].

INSERT INTO Users (ID, Login, Iniciales, Password) VALUES
    (1, 'demo', 'DEM', 'demo'),
    (2, 'otro', 'OTR', 'otro');

INSERT INTO eBooks (Id, Name, Description, TemplateId, HeaderTableName, DetailTableName, Report1, Report2,
                    OptionalProcess, OptionalParameters, TaskList1, TaskList2, isMonthlyBook) VALUES
    (1, 'PEDIDOS', 'Pedidos de clientes', 1, 'PedidosENC', 'PedidosDET', '', '', '', '', 0, 0, 0),
    (2, 'CONTROLES_COMPLEMENTARIOS', 'Controles complementarios de plantillas', 0, 'eBookComplementaryControls', '', '', '', '', '', 0, 0, 0);

INSERT INTO eBookTemplates (Id, ParentTemplate, Description) VALUES (1, 0, 'Pedidos de clientes');

INSERT INTO eBookTemplatePages (NUM_DOC, TemplateId, Name, Description, [Order]) VALUES
    (1, 1, 'General', 'Datos generales del pedido', 0),
    (2, 1, 'Adicionales', 'Observaciones y archivo adjunto', 1);

INSERT INTO eBookTemplateFields (TemplateId, Section, FieldName, Description, FieldType, PageIndex, Coord_X, Coord_Y, Width, TabIndex,
                                 MultiLine, Hide, isMandatory, isTotalizable, isBaseField, isReadOnly, Formula, CalculationOrder, LinkToBook, Length) VALUES
    (1, 'E', 'CLIENTE',       'Cliente',            'CLAVE',   0,   0,  0, 100, 1, 0, 0, 0, 0, 1, 0, '', 0, 0, 10),
    (1, 'E', 'NOMBRE',        'Nombre del cliente', 'TEXTO',   0, 100,  0, 300, 2, 0, 0, 1, 0, 1, 0, '', 0, 0, 100),
    (1, 'E', 'FECHA',         'Fecha del pedido',   'FECHA',   0,   0, 30, 100, 3, 0, 0, 0, 0, 1, 0, '', 0, 0, 0),
    (1, 'E', 'DESCUENTO',     'Descuento',          'NUMERO',  0, 100, 30, 100, 4, 0, 0, 0, 0, 0, 0, '', 0, 0, 0),
    (1, 'E', 'URGENTE',       'Urgente',            'SINO',    0, 200, 30, 100, 5, 0, 0, 0, 0, 0, 0, '', 0, 0, 0),
    (1, 'E', 'REFERENCIA',    'Referencia interna', 'TEXTO',   0, 300, 30, 100, 6, 0, 1, 0, 0, 0, 0, '', 0, 0, 20),
    (1, 'E', 'OBSERVACIONES', 'Observaciones',      'TEXTO',   1,   0,  0, 400, 7, 1, 0, 0, 0, 0, 0, '', 0, 0, 500),
    (1, 'E', 'ADJUNTO',       'Archivo adjunto',    'ARCHIVO', 1,   0, 60, 400, 8, 0, 0, 0, 0, 0, 0, '', 0, 0, 250),
    (1, 'D', 'DESCRIPCION',   'Descripción',        'TEXTO',   0,   0,  0, 300, 1, 0, 0, 1, 0, 0, 0, '', 0, 0, 100),
    (1, 'D', 'CANTIDAD',      'Cantidad',           'NUMERO',  0, 300,  0, 100, 2, 0, 0, 0, 0, 0, 0, '', 0, 0, 0),
    (1, 'D', 'PRECIO',        'Precio',             'NUMERO',  0, 400,  0, 100, 3, 0, 0, 0, 0, 0, 0, '', 0, 0, 0),
    (1, 'D', 'IMPORTE',       'Importe',            'NUMERO',  0, 500,  0, 100, 4, 0, 0, 0, 1, 0, 1, '[CANTIDAD]*[PRECIO]', 1, 0, 0);

INSERT INTO eBookComplementaryControls (NUM_DOC, TemplateId, Name, Caption, ControlType, PageIndex, CoordX, CoordY, Width, Height, Query) VALUES
    (1, 1, 'lblAviso', 'El nombre del cliente es obligatorio.', 0, 0, 0, 60, 400, 20, '');

CREATE TABLE IF NOT EXISTS PedidosENC (
    CVE_ENC INTEGER PRIMARY KEY AUTOINCREMENT,
    NUM_DOC INTEGER,
    usuario TEXT,
    CLIENTE TEXT,
    NOMBRE TEXT,
    FECHA DATETIME,
    DESCUENTO REAL,
    URGENTE BOOLEAN,
    REFERENCIA TEXT,
    OBSERVACIONES TEXT,
    ADJUNTO TEXT
);

CREATE TABLE IF NOT EXISTS PedidosDET (
    IDDET INTEGER PRIMARY KEY AUTOINCREMENT,
    CVE_ENC INTEGER,
    DESCRIPCION TEXT,
    CANTIDAD REAL,
    PRECIO REAL,
    IMPORTE REAL
);

INSERT INTO PedidosENC (CVE_ENC, NUM_DOC, usuario, CLIENTE, NOMBRE, FECHA, DESCUENTO, URGENTE, REFERENCIA, OBSERVACIONES, ADJUNTO) VALUES
    (1, 1, 'demo', 'C001', 'Comercial del Norte', '2024-03-05 00:00:00', 5.0, 1, 'REF-1', 'Entregar en almacén.', ''),
    (2, 2, 'otro', 'C002', 'Papelería Central',   '2024-03-07 00:00:00', 0.0, 0, 'REF-2', '', '');

INSERT INTO PedidosDET (CVE_ENC, DESCRIPCION, CANTIDAD, PRECIO, IMPORTE) VALUES
    (1, 'Cuaderno profesional', 10, 25.5, 255.0),
    (1, 'Bolígrafo azul',       20,  6.0, 120.0),
    (2, 'Carpeta tamaño carta',  5, 12.0,  60.0),
    (2, 'Engrapadora',           1, 95.0,  95.0),
    (2, 'Caja de grapas',        3, 18.0,  54.0);

-- Signing. Book 1 has a hierarchical cycle (group 1, then group 2) and a non-hierarchical one (group 3); jefe signs in none.
INSERT INTO eBookSignatureCycles (NUM_DOC, BookId, Description, TipodeCiclo) VALUES
    (1, 1, 'Autorización del pedido', 0),
    (2, 1, 'Revisión del pedido', 1);
INSERT INTO eBookSignerGroups (NUM_DOC, CicloId, Descripcion, OrdenJerarquico) VALUES
    (1, 1, 'Ventas', 1),
    (2, 1, 'Dirección', 2),
    (3, 2, 'Revisores', 1);
INSERT INTO eBookSigners (GrupoId, Iniciales) VALUES (1, 'DEM'), (2, 'OTR'), (3, 'DEM'), (3, 'OTR');
INSERT INTO Users (ID, Login, Iniciales, Password) VALUES (3, 'jefe', 'JEF', 'jefe');

-- Integrator PEDIDO_CLIENTE: the order (book 1) with its client's file (one-to-one), contacts (one-to-many)
-- and other orders (query), all related by CLIENTE; one process button.
INSERT INTO eBooks (Id, Name, Description, TemplateId, HeaderTableName, DetailTableName) VALUES
    (3, 'CLIENTES', 'Clientes', 2, 'ClientesENC', 'ClientesDET'),
    (4, 'CONTACTOS', 'Contactos de clientes', 3, 'ContactosENC', '');
INSERT INTO eBookTemplates (Id, ParentTemplate, Description) VALUES (2, 0, 'Clientes'), (3, 0, 'Contactos');
INSERT INTO eBookTemplateFields (TemplateId, Section, FieldName, Description, FieldType, Coord_X, Coord_Y, Width, TabIndex, Length) VALUES
    (2, 'E', 'CLIENTE', 'Cliente', 'CLAVE', 0, 0, 100, 1, 10),
    (2, 'E', 'RFC', 'RFC', 'TEXTO', 100, 0, 150, 2, 13),
    (3, 'E', 'CLIENTE', 'Cliente', 'CLAVE', 0, 0, 100, 1, 10),
    (3, 'E', 'CONTACTO', 'Contacto', 'TEXTO', 0, 30, 200, 2, 60);
CREATE TABLE ClientesENC (CVE_ENC INTEGER PRIMARY KEY AUTOINCREMENT, NUM_DOC INTEGER, usuario TEXT, CLIENTE TEXT, RFC TEXT);
CREATE TABLE ClientesDET (IDDET INTEGER PRIMARY KEY AUTOINCREMENT, CVE_ENC INTEGER);
CREATE TABLE ContactosENC (CVE_ENC INTEGER PRIMARY KEY AUTOINCREMENT, NUM_DOC INTEGER, usuario TEXT, CLIENTE TEXT, CONTACTO TEXT NOT NULL);
INSERT INTO ClientesENC (NUM_DOC, usuario, CLIENTE, RFC) VALUES (1, 'demo', 'C001', 'CNO800101AB1');
INSERT INTO ContactosENC (NUM_DOC, usuario, CLIENTE, CONTACTO) VALUES (1, 'demo', 'C001', 'Ana Ruiz'), (2, 'demo', 'C002', 'Luis Paz');
INSERT INTO eBookReports (Id, [Key], Title, Query) VALUES (10, 'PEDIDOS_CLIENTE', 'Pedidos del cliente', 'SELECT NUM_DOC, FECHA, NOMBRE, CLIENTE FROM PedidosENC');
INSERT INTO eBookIntegrators (NUM_DOC, [Key], BookName) VALUES (1, 'PEDIDO_CLIENTE', 'PEDIDOS');
INSERT INTO eBookIntegratorPages (NUM_DOC, IntegratorId, [Order], Name, Description, BookName, ReportKey, PageType, RelationType) VALUES
    (1, 1, 0, 'Cliente', 'Ficha del cliente', 'CLIENTES', '', 0, 0),
    (2, 1, 1, 'Contactos', 'Contactos del cliente', 'CONTACTOS', '', 0, 1),
    (3, 1, 2, 'Pedidos', 'Otros pedidos del cliente', '', 'PEDIDOS_CLIENTE', 1, 0);
INSERT INTO eBookIntegratorFieldRelations (PageId, FieldName, ParentFieldName) VALUES (1, 'CLIENTE', 'CLIENTE'), (2, 'CLIENTE', 'CLIENTE'), (3, 'CLIENTE', 'CLIENTE');
INSERT INTO eBookProcessButtons (ProgramName, SectionName, ProgramId, PanelCaption, Caption, Process, Parameters) VALUES
    ('Integrator', 'CapturaInsumos', 1, 'Procesos', 'Ejecutar proceso', '/bin/true', '@NUM_DOC');

-- A linked number field, a monthly book (March 2024) whose document links to order 1, a stored filter and a session.
ALTER TABLE PedidosENC ADD COLUMN PEDIDO_ORIGEN REAL;
INSERT INTO eBookTemplateFields (TemplateId, Section, FieldName, Description, FieldType, PageIndex, Coord_Y, Width, TabIndex, LinkToBook) VALUES
    (1, 'E', 'PEDIDO_ORIGEN', 'Pedido de origen', 'NUMERO', 1, 90, 200, 9, 1);
INSERT INTO eBooks (Id, Name, Description, TemplateId, HeaderTableName, DetailTableName, isMonthlyBook) VALUES
    (5, 'PEDIDOS_MES', 'Pedidos del mes', 1, 'dbENC03245', 'dbDET03245', 1);
CREATE TABLE dbENC03245 (CVE_ENC INTEGER PRIMARY KEY AUTOINCREMENT, NUM_DOC INTEGER, usuario TEXT, CLIENTE TEXT, NOMBRE TEXT,
    FECHA DATETIME, DESCUENTO REAL, URGENTE BOOLEAN, REFERENCIA TEXT, OBSERVACIONES TEXT, ADJUNTO TEXT, PEDIDO_ORIGEN REAL);
CREATE TABLE dbDET03245 (IDDET INTEGER PRIMARY KEY AUTOINCREMENT, CVE_ENC INTEGER, DESCRIPCION TEXT, CANTIDAD REAL, PRECIO REAL, IMPORTE REAL);
INSERT INTO dbENC03245 (NUM_DOC, usuario, CLIENTE, NOMBRE, PEDIDO_ORIGEN) VALUES (1, 'demo', 'C001', 'Comercial del Norte', 1);
INSERT INTO eBookFilters (Id, Description, FilterText) VALUES (1, 'Pedidos de un usuario', 'usuario = @PARM01');
INSERT INTO SessionVariables (SessionId, Name, Value) VALUES
    (1, 'BOOK.BOOK_ID', '1'), (1, 'BOOK.VIEW_ID', '1'), (1, 'BOOK.DOC_NUMBER', '1'), (1, 'BOOK.FILTER_ID', '1'), (1, 'BOOK.FILTER_PARM01', 'demo');

-- Two reports on the book (the user picks one), its optional process and a task list.
INSERT INTO eBookReports (Id, [Key], Title, Query) VALUES
    (1, 'PEDIDO_DETALLE', 'Partidas del pedido', 'SELECT d.DESCRIPCION, d.CANTIDAD, d.PRECIO, d.IMPORTE FROM PedidosDET d JOIN PedidosENC e ON e.CVE_ENC = d.CVE_ENC WHERE e.NUM_DOC = @p0 ORDER BY d.IDDET'),
    (2, 'PEDIDO_DATOS', 'Datos del pedido', 'SELECT NUM_DOC, CLIENTE, NOMBRE, FECHA FROM PedidosENC WHERE NUM_DOC = @p0');
INSERT INTO eBookTaskListProcesses (NUM_DOC, TaskListId, [Order], Process, Parameters) VALUES
    (1, 1, 1, '/bin/true', '--pedido @NUM_DOC'),
    (2, 1, 2, '/bin/echo', 'pedido');
UPDATE eBooks SET Report1 = '1', Report2 = '2', OptionalProcess = '/bin/true', OptionalParameters = '--pedido @NUM_DOC', TaskList1 = 1 WHERE Id = 1;

-- A second book of template 1 (its own tables), to import from and export to.
INSERT INTO eBooks (Id, Name, Description, TemplateId, HeaderTableName, DetailTableName, Report1, Report2,
                    OptionalProcess, OptionalParameters, TaskList1, TaskList2, isMonthlyBook) VALUES
    (6, 'PEDIDOS_SUCURSAL', 'Pedidos de la sucursal', 1, 'PedidosSucENC', 'PedidosSucDET', '', '', '', '', 0, 0, 0);
CREATE TABLE PedidosSucENC (CVE_ENC INTEGER PRIMARY KEY AUTOINCREMENT, NUM_DOC INTEGER, usuario TEXT, CLIENTE TEXT, NOMBRE TEXT,
    FECHA DATETIME, DESCUENTO REAL, URGENTE BOOLEAN, REFERENCIA TEXT, OBSERVACIONES TEXT, ADJUNTO TEXT, PEDIDO_ORIGEN REAL);
CREATE TABLE PedidosSucDET (IDDET INTEGER PRIMARY KEY AUTOINCREMENT, CVE_ENC INTEGER, DESCRIPCION TEXT, CANTIDAD REAL, PRECIO REAL, IMPORTE REAL);
INSERT INTO PedidosSucENC (CVE_ENC, NUM_DOC, usuario, CLIENTE, NOMBRE, FECHA, DESCUENTO, URGENTE, REFERENCIA, OBSERVACIONES, ADJUNTO, PEDIDO_ORIGEN) VALUES
    (1, 1, 'demo', 'S001', 'Abarrotes del Sur', '2024-04-02 00:00:00', 2.0, 0, 'SUC-1', '', '', 1);
INSERT INTO PedidosSucDET (IDDET, CVE_ENC, DESCRIPCION, CANTIDAD, PRECIO, IMPORTE) VALUES (1, 1, 'Folder', 4, 3.5, 14.0);
