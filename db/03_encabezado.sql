-- The add-on's database for the PostgreSQL behind the SQL Server stand-in: the sales-document header (ClsEncabezado).
SET client_min_messages = warning;
SET search_path = calidad, public;

CREATE TABLE IF NOT EXISTS cotnotapedido (coddoc integer, numdoc integer, fecha_ingreso timestamp);
CREATE TABLE IF NOT EXISTS pvtpagos (tipopago integer, glosa text, fecing timestamp);
CREATE TABLE IF NOT EXISTS invreferenciaskit (tipodoc integer, numdoc integer, consumo numeric, entrada numeric);
-- Exchange folder of each export unit; the PostgreSQL server writes and reads the files there
-- (the role needs pg_write_server_files and pg_read_server_files).
CREATE TABLE IF NOT EXISTS venunidades (unidad text PRIMARY KEY, carpeta text);

CREATE OR REPLACE FUNCTION sp_venencabezado_sel(coddoc integer, grudoc integer, numinv integer)
RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE c refcursor;
BEGIN
  OPEN c FOR SELECT e.*, e.xmin::text::bigint AS "timestamp" FROM venencabezado e
    WHERE e.coddoc = $1 AND e.grudoc = $2 AND e.numinv = $3;
  RETURN NEXT c;
END $$;

CREATE OR REPLACE FUNCTION sp_vendocumento_signature_enc(coddoc integer, grudoc integer, numinv integer)
RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE c refcursor;
BEGIN
  OPEN c FOR SELECT e.*, t.digcte, t.nomcte, t.gircte, t.dirsuc, t.maniva
    FROM venencabezado e LEFT JOIN conctacte t ON t.rutcte = e.rutcte
    WHERE e.coddoc = $1 AND e.grudoc = $2 AND e.numinv = $3;
  RETURN NEXT c;
END $$;

-- _N, _A, _R (operatoria =, +, -) all save the header; the stock side is not part of the add-on.
-- nuevo = 1 inserts (a used number gives the duplicate-key error), then every call updates.
DO $do$ DECLARE s text; BEGIN FOREACH s IN ARRAY ARRAY['n', 'a', 'r'] LOOP EXECUTE format($f$
CREATE OR REPLACE FUNCTION sp_vengrabar_encabezado_%s(grudoc integer, coddoc integer, codsii integer,
  numinv integer, numleg integer, fecdoc timestamp, fecven text, rutcte integer, tipref1 integer, docref1 text,
  tipref2 integer, docref2 text, tipref3 integer, docref3 text, tipref4 integer, docref4 text, tipref5 integer,
  docref5 text, codmon integer, monpar numeric, codbod integer, boddes integer, codcen integer, flgimp text,
  glosa text, gloser text, subtotal bigint, descuentos bigint, recargos bigint, neto bigint, iva bigint,
  total bigint, codpag integer, plapag integer, codlis integer, codloc integer, codcon integer, codsuc integer,
  exento bigint, codven integer, pattra text, ruttra integer, digtra text, dirdes text, regdes text, ciudes text,
  comdes text, coment text, motivo integer, codana integer, loging text, fecing text, logmod text, fecmod text,
  fecref1 text, fecref2 text, fecref3 text, fecref4 text, fecref5 text, bodori integer, totimpadi numeric,
  saltarstock integer, tipret integer, ivaret bigint, seguro bigint, caja integer, cajero integer,
  pordescuento numeric, nuevo integer, fecha text, origen integer) RETURNS void LANGUAGE plpgsql AS $b$
#variable_conflict use_variable
BEGIN
  IF nuevo = 1 THEN
    INSERT INTO venencabezado (grudoc, coddoc, numinv, loging, fecing)
    VALUES (grudoc, coddoc, numinv, loging, coalesce(txt_fecha(fecing), localtimestamp));
  END IF;
  UPDATE venencabezado e SET codsii = codsii, numleg = numleg, fecdoc = fecdoc, fecven = txt_fecha(fecven),
    rutcte = rutcte, tipref1 = tipref1, docref1 = txt_num(docref1), tipref2 = tipref2, docref2 = txt_num(docref2),
    tipref3 = tipref3, docref3 = txt_num(docref3), tipref4 = tipref4, docref4 = txt_num(docref4),
    tipref5 = tipref5, docref5 = txt_num(docref5), codmon = codmon, monpar = monpar, codbod = codbod,
    boddes = boddes, codcen = codcen, flgimp = flgimp, glosa = glosa, gloser = gloser, subtotal = subtotal,
    descuentos = descuentos, recargos = recargos, neto = neto, iva = iva, total = total, codpag = codpag,
    plapag = plapag, codlis = codlis, codloc = codloc, codcon = codcon, codsuc = codsuc, exento = exento,
    codven = codven, pattra = pattra, ruttra = ruttra, digtra = digtra, dirdes = dirdes, regdes = regdes,
    ciudes = ciudes, comdes = comdes, coment = coment, motivo = motivo, codana = codana, logmod = logmod,
    fecmod = coalesce(txt_fecha(fecmod), localtimestamp), fecref1 = txt_fecha(fecref1),
    fecref2 = txt_fecha(fecref2), fecref3 = txt_fecha(fecref3), fecref4 = txt_fecha(fecref4),
    fecref5 = txt_fecha(fecref5), totimpadi = totimpadi, tipret = tipret, ivaret = ivaret, seguro = seguro,
    caja = caja, cajero = cajero, pordescuento = pordescuento, origen = origen
  WHERE e.grudoc = grudoc AND e.coddoc = coddoc AND e.numinv = numinv;
END $b$ $f$, s); END LOOP; END $do$;

