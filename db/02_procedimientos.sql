-- The add-on's database for the PostgreSQL behind the SQL Server stand-in: the company procedures of the screens.
SET client_min_messages = warning;
SET search_path = calidad, public;

-- Four result sets of the period's chart: natures, classes, subclasses, posting accounts.
-- tipo 1 keeps the posting accounts whose marks equal the ones sent (3 = either).
CREATE OR REPLACE FUNCTION sp_conplandecuenta(periodo integer, tipo integer, marcaitem integer DEFAULT 3,
  marcanegocio integer DEFAULT 3) RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE c refcursor; i integer;
BEGIN
  FOR i IN 1..4 LOOP
    c := NULL;
    OPEN c FOR SELECT p.naturaleza, p.clase, p.subclase, p.imputacion, p.descripcion FROM conplancuentas p
      WHERE p.periodo = $1
        AND CASE WHEN p.imputacion <> 0 THEN 4 WHEN p.subclase <> 0 THEN 3 WHEN p.clase <> 0 THEN 2 ELSE 1 END = i
        AND (i < 4 OR $2 <> 1 OR (($3 = 3 OR p.marcaitem = $3) AND ($4 = 3 OR p.marcanegocio = $4)))
      ORDER BY 1, 2, 3, 4;
    RETURN NEXT c;
  END LOOP;
END $$;

CREATE OR REPLACE FUNCTION sp_registro_sel(rut integer) RETURNS SETOF registro LANGUAGE sql
AS $$ SELECT * FROM registro r WHERE r.rut = $1 $$;

-- Three result sets: the document's header, its lines, its customer (columns even when empty).
CREATE OR REPLACE FUNCTION sp_venplantilladocumentos(diseño integer, grudoc integer, coddoc integer,
  codsii integer, numinv integer) RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
DECLARE a refcursor; b refcursor; c refcursor;
BEGIN
  OPEN a FOR SELECT * FROM venencabezado e WHERE e.grudoc = $2 AND e.coddoc = $3 AND e.numinv = $5;
  RETURN NEXT a;
  OPEN b FOR SELECT * FROM vendetalle d WHERE d.grudoc = $2 AND d.coddoc = $3 AND d.numinv = $5 ORDER BY d.linea;
  RETURN NEXT b;
  OPEN c FOR SELECT t.* FROM conctacte t JOIN venencabezado e ON e.rutcte = t.rutcte
    WHERE e.grudoc = $2 AND e.coddoc = $3 AND e.numinv = $5;
  RETURN NEXT c;
END $$;
