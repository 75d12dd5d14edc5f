-- The add-on's database for the PostgreSQL behind the SQL Server stand-in: a few sample rows to see the screens with
-- (loaded only into an empty company catalog).
SET search_path = calidad, public;
DO $$ BEGIN
IF EXISTS (SELECT 1 FROM registro) THEN RETURN; END IF;
INSERT INTO registro VALUES (76123456, '7', 'Calidad Demo SpA', 'Fabricación de envases', 'Av. Industrial 100', 'Quilicura', 'Santiago', '22 123 4567');
INSERT INTO conctacte VALUES (11111111, '1', 'Cliente Demo Ltda', 'Comercio', 'Los Aromos 55', 'Maipú', 'Santiago', 'S');
INSERT INTO vendocumentos VALUES (10, 33, 33);
INSERT INTO venencabezado (grudoc, coddoc, codsii, numinv, fecdoc, fecven, rutcte, flgimp, glosa, neto, iva, total, loging, fecing, logmod, fecmod)
VALUES (10, 33, 33, 1, '2024-03-14 10:00', '2024-04-13', 11111111, 'S', 'Envases lote 1', 100000, 19000, 119000, 'admin', '2024-03-14', 'admin', '2024-03-14'),
       (10, 33, 33, 2, '2024-03-15 11:30', '2024-04-14', 11111111, 'N', 'Envases lote 2', 50000, 9500, 59500, 'admin', '2024-03-15', 'admin', '2024-03-15');
INSERT INTO vendetalle VALUES (10, 33, 1, 1, 'ENV-500', 'Envase 500 ml', 1000, 60, 60000), (10, 33, 1, 2, 'TAP-28', 'Tapa 28 mm', 2000, 20, 40000),
       (10, 33, 2, 1, 'ENV-1000', 'Envase 1 l', 500, 100, 50000);
INSERT INTO addcalidadenc VALUES (1, 33, 1, '2024-03-14', 'P-001');
INSERT INTO addcalidaddetalle VALUES (1, 1, 'Espesor', '0,30 ± 0,02 mm', '0,31 mm'), (1, 2, 'Hermeticidad', 'Sin fugas', 'Conforme');
INSERT INTO addcalidadprotocolo VALUES (1, 1, 'Muestreo según NCh 44'), (1, 2, 'Lote aprobado');
INSERT INTO conparametros (largo_cla, largo_sub, largo_cta, largo_cla_ifrs, largo_sub_ifrs, largo_cta_ifrs, foliacion, fecha, fechafija, periodo, mes)
VALUES (2, 2, 4, 2, 2, 4, 0, '01-01-2024', 0, 2024, 1);
INSERT INTO conplancuentas (periodo, cuenta, descripcion, marcaitem, marcanegocio, naturaleza, clase, subclase, imputacion)
VALUES (2024, '100000000', 'ACTIVO', 0, 0, 1, 0, 0, 0), (2024, '101000000', 'ACTIVO CIRCULANTE', 0, 0, 1, 1, 0, 0),
  (2024, '101010000', 'DISPONIBLE', 0, 0, 1, 1, 1, 0), (2024, '101010001', 'CAJA', 0, 0, 1, 1, 1, 1),
  (2024, '101010002', 'BANCO', 1, 1, 1, 1, 1, 2), (2024, '200000000', 'PASIVO', 0, 0, 2, 0, 0, 0),
  (2024, '201000000', 'PASIVO CIRCULANTE', 0, 0, 2, 1, 0, 0), (2024, '201010000', 'PROVEEDORES', 0, 0, 2, 1, 1, 0),
  (2024, '201010001', 'PROVEEDORES NACIONALES', 1, 0, 2, 1, 1, 1);
INSERT INTO peldarex.usuarios VALUES ('admin', 1, 1) ON CONFLICT DO NOTHING;
END $$;