-- Delete a document and its lines: _N, _A, _R, _T by operatoria, the voucher and the receipts register.
CREATE OR REPLACE FUNCTION ven_borrar(grudoc integer, coddoc integer, numinv integer) RETURNS void LANGUAGE sql AS $$
  DELETE FROM vendetalle d WHERE d.grudoc = $1 AND d.coddoc = $2 AND d.numinv = $3;
  DELETE FROM venencabezado e WHERE e.grudoc = $1 AND e.coddoc = $2 AND e.numinv = $3 $$;
DO $do$ DECLARE s text; BEGIN FOREACH s IN ARRAY ARRAY['n', 'a', 'r', 't'] LOOP EXECUTE format($f$
CREATE OR REPLACE FUNCTION sp_venborrar_documento_%s(grudoc integer, coddoc integer, numinv integer,
  codbod integer DEFAULT 0, boddes integer DEFAULT 0) RETURNS void LANGUAGE sql AS 'SELECT ven_borrar($1, $2, $3)'
$f$, s); END LOOP; END $do$;
CREATE OR REPLACE FUNCTION sp_venborrarvale(grudoc integer, coddoc integer, numinv integer, codloc integer,
  codbod integer, tipo integer DEFAULT 1) RETURNS void LANGUAGE sql AS 'SELECT ven_borrar($1, $2, $3)';
CREATE OR REPLACE FUNCTION sp_venborrar_registro_boletas(grudoc integer, coddoc integer, numinv integer)
RETURNS void LANGUAGE sql AS 'SELECT ven_borrar($1, $2, $3)';

CREATE OR REPLACE FUNCTION sp_venultimo_docto(coddoc integer, grudoc integer, codloc integer, caja integer)
RETURNS TABLE (numinv integer) LANGUAGE sql AS $$
  SELECT max(e.numinv) FROM venencabezado e WHERE e.coddoc = $1 AND e.grudoc = $2 AND e.codloc = $3 AND e.caja = $4 $$;
CREATE OR REPLACE FUNCTION sp_venultimo_docto_local(coddoc integer, grudoc integer, codsuc integer)
RETURNS TABLE (numinv integer) LANGUAGE sql AS $$
  SELECT max(e.numinv) FROM venencabezado e WHERE e.coddoc = $1 AND e.grudoc = $2 AND e.codsuc = $3 $$;

CREATE OR REPLACE FUNCTION sp_venmarca_impreso(coddoc integer, grudoc integer, numinv integer, flgimp text)
RETURNS void LANGUAGE sql AS $$
  UPDATE venencabezado e SET flgimp = $4 WHERE e.coddoc = $1 AND e.grudoc = $2 AND e.numinv = $3 $$;

CREATE OR REPLACE FUNCTION sp_vendocumento_sii(grudoc integer, codsii integer, numinv integer)
RETURNS TABLE (fecdoc timestamp) LANGUAGE sql AS $$
  SELECT e.fecdoc FROM venencabezado e WHERE e.grudoc = $1 AND e.codsii = $2 AND e.numinv = $3 $$;

-- The receipts register: one group-10 row spanning numinv..numinvfin.
CREATE OR REPLACE FUNCTION sp_vengrabar_registro_boletas(grudoc integer, coddoc integer, codsii integer,
  numinv integer, numleg integer, fecdoc timestamp, fecven text, rutcte integer, tipref1 integer, docref1 bigint,
  tipref2 integer, docref2 bigint, tipref3 integer, docref3 bigint, codmon integer, monpar numeric,
  codbod integer, boddes integer, codcen integer, flgimp text, glosa text, gloser text, subtotal bigint,
  descuentos bigint, recargos bigint, neto bigint, iva bigint, total bigint, codpag integer, plapag integer,
  codlis integer, codloc integer, codcon integer, codsuc integer, exento bigint, codven integer, pattra text,
  ruttra integer, digtra text, dirdes text, regdes text, ciudes text, comdes text, coment text, motivo integer,
  codana integer, loging text, fecing text, logmod text, fecmod text, fecref1 text, fecref2 text, fecref3 text,
  bodori integer, numinvfin integer) RETURNS void LANGUAGE sql AS $$
  INSERT INTO venencabezado (grudoc, coddoc, codsii, numinv, numleg, fecdoc, fecven, rutcte, tipref1, docref1,
    tipref2, docref2, tipref3, docref3, codmon, monpar, codbod, boddes, codcen, flgimp, glosa, gloser, subtotal,
    descuentos, recargos, neto, iva, total, codpag, plapag, codlis, codloc, codcon, codsuc, exento, codven,
    pattra, ruttra, digtra, dirdes, regdes, ciudes, comdes, coment, motivo, codana, loging, fecing, logmod,
    fecmod, fecref1, fecref2, fecref3, numinvfin)
  VALUES (grudoc, coddoc, codsii, numinv, numleg, fecdoc, txt_fecha(fecven), rutcte, tipref1, docref1,
    tipref2, docref2, tipref3, docref3, codmon, monpar, codbod, boddes, codcen, flgimp, glosa, gloser, subtotal,
    descuentos, recargos, neto, iva, total, codpag, plapag, codlis, codloc, codcon, codsuc, exento, codven,
    pattra, ruttra, digtra, dirdes, regdes, ciudes, comdes, coment, motivo, codana, loging,
    coalesce(txt_fecha(fecing), localtimestamp), logmod, coalesce(txt_fecha(fecmod), localtimestamp),
    txt_fecha(fecref1), txt_fecha(fecref2), txt_fecha(fecref3), numinvfin) $$;

CREATE OR REPLACE FUNCTION sp_venactualiza_referencias(grudoc integer, coddoc integer, codsii integer,
  numinv integer, docref1 bigint, tipref1 integer, login text) RETURNS void LANGUAGE sql AS $$
  UPDATE venencabezado e SET docref1 = $5, tipref1 = $6, logmod = $7, fecmod = localtimestamp
  WHERE e.grudoc = $1 AND e.coddoc = $2 AND e.numinv = $4 $$;

-- Listings: every filter given narrows the rows (empty, '*' or 0 = all); contab is estado, puntoventa caja,
-- vendedor codven, unineg codcen; usuario (who asks) filters nothing.
CREATE OR REPLACE FUNCTION sp_venlistadodocumentos(grudoc text, coddoc text, fecini text, fecfin text, rut text,
  flgimp text, codloc text DEFAULT '', contab text DEFAULT '', puntoventa text DEFAULT '', codpag text DEFAULT '',
  usuario text DEFAULT '', login text DEFAULT '', vendedor text DEFAULT '', cajero text DEFAULT '',
  unineg text DEFAULT '') RETURNS SETOF venencabezado LANGUAGE sql AS $$
  SELECT * FROM venencabezado e WHERE filtra(e.grudoc, $1) AND filtra(e.coddoc, $2)
    AND e.fecdoc >= coalesce(txt_fecha($3), '-infinity') AND e.fecdoc < coalesce(txt_fecha($4) + interval '1 day', 'infinity')
    AND filtra(e.rutcte, $5) AND filtra(e.flgimp, $6) AND filtra(e.codloc, $7) AND filtra(e.estado, $8)
    AND filtra(e.caja, $9) AND filtra(e.codpag, $10) AND filtra(e.loging, $12) AND filtra(e.codven, $13)
    AND filtra(e.cajero, $14) AND filtra(e.codcen, $15)
  ORDER BY e.fecdoc DESC, e.numinv DESC $$;
-- filtro is estado, solotraslado motivo.
CREATE OR REPLACE FUNCTION sp_venlistadoguias(grudoc text, coddoc text, fecini text, fecfin text, rut text,
  filtro text, codloc text, solotraslado text) RETURNS SETOF venencabezado LANGUAGE sql AS $$
  SELECT * FROM venencabezado e WHERE filtra(e.grudoc, $1) AND filtra(e.coddoc, $2)
    AND e.fecdoc >= coalesce(txt_fecha($3), '-infinity') AND e.fecdoc < coalesce(txt_fecha($4) + interval '1 day', 'infinity')
    AND filtra(e.rutcte, $5) AND filtra(e.estado, $6) AND filtra(e.codloc, $7) AND filtra(e.motivo, $8)
  ORDER BY e.fecdoc DESC, e.numinv DESC $$;

CREATE OR REPLACE FUNCTION sp_vendocumentos_usoref(codsii integer, numero bigint) RETURNS SETOF venencabezado
LANGUAGE sql AS $$
  SELECT * FROM venencabezado e WHERE ($1, $2) IN ((e.tipref1, e.docref1), (e.tipref2, e.docref2),
    (e.tipref3, e.docref3), (e.tipref4, e.docref4), (e.tipref5, e.docref5)) $$;

-- Export and import through the exchange folder of unidad: E<hora>.csv holds headers, D<hora>.csv lines;
-- the range is of dates when cual is 0, of numbers otherwise.
CREATE OR REPLACE FUNCTION ven_archivo(unidad text, nombre text) RETURNS text LANGUAGE plpgsql AS $$
DECLARE c text := (SELECT v.carpeta FROM venunidades v WHERE v.unidad = $1);
BEGIN
  IF $2 LIKE '/%' THEN RETURN $2; END IF;
  IF c IS NULL THEN RAISE EXCEPTION 'Unidad % sin carpeta de intercambio', $1; END IF;
  RETURN rtrim(c, '/') || '/' || $2;
END $$;
CREATE OR REPLACE FUNCTION ven_exportar(tipo text, hora text, inicial text, final text, cual integer, unidad text)
RETURNS text LANGUAGE plpgsql AS $$
DECLARE f text := ven_archivo(unidad, tipo || hora || '.csv'); k bigint;
BEGIN
  EXECUTE format('COPY (SELECT %s FROM venencabezado e %s WHERE %s) TO %L (FORMAT csv, HEADER)',
    CASE tipo WHEN 'E' THEN 'e.*' ELSE 'd.*' END,
    CASE tipo WHEN 'E' THEN '' ELSE 'JOIN vendetalle d USING (grudoc, coddoc, numinv)' END,
    CASE WHEN cual = 0 THEN format('e.fecdoc >= %L AND e.fecdoc < %L', txt_fecha(inicial), txt_fecha(final) + interval '1 day')
      ELSE format('e.numinv BETWEEN %s AND %s', inicial::integer, final::integer) END, f);
  GET DIAGNOSTICS k = ROW_COUNT;
  RETURN format('%s registros de %s exportados a %s', k, CASE tipo WHEN 'E' THEN 'venencabezado' ELSE 'vendetalle' END, f);
END $$;
CREATE OR REPLACE FUNCTION sp_venexportacion_doctose(hora text, inicial text, final text, cual integer,
  unidad text DEFAULT 'c', servidor text DEFAULT '') RETURNS TABLE (output text) LANGUAGE sql
AS $$ SELECT ven_exportar('E', $1, $2, $3, $4, $5) $$;
CREATE OR REPLACE FUNCTION sp_venexportacion_doctosd(hora text, inicial text, final text, cual integer,
  unidad text DEFAULT 'c', servidor text DEFAULT '') RETURNS TABLE (output text) LANGUAGE sql
AS $$ SELECT ven_exportar('D', $1, $2, $3, $4, $5) $$;
-- tipo 0 loads headers (an E file), any other lines (a D file); the file's documents replace those held.
CREATE OR REPLACE FUNCTION sp_venimportacion_doctos(archivo text, tipo integer, unidad text DEFAULT 'c',
  servidor text DEFAULT '') RETURNS TABLE (output text) LANGUAGE plpgsql AS $$
DECLARE f text := ven_archivo(unidad, archivo); t text := CASE WHEN tipo = 0 THEN 'venencabezado' ELSE 'vendetalle' END; k bigint;
BEGIN
  EXECUTE format('CREATE TEMP TABLE IF NOT EXISTS imp_%1$s (LIKE %1$s); TRUNCATE imp_%1$s;
    COPY imp_%1$s FROM %2$L (FORMAT csv, HEADER);
    DELETE FROM %1$s t USING imp_%1$s i WHERE (t.grudoc, t.coddoc, t.numinv) = (i.grudoc, i.coddoc, i.numinv);
    INSERT INTO %1$s SELECT * FROM imp_%1$s', t, f);
  GET DIAGNOSTICS k = ROW_COUNT;
  output := format('%s registros de %s importados desde %s', k, t, f);
  RETURN NEXT;
END $$;
